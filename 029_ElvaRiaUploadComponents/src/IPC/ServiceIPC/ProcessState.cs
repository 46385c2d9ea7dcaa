/*
 * Serializable progress states: ProcessState adds an ID and progress to ServiceState, and
 * ProcessError extends it with what failed, an identifier, a stack trace and a log file path.
 */
using System.Runtime;
using System.Xml.Serialization;


namespace ElvaRia.Upload.Components.IPC.ServiceIPC
{
    [System.Serializable()]
    public class ProcessError : ProcessState
    {
        [System.Serializable()]
        public enum ErrorObject
        {
            /// <summary>
            /// Values are explicit and not contiguous: no member is 3, so casting 3 yields an
            /// unnamed value.
            /// </summary>
            General=0,
            Record=1,
            Chapter=2,
            Resource=4,
            AudioChapter=5
        }

        public ErrorObject Object { set; get; }
        public string Identifier { set; get; }
        public string StackTrace { set; get; }
        public string LogFilePath { set; get; }
        /// <summary>
        /// Object starts as General and the strings as empty; Identifier stays null until set.
        /// </summary>
        public ProcessError()
        {
            Object = ErrorObject.General;
            StackTrace = string.Empty;
            LogFilePath = string.Empty;
        }

    }

    [System.Serializable()]
    public class ProcessState :ServiceState
    {
        public int ID { set; get; }
        public double Progress { set; get; }
    }
}
