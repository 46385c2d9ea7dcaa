using ElvaRia.LocalCache.Common.Config.Application;
using ElvaRia.LocalCache.Sockets.Models;
using ElvaRia.LocalCache.Sockets.Models.Enums;
using System;
using System.Threading.Tasks;

namespace ElvaRia.LocalCache.Sockets.Abstractions
{
    /// <summary>
    /// The socket connection to the server: sending, reconnecting, status tracking and
    /// request/response pairing.
    /// </summary>
    public interface ICommunicationService
    {
        AuthResult AuthError { get; set; }

        /// <summary>
        /// Send data to the server
        /// </summary>
        /// <param name="data">
        /// Data to be sent
        /// </param>
        /// 
        /// <param name="connectionCommand">
        /// Indicates if the underlying command is a connection command (e.g. verify).
        /// </param>
        Task<bool> SendData(string data, bool connectionCommand = false);

        /// <summary>
        /// Send data to the server
        /// </summary>
        Task<TResult> InvokeAsync<TResult>(string data);

        /// <summary>
        /// Connect to server listener
        /// </summary>
        void Connect(Uri hostUrl, SocketConnectionMethod connectionMethod = SocketConnectionMethod.Auto);

        /// <summary>
        /// Reconnect to primary or reserve parameter
        /// </summary>
        Task Reconnect();

        SocketConnectionStatus GetCurrentStatus();

        void SetCurrentStatus(SocketConnectionStatus status);

        /// <summary>
        /// Fires when the apps is connected to client.
        /// </summary>
        event Func<Task> OnConnectedAsync;

        /// <summary>
        /// Fires when the app is ready to send and receive socket message.
        /// </summary>
        event Func<Task> OnReadyAsync;

        /// <summary>
        /// Shutdown gracefully.
        /// </summary>
        Task ShutdownGracefully();

        /// <summary>
        /// Registers a pending response whose id the server echoes back; TryGetResponse fetches it
        /// when the reply arrives.
        /// </summary>
        SocketResponse AddNewResponse();

        /// <summary>
        /// Returns null when the request id is unknown.
        /// </summary>
        SocketResponse TryGetResponse(string requestId);
    }
}
