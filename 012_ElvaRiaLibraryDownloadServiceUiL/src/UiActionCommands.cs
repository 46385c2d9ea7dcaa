using System.Windows.Input;

namespace ElvaRia.Library.DownloadService.Ui.Logic
{
	/// <summary>
	/// This class contains a list of Commands for UI actions.
	/// </summary>
	public static class UiActionCommands
	{
		private static RoutedUICommand indicatorCommand =
			new RoutedUICommand("Indicator", "IndicatorCommand", typeof(UiActionCommands));

		private static RoutedUICommand backToMainCommand =
			new RoutedUICommand("BackToMain", "BackToMainCommand", typeof(UiActionCommands));

		/// <summary>
		/// Gets the command for navigation indicator.
		/// </summary>
		public static RoutedUICommand IndicatorCommand
		{
			get
			{
				return indicatorCommand;
			}
		}

		/// <summary>
		/// Returns the view to the main collection. Its handler expects a NotificationBarViewModel
		/// as the command parameter.
		/// </summary>
		public static RoutedUICommand BackToMainCommand
		{
			get
			{
				return backToMainCommand;
			}
		}
	}
}
