namespace CaptureAndConvert
{
    /// <summary>Options of the conversion graphs that the upload programs keep in their settings.</summary>
    public class ConversionGraphSettings
    {
        public ConversionGraphSettings()
        {
            EnableCustomizedProfile = false;
            KeepAspectRatio = true;
        }

        public bool EnableCustomizedProfile { get; set; }

        public bool KeepAspectRatio { get; set; }
    }
}
