namespace ElvaRia.Upload.Components.Controller.FFProbe {
    /// <summary>
    /// The JSON output of ffprobe -show_streams / -show_format -print_format json, as read by
    /// JavaScriptSerializer (member names follow ffprobe's keys).
    /// </summary>
    public class FfProbeResult {

        public StreamsResult[] streams { get; set; }

        public FormatResult format { get; set; }

        public class StreamsResult {
            public int index { get; set; }
            public string codec_name { get; set; }
            public string codec_type { get; set; }
            public string codec_tag_string { get; set; }
            public int width { get; set; }
            public int height { get; set; }
            public string duration { get; set; }
            public string bit_rate { get; set; }
        }

        public class FormatResult {
            public string filename { get; set; }
            public int nb_streams { get; set; }
            public string format_name { get; set; }
            public string duration { get; set; }
            public string size { get; set; }
            public string bit_rate { get; set; }
        }
    }

    /// <summary>
    /// Defaults of the ffprobe readers.
    /// </summary>
    public static class FfProbeConstants {

        /// <summary>The part of the probe output a reader reads when the caller names none.</summary>
        public const FfProbeResultContents DefaultReadContent = FfProbeResultContents.Format;
    }
}
