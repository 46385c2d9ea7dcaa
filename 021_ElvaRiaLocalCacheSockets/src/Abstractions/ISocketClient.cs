/*
 * Declares a disposable client that connects, disconnects and reconnects, sends string data and
 * awaits a typed result for a string request. It raises events for exceptions, received data and
 * idle states.
 */
using System;
using System.Threading.Tasks;

using ElvaRia.LocalCache.Sockets.Models.EventArguments;

namespace ElvaRia.LocalCache.Sockets.Abstractions
{
    public interface ISocketClient : IDisposable
    {
        Task ConnectAsync();
        Task DisconnectAsync();
        Task SendData(string data);
        Task<TResult> InvokeAsync<TResult>(string data);
        Task ReconnectAsync();

        event EventHandler<ExceptionEventArgs>      ExceptionOccurred;
        event EventHandler<DataReceivedEventArgs>   DataReceived;
        event EventHandler<IdleStateEventArgs>      IdleStateTriggered;
    }
}
