/*
 * States of a server status query, covering empty inputs, the host search, failures and success.
 */
namespace ElvaRia.Upload.Forms.ServerConnection.Models
{
    internal enum ServerStatusQueryingStatus
    {
        Unknown,
        NameEmpty,
        AddressEmpty,
        SearchingHost,
        Running,
        Failed,
        HostNotFound,
        InvalidServerAddress,
        InvalidServerName,
        Successful,
    }
}
