using System;

namespace ElvaRia.Upload.Forms.ServerConnection.Models
{
    /// <summary>
    /// What the network path querier is asked: reset the path, retrieve it from the server
    /// settings, or validate the path given, for one NetworkPathModel of a server.
    /// </summary>
    internal class NetworkPathQueryParameter
    {
        internal enum Commands
        {
            Unknown,
            Reset,
            Retrieve,
            Validate,
        }

        public Commands Command { get; set; }
        public string Path { get; set; }
        public NetworkPathModel NetworkPathModel { get; set; }
        public ServerStatusModel ServerStatusModel { get; set; }
    }

    internal class NetworkPathQueryResult
    {
        public string Path { get; set; }
        public NetworkPathQueryingStatus Status { get; set; }
        public bool UseDefaultPath { get; set; }
        public Exception Error { get; set; }
    }

    internal class NetworkPathQueryEventArgs : EventArgs
    {
        public long QueryId { get; set; }
        public NetworkPathQueryParameter Parameter { get; set; }
        public NetworkPathQueryResult Result { get; set; }
    }

    /// <summary>
    /// The server the status querier checks, by address or, without one, by name.
    /// </summary>
    internal class ServerStatusQueryParameter
    {
        public string ServerName { get; set; }
        public string ServerAddress { get; set; }
    }

    internal class ServerStatusQueryResult
    {
        public string ServerName { get; set; }
        public string ServerAddress { get; set; }
        public bool Successful { get; set; }
        public bool PingSuccessful { get; set; }
        public bool ConnectSuccessful { get; set; }
        public string ErrorMessage { get; set; }
        public Exception Error { get; set; }
    }

    internal class ServerStatusQueryEventArgs : EventArgs
    {
        public long QueryId { get; set; }
        public ServerStatusQueryParameter Parameter { get; set; }
        public ServerStatusQueryResult Result { get; set; }
    }

    /// <summary>
    /// A request to share a local folder on the network; a handler sets Successful once the share
    /// exists.
    /// </summary>
    public class PublisherSettingEventArgs : EventArgs
    {
        public string LocalDirPath { get; set; }
        public string SharedDirPath { get; set; }
        public bool Successful { get; set; }
    }
}
