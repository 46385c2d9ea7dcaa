namespace CaptureAndConvert
{
    /// <summary>File extensions, country facts and registry value names shared by the capture programs.</summary>
    public static class Constants
    {
        public const string FILE_EXTENSION_AVI = ".avi";
        public const string FILE_EXTENSION_DVRMS = ".dvr-ms";
        public const string FILE_EXTENSION_IDX = ".idx";
        public const string FILE_EXTENSION_M4A = ".m4a";
        public const string FILE_EXTENSION_MP3 = ".mp3";
        public const string FILE_EXTENSION_MP4 = ".mp4";
        public const string FILE_EXTENSION_MPG = ".mpg";
        public const string FILE_EXTENSION_SBE = ".sbe";
        public const string FILE_EXTENSION_SRT = ".srt";
        public const string FILE_EXTENSION_SUB = ".sub";
        public const string FILE_EXTENSION_TS = ".ts";
        public const string FILE_EXTENSION_WMV = ".wmv";
        public const string FILE_EXTENSION_WTV = ".wtv";

        /// <summary>The channel list of older DVR versions, kept in the installation folder.</summary>
        public const string XML_FREEVIEW_CHANNELS = "DigitalTVChannel.xml";

        // Countries the DVR supports: culture, name and ISO 3166 codes.
        public const string AUS_CULTURE = "en-AU";
        public const string AUS_COUNTRY_NAME = "Australia";
        public const string AUS_COUNTRY_NAME_ALPHA_2 = "AU";
        public const string AUS_COUNTRY_NAME_ALPHA_3 = "AUS";
        public const string GBR_CULTURE = "en-GB";
        public const string GBR_COUNTRY_NAME = "United Kingdom";
        public const string GBR_COUNTRY_NAME_ALPHA_2 = "GB";
        public const string GBR_COUNTRY_NAME_ALPHA_3 = "GBR";
        public const string NZL_CULTURE = "en-NZ";
        public const string NZL_COUNTRY_NAME = "New Zealand";
        public const string NZL_COUNTRY_NAME_ALPHA_2 = "NZ";
        public const string NZL_COUNTRY_NAME_ALPHA_3 = "NZL";
        public const string ZAF_CULTURE = "en-ZA";
        public const string ZAF_COUNTRY_NAME = "South Africa";
        public const string ZAF_COUNTRY_NAME_ALPHA_2 = "ZA";
        public const string ZAF_COUNTRY_NAME_ALPHA_3 = "ZAF";

        public const string REG_CaptureFolder = "CaptureFolder";
        public const string REG_RECORD_FORMAT = "RecordFormat";
        public const string REG_RECORDINGMODE = "RecordingMode";
    }
}
