namespace ElvaRia.ErrorDialogs
{
    /// <summary>What an error dialog shows for one kind of error.</summary>
    public class ErrorConfig
    {
        public ErrorConfig(string code, string title, string knowledgeBaseURL)
        {
            Code = code;
            Title = title;
            KnowledgeBaseURL = knowledgeBaseURL;
        }

        public string Code { get; private set; }

        public string Title { get; private set; }

        /// <summary>The knowledge base article about the error; empty when there is none.</summary>
        public string KnowledgeBaseURL { get; private set; }
    }

    /// <summary>The product's error kinds.</summary>
    public static class ErrorConfigs
    {
        public static readonly ErrorConfig CommunicationErrorConfig = new ErrorConfig("COMM", "A communication error occurred.", "");

        public static readonly ErrorConfig DownloadAbortedErrorConfig = new ErrorConfig("DLABORT", "The download was aborted.", "");

        public static readonly ErrorConfig DVRPublisherTranscodingErrorConfig = new ErrorConfig("DVRTRANS", "The recording could not be transcoded.", "");

        public static readonly ErrorConfig GenericErrorConfig = new ErrorConfig("GENERIC", "An error occurred.", "");

        public static readonly ErrorConfig IOErrorConfig = new ErrorConfig("IO", "A file or disk error occurred.", "");
    }

    /// <summary>How an ErrorDialogForm behaves.</summary>
    public enum ErrorDialogFormTypes
    {
        /// <summary>OK and Copy buttons.</summary>
        Normal = 0,
        /// <summary>Only an OK button.</summary>
        OKMain,
        /// <summary>Starts minimised, without the close box.</summary>
        MinimizedNotClosable
    }
}
