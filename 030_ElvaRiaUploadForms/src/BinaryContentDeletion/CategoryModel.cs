/*
 * Holds one node of a category tree: an integer id, a title, and observable collections of child
 * categories and child records. Each setter raises a change notification only when the new value
 * differs from the stored one.
 */
using System.Collections.ObjectModel;

namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
	internal class CategoryModel : ModelBase
	{
		private int id;
		private string title;
		private ObservableCollection<CategoryModel> childCategoryModels;
		private ObservableCollection<RecordModel> childRecordModels;

		public int Id
		{
			get { return id; }
			set
			{
				// Ints and strings compare by value here, but the two collection setters compare
				// by reference. So assigning a different collection instance notifies even when
				// its contents are the same.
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

		public ObservableCollection<CategoryModel> ChildCategoryModels
		{
			get { return childCategoryModels; }
			set
			{
				if (childCategoryModels != value)
				{
					childCategoryModels = value;
					OnPropertyChanged("ChildCategoryModels");
				}
			}
		}

		public ObservableCollection<RecordModel> ChildRecordModels
		{
			get { return childRecordModels; }
			set
			{
				if (childRecordModels != value)
				{
					childRecordModels = value;
					OnPropertyChanged("ChildRecordModels");
				}
			}
		}

		/// <summary>
		/// Both child collections start empty rather than null, so code that subscribes to their
		/// CollectionChanged events right after construction always finds an instance.
		/// </summary>
		public CategoryModel()
		{
			childCategoryModels = new ObservableCollection<CategoryModel>();
			childRecordModels = new ObservableCollection<RecordModel>();
		}
	}
}
