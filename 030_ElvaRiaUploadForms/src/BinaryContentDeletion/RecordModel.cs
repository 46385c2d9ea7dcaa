using System.Collections.ObjectModel;

namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
	/// <summary>
	/// A library record of the deletion tool: where it sits in the category tree, which list
	/// (ready, deleted, failed) it belongs to, its chapters and the last error. Setters raise
	/// PropertyChanged only when the value actually differs.
	/// </summary>
	internal class RecordModel : ModelBase
	{
		private int id;
		private string title;
		private int categoryId;
		private RecordListViewTypes viewType;
		private string errorMessage;
		private ObservableCollection<ChapterModel> chapters;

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

		public int CategoryId
		{
			get { return categoryId; }
			set
			{
				if (categoryId != value)
				{
					categoryId = value;
					OnPropertyChanged("CategoryId");
				}
			}
		}

		public RecordListViewTypes ViewType
		{
			get { return viewType; }
			set
			{
				if (viewType != value)
				{
					viewType = value;
					OnPropertyChanged("ViewType");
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

		public ObservableCollection<ChapterModel> Chapters
		{
			get { return chapters; }
			set
			{
				if (!ReferenceEquals(chapters, value))
				{
					chapters = value;
					OnPropertyChanged("Chapters");
				}
			}
		}

		/// <summary>
		/// The controllers subscribe to this exact Chapters instance.
		/// </summary>
		public RecordModel()
		{
			chapters = new ObservableCollection<ChapterModel>();
			viewType = RecordListViewTypes.ReadyToDelete;
		}
	}
}
