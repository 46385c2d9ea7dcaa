/*
 * Creates the displayer implementations behind IDisplayer and IDisplayerService. Callers get a
 * console displayer, a text displayer, or a multiple-displayer service with its display frequency
 * already set, without naming the concrete types.
 */
using System;
using ElvaRia.Library.Components.Host.Controllers;
using ElvaRia.Upload.Components;

namespace ElvaRia.Library.Components.Host
{
	/// <summary>
	/// Static factory for creating displayer service instances.
	/// </summary>
	public static class DisplayerServiceFactory
	{
		#region Public Static Methods
		public static IDisplayerService CreateMultipleDisplayerService(IServiceProvider parentProvider, int displayFrequency)
		{
			MultipleDisplayerService service = new MultipleDisplayerService(parentProvider);
			service.DisplayFrequency = displayFrequency;
			return service;
		}

		public static IDisplayer CreateConsoleDisplayer()
		{
			return new ConsoleDisplayer();
		}

		public static IDisplayer CreateTextDisplayer(IServiceProvider parentProvider)
		{
			return new TextDisplayer(parentProvider);
		}
		#endregion
	}
}
