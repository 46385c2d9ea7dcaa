/*
 * Conversion states as distinct bits; PreProcessing and PostProcessing alias Analyzing's and
 * Converting's values.
 */
namespace ElvaRia.Upload.Components.Conversion {
    public enum ConversionStaus {
        Unstarted = 1,
        StartRequested = 2,
        Analyzing = 4,
        Converting = 8,
        AbortRequested = 16,
        Aborted = 32,
        Finished = 64,
        PreProcessing = Analyzing,
        PostProcessing = Converting
    }
}
