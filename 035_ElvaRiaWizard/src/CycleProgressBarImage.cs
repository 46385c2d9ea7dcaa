/*
 * Enumerates the Processing, Success and Failure images of a cycling progress bar.
 */
namespace ElvaRia.Wizard {
    public enum CycleProgressBarImage {
        Processing,
        Success,
        Failure
    }
}
