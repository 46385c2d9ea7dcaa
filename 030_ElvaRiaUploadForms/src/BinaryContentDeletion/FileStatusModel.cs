using ElvaRia.Library.Components;

namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
	/// <summary>
	/// The result of removing one file status (the expected LibraryFileStatus) of a chapter: the
	/// process status the host reports for it and its error message.
	/// </summary>
	internal class FileStatusModel : ModelBase
	{
		private int chapterId;
		private string errorMessage;
		private LibraryFileStatus expectingStatus;
		private ProcessStatus status;

		public int ChapterId
		{
			get { return chapterId; }
			set
			{
				if (chapterId != value)
				{
					chapterId = value;
					OnPropertyChanged("ChapterId");
				}
			}
		}

		public string ErrorMessage
		{
			get { return errorMessage; }
			set
			{
				if (errorMessage != value)
				{
					errorMessage = value;
					OnPropertyChanged("ErrorMessage");
				}
			}
		}

		public LibraryFileStatus ExpectingStatus
		{
			get { return expectingStatus; }
			set
			{
				if (expectingStatus != value)
				{
					expectingStatus = value;
					OnPropertyChanged("ExpectingStatus");
				}
			}
		}

		public ProcessStatus Status
		{
			get { return status; }
			set
			{
				if (status != value)
				{
					status = value;
					OnPropertyChanged("Status");
				}
			}
		}

		/// <summary>
		/// Status as a task outcome: Failed for the host's failure and error statuses, Cancelled
		/// for a cancelled one, Successful for a finished one, otherwise None.
		/// </summary>
		public FileTaskStatus TaskStatus
		{
			get
			{
				switch (status)
				{
					case ProcessStatus.Failed:
					case ProcessStatus.Error:
					case ProcessStatus.Aborted:
					case ProcessStatus.ProcessingError:
					case ProcessStatus.UnknownError:
					case ProcessStatus.AbortedUnrecoverableError:
					case ProcessStatus.FilesRemovalFailed:
						return FileTaskStatus.Failed;
					case ProcessStatus.Cancelled:
					case ProcessStatus.Canceled:
					case ProcessStatus.OperationCanceled:
						return FileTaskStatus.Cancelled;
					case ProcessStatus.Successful:
					case ProcessStatus.Completed:
					case ProcessStatus.FinishSuccess:
						return FileTaskStatus.Successful;
					default:
						return FileTaskStatus.None;
				}
			}
		}

		public FileStatusModel()
		{
			status = ProcessStatus.Idle;
		}
	}
}
