/*
 * Turns a SocketConnectionStatus into the response that the status endpoint returns. The factory
 * collapses the detailed connection states into four coarse SocketStatus values. It attaches a
 * short Message and a longer Description to each. Only the Error and AuthenticationFailed cases
 * set ErrorCode; every other case leaves it at its default.
 */
using System;
using ElvaRia.LocalCache.Sockets.Models.Enums;

namespace ElvaRia.LocalCache.Web.Models.Responses
{
    public class GetSocketStatusResponse
    {
        /// <summary>
        /// Message and Status are fixed by the private constructor, so only the factory creates
        /// instances; Description and ErrorCode are filled through object initializers.
        /// </summary>
        public string Message { get; }
        public string Description { get; set; }
        public SocketStatus Status { get; }
        public SocketErrorCode ErrorCode { get; set; }

        private GetSocketStatusResponse(SocketStatus status, string message)
        {
            Status = status;
            Message = message;
        }

        public static GetSocketStatusResponse FromConnectionStatus(SocketConnectionStatus status)
        {
            switch (status)
            {
                case SocketConnectionStatus.Waiting:
                    // Waiting is reported as Disconnected, but with an empty message and no
                    // description, unlike a real disconnection, which reads Offline.
                    return new GetSocketStatusResponse(SocketStatus.Disconnected, string.Empty);

                case SocketConnectionStatus.Disconnected:
                    return new GetSocketStatusResponse(SocketStatus.Disconnected, "Offline")
                    {
                        Description = "Local Cache is not currently connected to ElvaRia."
                    };
            
                case SocketConnectionStatus.Connected:
                    return new GetSocketStatusResponse(SocketStatus.Connected, "Online")
                    {
                        Description = "Local Cache is connected to ElvaRia."
                    };
            
                // Connecting and Reconnecting share one response; Authenticating uses the same
                // Status and Description and differs only in its message.
                case SocketConnectionStatus.Connecting:
                case SocketConnectionStatus.Reconnecting:
                    return new GetSocketStatusResponse(SocketStatus.Waiting, "Connecting...")
                    {
                        Description = "Local Cache is connecting to ElvaRia..."
                    };
            
                case SocketConnectionStatus.Authenticating:
                    return new GetSocketStatusResponse(SocketStatus.Waiting, "Authenticating...")
                    {
                        Description = "Local Cache is connecting to ElvaRia..."
                    };
            
                case SocketConnectionStatus.Disconnecting:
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
            }

            // Reached only by a value that matches no case above, such as an integer cast to the
            // enum.
            throw new ArgumentOutOfRangeException(nameof(status), status, null);
        }

        public enum SocketErrorCode
        {
            /// <summary>
            /// None is 0, the enum default, so a response whose case sets no error code reports
            /// None.
            /// </summary>
            None = 0,
            General = 1,
            AuthenticationFailed = 2,
        }

        public enum SocketStatus
        {
            Error = -1,
            /// <summary>
            /// Disconnected is 0, so an unset SocketStatus reads as Disconnected; Error is the only
            /// negative value.
            /// </summary>
            Disconnected = 0,
            Waiting = 1,
            Connected = 2,
        }
    }
}
