/*
 * Backed by a byte, with implicit values from None = 0 to DisconnectInProgress = 9. Inserting or
 * reordering members changes their numbers.
 */
namespace ElvaRia.LocalCache.Sockets.Models.Enums
{
    public enum SocketConnectionStatus : byte
    {
        None = 0, 
        ConnectInProgress, 
        Connected, 
        Error, 
        Authenticating, 
        Ready, 
        AuthenticationFailed,
        Disconnecting,
        Disconnected,
        DisconnectInProgress
    }
}
