using System;
using System.Xml.Serialization;

namespace ElvaRia.Upload.Components.IPC.ServiceIPC
{
    /// <summary>
    /// The state of the serivice which is the basic type of the upload progress process.
    /// </summary>
    [System.Serializable()]
    public class ServiceState
    {
        public const string PROVIDER_NAME = "Service";
        public const string PROVIDER_CATEGORY = "ElvaRiaOnline";
        /// <summary>
        /// Update time of the state.
        /// </summary>
        public DateTime UpdateTime { set; get; }

        /// <summary>
        /// Message string regarding the progress.
        /// </summary>
        public string Message { set; get; }

        public ServiceState()
        {
            // An empty string instead of null, so the element always appears when written.
            Message = string.Empty;
        }
    }
}
