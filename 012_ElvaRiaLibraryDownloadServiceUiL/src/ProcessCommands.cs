using System.Linq;
using System.Windows.Input;

namespace ElvaRia.Library.DownloadService.Ui.Logic
{
	/// <summary>
	/// This class contains various pre-defined commands that could be used 
	/// for binding operations in WPF UI controls. For example, 
	/// a command of "download content" could be bound to a button object.
	/// </summary>
	public static class ProcessCommands
	{
		/// <summary>
		/// Each command is one static instance shared by every window, so any CommandBinding naming
		/// it reacts to the same object. The first argument is the text a control shows when it
		/// takes its label from the command. The second is the command name.
		/// </summary>
		private static RoutedUICommand downloadRecord =
			new RoutedUICommand("Download", "DownloadRecord", typeof(ProcessCommands));

		private static RoutedUICommand ignoreRecord =
			new RoutedUICommand("Ignore", "IgnoreRecord", typeof(ProcessCommands));

		private static RoutedUICommand _moreDetails =
			new RoutedUICommand("More Details", "MoreDetails", typeof(ProcessCommands));

		private static RoutedUICommand _previewVideo =
			new RoutedUICommand("Preview", "PreviewVideo", typeof(ProcessCommands));

		/// <summary>
		/// The shared settings make this text the default caption of any cancel button bound to the
		/// command.
		/// </summary>
		private static RoutedUICommand _cancelDownload =
			new RoutedUICommand("Cancel download operation", "CancelDownload", typeof(ProcessCommands));

		/// <summary>
		/// Returns the Command that used to download a content record specified.
		/// </summary>
		public static RoutedUICommand DownloadRecord
		{
			get
			{
				return downloadRecord;
			}
		}

		/// <summary>
		/// Returns the Command that used to remove a content record specified from the list.
		/// </summary>
		public static RoutedUICommand IgnoreRecord
		{
			get
			{
				return ignoreRecord;
			}
		}

		/// <summary>
		/// Returns the Command that used to view more details regards the status of a content record specified.
		/// </summary>
		public static RoutedUICommand MoreDetails
		{
			get
			{
				return _moreDetails;
			}
		}

		/// <summary>
		/// Returns the Command that used to preview the video after it is downloaded.
		/// </summary>
		public static RoutedUICommand PreviewVideo
		{
			get
			{
				return _previewVideo;
			}
		}

		/// <summary>
		/// Returns the Command that used to cancel the downloading of a content specified.
		/// </summary>
		public static RoutedUICommand CancelDownload
		{
			get
			{
				return _cancelDownload;
			}
		}
	}
}
