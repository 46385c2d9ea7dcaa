/*
 * Contract for a server that is started and stopped with parameters and exposes a RequestAccepted
 * event.
 */
using System;

namespace ElvaRia.Library.Components.Host
{
    public interface ITcpServer
	{
        event EventHandler<TcpServerEventArgs> RequestAccepted;

		void Start(TcpServerParameters para);

		void Stop(TcpServerParameters para); 
	}
}
