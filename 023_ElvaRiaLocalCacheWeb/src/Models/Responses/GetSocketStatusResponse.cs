/*
 * Turns the socket layer's connection status into what the status API returns: a coarse status, a
 * short message, a longer description and an error code. Only the static factory can build an
 * instance, because the constructor is private. Message and Status are fixed once an instance is
 * built, while Description and ErrorCode are filled through object initializers.
 */
using ElvaRia.LocalCache.Sockets.Models.Enums;

namespace ElvaRia.LocalCache.Web.Models.Responses
{
    public class GetSocketStatusResponse
    {
        /// <summary>
        /// Error is the only negative value, and the other statuses count up from 0. For example,
        /// Connected is 2.
        /// </summary>
        public enum SocketStatus
        {
            Error = -1,
            Disconnected = 0,
            Waiting = 1,
            Connected = 2
        }

        public enum SocketErrorCode
        {
            None,
            General,
            AuthenticationFailed
        }
        
        /// <summary>
        /// Message and Status have getters only, so only the constructor sets them. Description and
        /// ErrorCode stay settable for the initializers in the factory.
        /// </summary>
        public string Message { get; }
        public string Description { get; set; }
        public SocketStatus Status { get; }
        public SocketErrorCode ErrorCode { get; set; }

        /// <summary>
        /// Private, so every instance comes from FromConnectionStatus.
        /// </summary>
        private GetSocketStatusResponse(SocketStatus status, string message)
        {
            Status = status;
            Message = message;
        }

        /// <summary>
        /// None (never connected) reports Disconnected with an "Offline" message, while plain
        /// Disconnected has an empty message. Connected and Ready both read "Online". ErrorCode
        /// stays None except for Error and AuthenticationFailed, which map to the Error status.
        /// </summary>
        public static GetSocketStatusResponse FromConnectionStatus(SocketConnectionStatus status)
        {
            // Each case builds a new response, so no instance is shared between calls.
            switch (status)
            {
                case SocketConnectionStatus.Disconnected:
                    return new GetSocketStatusResponse(SocketStatus.Disconnected, string.Empty);
                case SocketConnectionStatus.None:
                    return new GetSocketStatusResponse(SocketStatus.Disconnected, "Offline")
                    {
                        Description = "Local Cache is not currently connected to ElvaRia."
                    };
                
                case SocketConnectionStatus.Connected:
                case SocketConnectionStatus.Ready:
                    return new GetSocketStatusResponse(SocketStatus.Connected, "Online")
                    {
                        Description = "Local Cache is connected to ElvaRia."
                    };
                
                // ConnectInProgress and Authenticating share the Waiting status and the same
                // description, and differ only in Message. A client that needs the exact stage
                // must read Message.
                case SocketConnectionStatus.ConnectInProgress:
                    return new GetSocketStatusResponse(SocketStatus.Waiting, "Connecting...")
                    {
                        Description = "Local Cache is connecting to ElvaRia..."
                    };
                case SocketConnectionStatus.Authenticating:
                    return new GetSocketStatusResponse(SocketStatus.Waiting, "Authenticating...")
                    {
                        Description = "Local Cache is connecting to ElvaRia..."
                    };
                // Both disconnect states produce the same response.
                case SocketConnectionStatus.Disconnecting:
                case SocketConnectionStatus.DisconnectInProgress:
                    return new GetSocketStatusResponse(SocketStatus.Waiting, "Disconnecting...")
                    {
                        Description = "Local Cache is disconnecting from ElvaRia..."
                    };

                case SocketConnectionStatus.Error:
                    return new GetSocketStatusResponse(SocketStatus.Error, "Error")
                    {
                        ErrorCode = SocketErrorCode.General,
                        Description = "Something went wrong. Have you tried turning it off and on again?"
                    };
                case SocketConnectionStatus.AuthenticationFailed:
                    return new GetSocketStatusResponse(SocketStatus.Error, "Authentication Failure")
                    {
                        ErrorCode = SocketErrorCode.AuthenticationFailed,
                        Description = "Failed to connect to ElvaRia due to an authentication issue."
                    };
                
                // Any value with no case here throws, so GetSocketStatus fails for it instead of
                // reporting some status.
                default:
                    throw new System.ArgumentOutOfRangeException(nameof(status), status, null);
            }
        }
    }
}
