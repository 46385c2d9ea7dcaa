using System;
using ElvaRia.Library.Components.Host.Controllers;

namespace ElvaRia.Library.Components.Host
{
	/// <summary>
	/// Static factory for creating echo service instances.
	/// </summary>
	public static class EchoServiceFactory
	{
		#region Public Static Methods
		public static IEchoService CreateSocketEchoService(IServiceProvider parentProvider)
		{
			// The returned service resolves its dependencies through the given provider.
			return new SocketEchoService(parentProvider);
		}
		#endregion
	}
}
