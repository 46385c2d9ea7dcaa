using System.Collections.ObjectModel;
using ElvaRia.Library.Components;

namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
	/// <summary>
	/// A chapter of a record: its number in the record, whether its binaries were removed, the last
	/// error, the file status the library reports and the per-file deletion results.
	/// </summary>
	internal class ChapterModel : ModelBase
	{
		private int recordId;
		private int id;
		private string title;
		private int number;
		private bool successful;
		private string errorMessage;
		private LibraryFileStatus fileStatus;
		private ObservableCollection<FileStatusModel> fileStatusModels;

		public int RecordId
		{
			get { return recordId; }
			set
			{
				if (recordId != value)
				{
					recordId = value;
					OnPropertyChanged("RecordId");
				}
			}
		}

		public int Id
		{
			get { return id; }
			set
			{
				if (id != value)
				{
					id = value;
					OnPropertyChanged("Id");
				}
			}
		}

		public string Title
		{
			get { return title; }
			set
			{
				if (title != value)
				{
					title = value;
					OnPropertyChanged("Title");
				}
			}
		}

		public int Number
		{
			get { return number; }
			set
			{
				if (number != value)
				{
					number = value;
					OnPropertyChanged("Number");
				}
			}
		}

		public bool Successful
		{
			get { return successful; }
			set
			{
				if (successful != value)
				{
					successful = value;
					OnPropertyChanged("Successful");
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

		public LibraryFileStatus FileStatus
		{
			get { return fileStatus; }
			set
			{
				if (fileStatus != value)
				{
					fileStatus = value;
					OnPropertyChanged("FileStatus");
				}
			}
		}

		public ObservableCollection<FileStatusModel> FileStatusModels
		{
			get { return fileStatusModels; }
			set
			{
				if (!ReferenceEquals(fileStatusModels, value))
				{
					fileStatusModels = value;
					OnPropertyChanged("FileStatusModels");
				}
			}
		}

		/// <summary>
		/// ChapterViewViewModelController keys its lookup on this exact FileStatusModels instance.
		/// </summary>
		public ChapterModel()
		{
			fileStatusModels = new ObservableCollection<FileStatusModel>();
		}
	}
}
