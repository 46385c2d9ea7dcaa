using System;

namespace ElvaRia.Upload.Forms.ServerConnection.Models
{
    /// <summary>
    /// The ping/connect state of the server a ServerStatusModel describes.
    /// </summary>
    internal class ServerPingStatusModel : ModelBase
    {
        private ServerStatusQueryingStatus processStatus;

        public ServerStatusQueryingStatus ProcessStatus
        {
            get { return processStatus; }
            set
            {
                if (processStatus != value)
                {
                    processStatus = value;
                    OnPropertyChanged("ProcessStatus");
                }
            }
        }
    }
}
