using System;

namespace ElvaRia.Upload.Accelerate
{
    /// <summary>
    /// What a converter works on. A class, so it compares by reference: AlternativeFileConverter keys
    /// its handling list by the para.
    /// </summary>
    public class FileConversionPara
    {
        public RepositoryFileInfo FileInfo { get; set; }
        public FileConversionProgress ProgressInfo { get; set; }
        /// <summary>A file to convert instead of the one FileInfo's StreamCreator gives.</summary>
        public string SourceFilePath { get; set; }
        /// <summary>Where the converted file goes; the converter fills it when left empty.</summary>
        public string DestinationFilePath { get; set; }
    }

    public class FileUploadPara
    {
        public RepositoryFileInfo FileInfo { get; set; }
        public FileUploadProgress ProgressInfo { get; set; }
    }

    public class FileSearchPara
    {
        public FileSearchProgress ProgressInfo { get; set; }
    }

    /// <summary>
    /// The overall progress that an IProgressCalculator raises.
    /// </summary>
    public class ProgressEventArgs : EventArgs
    {
        public enum States
        {
            Unstarted, Running, Completed, Aborted,
            // Names the progress display uses for the states above.
            Initial = Unstarted, Processing = Running
        }

        public int CurrentProgress { get; set; }
        public int TotalProgress { get; set; }
        public States State { get; set; }
    }
}
