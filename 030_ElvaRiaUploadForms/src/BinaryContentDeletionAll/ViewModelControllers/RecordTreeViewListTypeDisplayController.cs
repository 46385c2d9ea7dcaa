/*
 * Decides how each node of a record tree view looks in a given record list (All, Removed, Pending
 * or Failed): whether it is visible, enabled or checkable, and whether its details are shown. Each
 * IRecordListDisplayer member hands off to a LibraryDataModel dispatcher. The dispatcher tests the
 * node's runtime type and calls the rule method for that model type. Checkability of a category is
 * worked out recursively from its child categories and records. The constructor chains a
 * ServiceContainer to the parent provider, GetService answers through it, and the Dispose pattern
 * releases it once.
 */
using System;
using System.ComponentModel.Design;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.ModelControllers;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModels;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModelControllers
{
    class RecordTreeViewListTypeDisplayController : IDisposable, IServiceProvider, IRecordListDisplayer
    {
        /// <summary>
        /// Set once Dispose(bool) has run, so the container is disposed at most once, even if
        /// Dispose is called again or the finalizer runs later.
        /// </summary>
        private bool disposed;

        /// <summary>
        /// The services.
        /// </summary>
        private ServiceContainer services;

        #region IDisposable Members

        /// <summary>
        /// The dispose method
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            // Dispose(true) has already released the container, so the finalizer is told not to
            // run.
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// The disposing flag is not read, so the container is disposed on both the explicit path
        /// and the finalizer path. Any exception from the container's Dispose is swallowed, so
        /// disposed is still set to true.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                try
                {
                    services.Dispose();
                }
                catch
                {
                }
                disposed = true;
            }
        }

        #endregion

        #region IServiceProvider Members

        /// <summary>
        /// Returns null only when no container exists. Otherwise the ServiceContainer answers, and
        /// it falls back to the parent provider given to the constructor when it holds no such
        /// service itself.
        /// </summary>
        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
            {
                return services.GetService(serviceType);
            }
            return null;
        }

        #endregion
		
		#region IRecordListDisplayer Members
		
		/// <summary>
		/// The four interface members add no logic. They pass the list type and node straight to
		/// the type-dispatching methods below.
		/// </summary>
		bool IRecordListDisplayer.AreDetailsVisible(RecordListTypes recordListType, LibraryDataModel model)
		{
			return AreLibraryDataModelDetailsVisible(recordListType, model);
		}
		
		bool? IRecordListDisplayer.IsCheckable(RecordListTypes recordListType, LibraryDataModel model)
		{
			return IsLibraryDataModelCheckable(recordListType, model);
		}
		
		bool IRecordListDisplayer.IsEnabled(RecordListTypes recordListType, LibraryDataModel model)
		{
			return IsLibraryDataModelEnabled(recordListType, model);
		}
		
		bool IRecordListDisplayer.IsVisible(RecordListTypes recordListType, LibraryDataModel model)
		{
			return IsLibraryDataModelVisible(recordListType, model);
		}
		
		#endregion
		
		#region Public Methods
		
		/// <summary>
		/// Initializes a new instance of the <see cref="RecordTreeViewListTypeDisplayController"/> class.
		/// </summary>
		public RecordTreeViewListTypeDisplayController(IServiceProvider parentProvider)
		{
			// Chaining to parentProvider lets lookups such as the LibraryRecordModelController in
			// GetLibraryRecordModel be resolved by the parent.
			services = new ServiceContainer(parentProvider);
		}

		/// <summary>
		/// Releases unmanaged resources and performs other cleanup operations before the
		/// <see cref="RecordTreeViewListTypeDisplayController"/> is reclaimed by garbage collection.
		/// </summary>
		~RecordTreeViewListTypeDisplayController()
		{
			// Runs only when Dispose was never called, and still disposes the container.
			Dispose(false);
		}
		
		#endregion
		
		#region LibraryCategoryModel
		
		/// <summary>
		/// In All and Pending, child categories are checked recursively first and the scan stops at
		/// the first true. If none is true, the records are scanned. A category with no children
		/// keeps null, which is then turned into false. Example: a category holding only a record
		/// with SyncOnline true and AutoRemoval, Removed and BeingRemoved all false returns true.
		/// Removed gives null, and Failed gives true without looking at the children.
		/// </summary>
		private bool? IsLibraryCategoryModelCheckable(RecordListTypes recordListType, LibraryCategoryModel model)
		{
			bool? checkable = null;
			switch (recordListType)
			{
				case RecordListTypes.All :
					foreach (LibraryCategoryModel currentModel in model.LibraryCategoryModels)
					{
						checkable = IsLibraryCategoryModelCheckable(recordListType, currentModel);
						if(checkable != null && (bool)checkable)
						{
							break;
						}
					}
					if(checkable == null || !(bool)checkable)
					{
						foreach (LibraryRecordModel currentModel in model.LibraryRecordModels)
						{
							checkable = IsLibraryRecordModelCheckable(recordListType, currentModel);
							if(checkable != null && (bool)checkable)
							{
								break;
							}
						}
					}
					if(checkable == null)
					{
						checkable = false;
					}
					break;
				case RecordListTypes.Removed :
				
					checkable = null;
					
					break;
				case RecordListTypes.Pending :
					
					if(checkable == null || !(bool)checkable)
					{
						foreach (LibraryCategoryModel currentModel in model.LibraryCategoryModels)
						{
							checkable = IsLibraryCategoryModelCheckable(recordListType, currentModel);
							if(checkable != null && (bool)checkable)
							{
								break;
							}
						}
					}
					if(checkable == null || !(bool)checkable)
					{
						foreach (LibraryRecordModel currentModel in model.LibraryRecordModels)
						{
							checkable = IsLibraryRecordModelCheckable(recordListType, currentModel);
							if(checkable != null && (bool)checkable)
							{
								break;
							}
						}
					}
					if(checkable == null)
					{
						checkable = false;
					}
					break;
					
				case RecordListTypes.Failed :
	
					checkable = true;
					
					break;
			}
			return checkable;
		}
		
		#endregion
		
		#region LibraryRecordModel
		
		/// <summary>
		/// In All, true only for a record that is synced online, not auto-removed, not removed and
		/// not being removed. Pending and Failed only exclude records being removed. Removed, like
		/// any other list type, gives null.
		/// </summary>
		private bool? IsLibraryRecordModelCheckable(RecordListTypes recordListType, LibraryRecordModel model)
		{
			bool? checkable = null;
			switch (recordListType)
			{
				case RecordListTypes.All :
				
					if(model.SyncOnline && !model.AutoRemoval && !model.Removed)
					{
						if(model.BeingRemoved)
						{
							checkable = false;
						}
						else
						{
							checkable = true;
						}
					}
					else
					{
						checkable = false;
					}
					
					break;
					
				case RecordListTypes.Pending :
				
					if(model.BeingRemoved)
					{
						checkable = false;
					}
					else
					{
						checkable = true;
					}
					
					break;
					
				case RecordListTypes.Failed :
				
					if(model.BeingRemoved)
					{
						checkable = false;
					}
					else
					{
						checkable = true;
					}
					
					break;
				case RecordListTypes.Removed :
				
					checkable = null;
					
					break;
			}
			return checkable;
		}
		
		#endregion
		
		#region LibraryDataModelEnabled
		
		/// <summary>
		/// Anything that is not a category is cast to LibraryRecordModel, so a chapter or file
		/// status node here throws InvalidCastException.
		/// </summary>
		private bool? IsLibraryDataModelCheckable(RecordListTypes recordListType, LibraryDataModel model)
		{
			bool? isCheckable = null;
			if(model is LibraryCategoryModel)
			{
				isCheckable = IsLibraryCategoryModelCheckable(recordListType, (LibraryCategoryModel)model);
			}
			else
			{
				isCheckable = IsLibraryRecordModelCheckable(recordListType, (LibraryRecordModel)model);
			}
			return isCheckable;
		}
		
		#endregion
		
		#region LibraryCategoryModel
		
		/// <summary>
		/// Categories are enabled in every list.
		/// </summary>
		private bool IsLibraryCategoryModelEnabled(RecordListTypes recordListType, LibraryCategoryModel model)
		{
			return true;
		}
		
		#endregion
		
		#region LibraryRecordModel
		
		/// <summary>
		/// Only the All list can disable a record: it is disabled when it is not synced online, or
		/// when it is synced but auto-removed. Every other list leaves it enabled.
		/// </summary>
		private bool IsLibraryRecordModelEnabled(RecordListTypes recordListType, LibraryRecordModel model)
		{
			bool enabled = true;
			switch (recordListType)
			{
				case RecordListTypes.All : 
				
					if(model.SyncOnline)
					{
						if(model.AutoRemoval)
						{
							enabled = false;
						}
					}
					else
					{
							enabled = false;
					}
					
					break;
			}
			return enabled;
		}
		
		#endregion
		
		#region LibraryDataModel
		
		/// <summary>
		/// Same split as the checkable dispatcher: a node that is not a category must be a
		/// LibraryRecordModel, or the cast throws.
		/// </summary>
		private bool IsLibraryDataModelEnabled(RecordListTypes recordListType, LibraryDataModel model)
		{
			bool enabled = false;
			if(model is LibraryCategoryModel)
			{
				enabled = IsLibraryCategoryModelEnabled(recordListType, (LibraryCategoryModel)model);
			}
			else
			{
				enabled = IsLibraryRecordModelEnabled(recordListType, (LibraryRecordModel)model);
			}
			return enabled;
		}
		
		#endregion
		
		#region LibraryCategoryModel
		
		/// <summary>
		/// Categories are visible in every list.
		/// </summary>
		private bool IsLibraryCategoryModelVisible(RecordListTypes recordListType, LibraryCategoryModel model)
		{
			return true;
		}
		
		#endregion
		
		#region LibraryRecordModel
		
		/// <summary>
		/// Starts hidden, so any list type without a case leaves the record invisible.
		/// </summary>
		private bool IsLibraryRecordModelVisible(RecordListTypes recordListType, LibraryRecordModel model)
		{
			bool visible = false;
			switch (recordListType)
			{
				case RecordListTypes.All :
					visible = true;
					break;
				
				case RecordListTypes.Removed :
				
					// The Removed list shows removed records, but not those that were
					// auto-removed.
					if(model.Removed && !model.AutoRemoval)
					{
						visible = true;
					}
					
					break;
				
				case RecordListTypes.Pending :
				
					// && binds tighter than ||, so the record shows when Selected is true, or when
					// it is being removed whatever Selected holds. A null Selected counts as not
					// selected.
					if(model.Selected != null && (bool)model.Selected || model.BeingRemoved)
					{
						visible = true;
					}
					
					break;
				
				case RecordListTypes.Failed :
				
					// The Failed list shows only synced, non-auto-removed records whose removal
					// failed.
					if(model.SyncOnline && model.RemovalFailed && !model.AutoRemoval)
					{
						visible = true;
					}
					
					break;
			}
			return visible;
		}
		
		#endregion
		
		#region LibraryChapterModel
		
		/// <summary>
		/// In All, Pending and Failed a chapter shows only when its removal failed and it carries a
		/// non-empty RemovalError. The Removed list never shows chapters.
		/// </summary>
		private bool IsLibraryChapterModelVisible(RecordListTypes recordListType, LibraryChapterModel model)
		{
			bool visible = false;
			switch (recordListType)
			{
				case RecordListTypes.All :
					
					if(model.RemovalFailed && !String.IsNullOrEmpty(model.RemovalError))
					{
						visible = true;
					}
					
					break;
					
				case RecordListTypes.Pending :
				
					if(model.RemovalFailed && !String.IsNullOrEmpty(model.RemovalError))
					{
						visible = true;
					}
				
					break;
				case RecordListTypes.Failed :
				
					if(model.RemovalFailed && !String.IsNullOrEmpty(model.RemovalError))
					{
						visible = true;
					}
				
					break;
			}
			return visible;
		}
		
		#endregion
		
		#region LibraryChapterFileStatusModel
		
		/// <summary>
		/// StatusValid is a nullable bool. All shows only statuses that are explicitly false, and
		/// Pending shows every status. Failed also shows unknown (null) statuses that carry a
		/// non-empty Message. Removed shows none.
		/// </summary>
		private bool IsLibraryChapterFileStatusModelVisible(RecordListTypes recordListType, LibraryChapterFileStatusModel model)
		{
			bool visible = false;
			switch (recordListType)
			{
				case RecordListTypes.All :
				
					if(model.StatusValid != null && !(bool)model.StatusValid)
					{
						visible = true;
					}
					
					break;
				
				case RecordListTypes.Pending :
				
					visible = true;
					
					break;
				
				case RecordListTypes.Failed :
				
					if(model.StatusValid != null && !(bool)model.StatusValid)
					{
						visible = true;
					}
					else if(model.StatusValid == null && !String.IsNullOrEmpty(model.Message))
					{
						visible = true;
					}
					
					break;
			}
			return visible;
		}
		
		#endregion
		
		#region LibraryDataModel
		
		/// <summary>
		/// Types other than the four handled throw NotSupportedException naming the type. A null
		/// model reaches the else branch and fails on GetType.
		/// </summary>
		private bool IsLibraryDataModelVisible(RecordListTypes recordListType, LibraryDataModel model)
		{
			bool visible = false;
			if(model is LibraryCategoryModel)
			{
				visible = IsLibraryCategoryModelVisible(recordListType, (LibraryCategoryModel)model);
			}
			else if(model is LibraryRecordModel)
			{
				visible = IsLibraryRecordModelVisible(recordListType, (LibraryRecordModel)model);
			}
			else if(model is LibraryChapterModel)
			{
				visible = IsLibraryChapterModelVisible(recordListType, (LibraryChapterModel)model);
			}
			else if(model is LibraryChapterFileStatusModel)
			{
				visible = IsLibraryChapterFileStatusModelVisible(recordListType, (LibraryChapterFileStatusModel)model);
			}
			else
			{
				throw new NotSupportedException("LibraryDataModel type was not supported. " + model.GetType().Name);
			}
			return visible;
		}
		
		#endregion
		
		#region LibraryCategoryModel
		
		/// <summary>
		/// Categories never show details.
		/// </summary>
		private bool AreLibraryCategoryModelDetailsVisible(RecordListTypes recordListType, LibraryCategoryModel model)
		{
			return false;
		}
		
		#endregion
		
		#region LibraryRecordModel
		
		/// <summary>
		/// An auto-removed record never shows details, whatever the list type. Removed always gives
		/// false.
		/// </summary>
		private bool AreLibraryRecordModelDetailsVisible(RecordListTypes recordListType, LibraryRecordModel model)
		{
			bool detailsVisible = false;
			if(model.AutoRemoval)
			{
				return false;
			}
			switch (recordListType)
			{
				case RecordListTypes.All :
				
					// In All, a failed removal is enough. Otherwise, a record being removed shows
					// details only when at least one of its chapters passes the chapter visibility
					// rule.
					if(model.RemovalFailed)
					{
						detailsVisible = true;
					}
					else if(model.BeingRemoved)
					{
						foreach (LibraryChapterModel currentLibraryChapterModel in model.LibraryChapterModels)
						{
							if(IsLibraryChapterModelVisible(recordListType, currentLibraryChapterModel))
							{
								detailsVisible = true;
								break;
							}
						}
					}
					
					break;
				
				case RecordListTypes.Pending :
					
					// Pending relies on the chapter visibility rule alone, so the details show
					// when any chapter has a failed removal with an error text.
					foreach (LibraryChapterModel currentLibraryChapterModel in model.LibraryChapterModels)
					{
						if(IsLibraryChapterModelVisible(recordListType, currentLibraryChapterModel))
						{
							detailsVisible = true;
							break;
						}
					}
					
					break;
				
				case RecordListTypes.Failed :
				
					if(model.RemovalFailed)
					{
						detailsVisible = true;
					}
					
					break;
			}
			return detailsVisible;
		}
		
		#endregion
		
		#region LibraryChapterModel
		
		/// <summary>
		/// In All and Failed, details show only when the chapter's removal failed and at least one
		/// of its file statuses is explicitly invalid. Pending and Removed always give false.
		/// </summary>
		private bool AreLibraryChapterModelDetailsVisible(RecordListTypes recordListType, LibraryChapterModel model)
		{
			bool detailsVisible = false;
			switch (recordListType)
			{
				case RecordListTypes.All :
					
					if(model.RemovalFailed)
					{
						foreach (LibraryChapterFileStatusModel currentModel in model.LibraryChapterFileStatusModels)
						{
							if(currentModel.StatusValid != null && !(bool)currentModel.StatusValid)
							{
								detailsVisible = true;
								break;
							}
						}
					}
					
					break;
				
				case RecordListTypes.Failed :
				
					if(model.RemovalFailed)
					{
						foreach (LibraryChapterFileStatusModel currentModel in model.LibraryChapterFileStatusModels)
						{
							if(currentModel.StatusValid != null && !(bool)currentModel.StatusValid)
							{
								detailsVisible = true;
								break;
							}
						}
					}
					
					break;
			}
			return detailsVisible;
		}
		
		#endregion
		
		#region LibraryDataModel
		
		/// <summary>
		/// Unlike the visibility dispatcher, this one has no case for file status models, so they
		/// throw NotSupportedException here.
		/// </summary>
		private bool AreLibraryDataModelDetailsVisible(RecordListTypes recordListType, LibraryDataModel model)
		{
			bool detailsVisible = false;
			if(model is LibraryCategoryModel)
			{
				detailsVisible = AreLibraryCategoryModelDetailsVisible(recordListType, (LibraryCategoryModel)model);
			}
			else if(model is LibraryRecordModel)
			{
				detailsVisible = AreLibraryRecordModelDetailsVisible(recordListType, (LibraryRecordModel)model);
			}
			else if(model is LibraryChapterModel)
			{
				detailsVisible = AreLibraryChapterModelDetailsVisible(recordListType, (LibraryChapterModel)model);
			}
			else
			{
				throw new NotSupportedException("LibraryDataModel type was not supported. " + model.GetType().Name);
			}
			return detailsVisible;
		}
		
		#endregion
		
		#region Last Accessed
		
		/// <summary>
		/// A single-entry cache holding the record fetched most recently by GetLibraryRecordModel.
		/// </summary>
		private LibraryRecordModel lastAccessedLibraryRecordModel;
		
		/// <summary>
		/// Finds a chapter's parent record by ParentId. When the cached record has that Id it is
		/// returned as is, without refetching. Otherwise the record is loaded through the
		/// LibraryRecordModelController resolved from this provider and replaces the cache.
		/// Chapters with alternating parents therefore fetch each time.
		/// </summary>
		private LibraryRecordModel GetLibraryRecordModel(LibraryChapterModel libraryChapterModel)
		{
			int libraryRecordId = libraryChapterModel.ParentId;
			if(lastAccessedLibraryRecordModel != null && lastAccessedLibraryRecordModel.Id == libraryRecordId)
			{
				return lastAccessedLibraryRecordModel;
			}
			LibraryRecordModelController folderLibrarySelectedRecordModelController = this.GetService<LibraryRecordModelController>();
			LibraryRecordModel libraryRecordModel = (LibraryRecordModel)((IModelController)folderLibrarySelectedRecordModelController).GetModel(new LibraryRecordModelController.Parameter()
            {
				Id = libraryRecordId
            });
            lastAccessedLibraryRecordModel = libraryRecordModel;
			return libraryRecordModel;
		}
		
		#endregion
    }
}
