/*
 * Builds and refreshes the tree of category, record, chapter and file-status models behind the
 * binary content deletion view, using a library data reader and a content deleter. Each refresh
 * creates a short-lived OperationContext. That is a child service container chained to this
 * controller, holding its own remote reader and deleter whose cache flags apply to that pass only.
 * A full refresh walks down from the root category; at each level it creates or updates a model
 * for every id read, then hands the ids seen before and the ids read now to the model controllers
 * for removal. A single-record refresh builds only the category chain above one record. Each pass
 * raises ProcessStarted and then either ProcessCompleted or ProcessAborted with the caught
 * exception, and access is gated by one token for full refreshes and one token per record id.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Linq;
using ElvaRia.Upload.Components;
using ElvaRia.Library.Components;

namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
    /// <summary>
    /// Acts as the parent provider for every OperationContext, so services in the container passed
    /// to the constructor (the model controllers, for instance) resolve from inside an operation.
    /// </summary>
    class LibraryDataModelController : IDisposable, IServiceProvider, IDataModelController
    {
        #region Fields

        private bool disposed;
        /// <summary>
        /// Child container of the provider given to the constructor; lookups through
        /// IServiceProvider.GetService fall through to that parent when a service is not registered
        /// here.
        /// </summary>
        private ServiceContainer services;
        /// <summary>
        /// Shared by InitializeDataModels and IDataModelController.UpdateDataModels and passed by
        /// ref to ThreadSafeAccessor; a call that fails to acquire it returns without refreshing.
        /// </summary>
        private int dataModelsUpdateToken;
        private EventHandler<DataModelControllerEventArgs> processStarted;
        private EventHandler<DataModelControllerEventArgs> processCompleted;
        private EventHandler<DataModelControllerEventArgs> processAborted;
        /// <summary>
        /// Per-record access tokens keyed by record id; the dictionary itself is the lock object
        /// for lookups and inserts, and an entry once added is reused by later calls for the same
        /// id.
        /// </summary>
        private Dictionary<int, RecordAccessToken> recordAccessTokens;

        #endregion Fields

        #region Constructors

        public LibraryDataModelController(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);
            dataModelsUpdateToken = 0;
            recordAccessTokens = new Dictionary<int,RecordAccessToken>();
        }

        #endregion Constructors

        #region IDisposable Members

        public void Dispose()
        {
            // Do not change this code. Put cleanup code in Dispose(bool disposing).
            Dispose(true);
            // After an explicit dispose the finalizer has nothing left to do, so it is suppressed.
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// The explicit path and the finalizer path both dispose the service container; any
        /// exception it throws is swallowed, and the disposed flag turns later calls into no-ops.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            // Check to see if Dispose has already been called.
            if (!disposed)
            {
                // Call the appropriate methods to clean up 
                // unmanaged resources here.
                // If disposing is false, 
                // only the following code is executed.

                try
                {
                    services.Dispose();
                }
                catch
                {
                }

                // Note disposing has been done.
                disposed = true;
            }
        }

        #endregion IDisposable Members

        #region IServiceProvider Members

        /// <summary>
        /// Lets OperationContext instances created with this controller as parent resolve services
        /// through this container and, beyond it, the parent provider.
        /// </summary>
        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
            {
                return services.GetService(serviceType);
            }
            return null;
        }

        #endregion IServiceProvider Members

        #region Destructor

        ~LibraryDataModelController()
        {
            // Do not re-create Dispose clean-up code here.
            // Calling Dispose(false) is optimal in terms of
            // readability and maintainability.
            Dispose(false);
        }

        #endregion Destructor

        /// <summary>
        /// Runs two full refreshes back to back. The first limits both the deleter and the reader
        /// to cached data, so models are built from the cache. The second uses a fresh context with
        /// the remote controllers at their default settings. Each pass raises its own Started and
        /// Completed or Aborted events, and if the shared token cannot be acquired the call returns
        /// without raising any event.
        /// </summary>
        public void InitializeDataModels()
        {
            if (!ThreadSafeAccessor.AcquireAccess(ref dataModelsUpdateToken))
            {
                return;
            }
            try
            {
                using (OperationContext context = new OperationContext(this))
                {
                    context.SetLibraryContentDeleterUseCacheOnly(true);
                    context.SetLibraryDataReaderUseCacheOnly(true);
                    UpdateAllDataModels(context);
                }

                // A new context is needed because the cache-only flags were set on the first
                // context's own remote controllers; this one starts with fresh instances.
                using (OperationContext context = new OperationContext(this))
                {
                    UpdateAllDataModels(context);
                }
            }
            finally
            {
                // Released in finally so an exception thrown while creating or disposing a context
                // does not leave the token held and block later refreshes.
                ThreadSafeAccessor.ReturnAccess(ref dataModelsUpdateToken);
            }
        }

        /// <summary>
        /// Full refresh in one pass where only the deleter may use its cache when possible and the
        /// reader keeps its default. It shares dataModelsUpdateToken with InitializeDataModels, so
        /// it returns at once if that token cannot be acquired.
        /// </summary>
        void IDataModelController.UpdateDataModels()
        {
            if (!ThreadSafeAccessor.AcquireAccess(ref dataModelsUpdateToken))
            {
                return;
            }
            try
            {
                using(OperationContext context = new OperationContext(this))
                {
                    context.SetLibraryContentDeleterUseCacheWhenPossible(true);
                    UpdateAllDataModels(context);
                }
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref dataModelsUpdateToken);
            }
        }

        /// <summary>
        /// Refreshes one record and the category chain above it. The record's token is looked up or
        /// created under the dictionary lock and then acquired outside the lock, so other record
        /// ids are not held up. It is separate from dataModelsUpdateToken, so a full refresh does
        /// not gate this call.
        /// </summary>
        void IDataModelController.UpdateRecordModel(int recordId)
        {
            Dictionary<int, RecordAccessToken> accessToken = recordAccessTokens;
            RecordAccessToken accessTokenItem = null;
            lock (accessToken)
            {
                if (accessToken.ContainsKey(recordId))
                {
                    accessTokenItem = accessToken[recordId];
                }
                else
                {
                    accessTokenItem = new RecordAccessToken
                    {
                        recordId = recordId
                    };
                    accessToken.Add(recordId, accessTokenItem);
                }
            }

            // Passed by ref, which is why RecordAccessToken exposes token as a field rather than a
            // property.
            if (!ThreadSafeAccessor.AcquireAccess(ref accessTokenItem.token))
            {
                return;
            }
            try
            {
                using (OperationContext context = new OperationContext(this))
                {
                    // Unlike the full refreshes, both the deleter and the reader may use cached
                    // data here.
                    context.SetLibraryContentDeleterUseCacheWhenPossible(true);
                    context.SetLibraryDataReaderUseCacheWhenPossible(true);
                    UpdateSingleRecordModel(context, recordId);
                }
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref accessTokenItem.token);
            }
        }

        /// <summary>
        /// Clears cached data through short-lived remote controllers created with this controller
        /// as provider, deleter first and then reader; each one is disposed right after use.
        /// </summary>
        void IDataModelController.ClearRecordModelCache()
        {
            using (RemoteLibraryContentDeleterController remoteDeleter = new RemoteLibraryContentDeleterController(this))
            {
                remoteDeleter.ClearCacheData();
            }
            using (RemoteLibraryDataReaderController remoteReader = new RemoteLibraryDataReaderController(this))
            {
                remoteReader.ClearCacheData();
            }

        }

        /// <summary>
        /// Explicit interface events backed by private delegate fields; the three On methods below
        /// raise them.
        /// </summary>
        event EventHandler<DataModelControllerEventArgs> IDataModelController.ProcessStarted
        {
            add
            {
                processStarted += value;
            }
            remove
            {
                processStarted -= value;
            }
        }

        event EventHandler<DataModelControllerEventArgs> IDataModelController.ProcessCompleted
        {
            add
            {
                processCompleted += value;
            }
            remove
            {
                processCompleted -= value;
            }
        }

        event EventHandler<DataModelControllerEventArgs> IDataModelController.ProcessAborted
        {
            add
            {
                processAborted += value;
            }
            remove
            {
                processAborted -= value;
            }
        }


        /// <summary>
        /// Handlers run synchronously on the thread performing the refresh, before the refresh
        /// continues.
        /// </summary>
        private void OnProcessStarted(DataModelControllerEventArgs e)
        {
            if (processStarted != null)
            {
                processStarted(this, e);
            }
        }

        private void OnProcessCompleted(DataModelControllerEventArgs e)
        {
            if (processCompleted != null)
            {
                processCompleted(this, e);
            }
        }

        private void OnProcessAborted(DataModelControllerEventArgs e)
        {
            if (processAborted != null)
            {
                processAborted(this, e);
            }
        }

        /// <summary>
        /// Makes a category model from the id and title read from the library through
        /// CategoryModelController.CreateModel; it does not attach the model to a parent.
        /// </summary>
        private CategoryModel CreateSingleCategoryModel(OperationContext context, LibraryCategoryData categoryData)
        {
            CategoryModelController categoryController = context.GetService<CategoryModelController>();
            int categoryId = categoryData.Id;
            string categoryTitle = categoryData.Title;
            CategoryModelController.ModelParameter parameter = new CategoryModelController.ModelParameter
            {
                Id = categoryId,
                Title = categoryTitle
            };
            return ((IModelController)categoryController).CreateModel(parameter) as CategoryModel;
        }

        /// <summary>
        /// Returns the model for a category, building any missing ancestors first. Example:
        /// category 7 has no model and its parent 3 has one, so the call reads category 3,
        /// recurses, gets the existing model for 3, then creates 7 and adds it as a child of 3.
        /// Recursion stops at the first ancestor that already has a model.
        /// </summary>
        private CategoryModel CreateChainedCategoryModels(OperationContext context, LibraryCategoryData categoryData)
        {
            int categoryId = categoryData.Id;
            CategoryModelController.ModelParameter parameter = new CategoryModelController.ModelParameter
            {
                Id = categoryId
            };
            CategoryModel newCategoryModel = ((IModelController)context.GetService<CategoryModelController>()).GetModel(parameter) as CategoryModel;

            if (newCategoryModel == null)
            {
                ILibraryDataReader libraryDataReader = context.GetService<ILibraryDataReader>();
                int parentCategoryId = categoryData.ParentId;
                LibraryCategoryData parentCategoryData = libraryDataReader.GetCategory(parentCategoryId);
                // The parent is built before the child so that a parent model exists when
                // AddChildCategoryModel is called.
                CategoryModel parentCategoryModel = CreateChainedCategoryModels(context, parentCategoryData);

                newCategoryModel = CreateSingleCategoryModel(context, categoryData);
                context.GetService<CategoryModelController>().AddChildCategoryModel(newCategoryModel, parentCategoryModel);
            }
            return newCategoryModel;
        }

        private bool IsBinaryReadyToDeleteCheckDeleter(OperationContext context, int recordId)
        {
            ILibraryContentDeleter contentDeleter = context.GetService<ILibraryContentDeleter>();
            return contentDeleter.IsBinaryReadyToDelete(recordId);
        }

        private bool IsBinaryDeletedCheckDeleter(OperationContext context, int recordId)
        {
            ILibraryContentDeleter contentDeleter = context.GetService<ILibraryContentDeleter>();
            return contentDeleter.IsBinaryDeleted(recordId);
        }

        /// <summary>
        /// Classifies a record by running the checks in order: not ready to delete gives Undefined,
        /// deleted gives Deleted, a deletion result with status Failed gives Failed, and anything
        /// else gives ReadyToDelete. Because Deleted is checked first, a deleted record is never
        /// reported as Failed even if its result status is Failed.
        /// </summary>
        private RecordListViewTypes GetViewType(OperationContext context, int recordId)
        {
            RecordListViewTypes recordListView = RecordListViewTypes.Undefined;
            if (!IsBinaryReadyToDeleteCheckDeleter(context, recordId))
            {
                return RecordListViewTypes.Undefined;
            }
            else if (IsBinaryDeletedCheckDeleter(context, recordId))
            {
                recordListView = RecordListViewTypes.Deleted;
            }           
            else if (context.GetService<ILibraryContentDeleter>().GetDeletionResult(recordId).Status == ProcessStatus.Failed)
            {
                recordListView = RecordListViewTypes.Failed;
            }
            else
            {
                recordListView = RecordListViewTypes.ReadyToDelete;
            }
            return recordListView;
        }

        /// <summary>
        /// Creates or refreshes the record model with its current title, category and view type. If
        /// a model with this id already sits under another category, it is first removed from that
        /// category's ChildRecordModels. A record moved between categories therefore does not stay
        /// listed under both once the caller adds it to the new one.
        /// </summary>
        private RecordModel CreateRecordModel(OperationContext context, LibraryRecordData recordData, CategoryModel categoryModel)
        {
            RecordModelController recordController = context.GetService<RecordModelController>();
            int categoryId = categoryModel.Id;
            int recordId = recordData.Id;
            string recordTitle = recordData.Title;
            RecordListViewTypes viewType = GetViewType(context, recordId);

            RecordModelController.ModelParameter parameter = new RecordModelController.ModelParameter
            {
                CategoryId = categoryId,
                Id = recordId,
                Title = recordTitle,
                ViewType = viewType
            };
            RecordModel exitingRecordModel = ((IModelController)recordController).GetModel(parameter) as RecordModel;
            if (exitingRecordModel != null)
            {
                int oldCategoryId = exitingRecordModel.CategoryId;
                if (exitingRecordModel.CategoryId != categoryId)
                {
                    CategoryModelController categoryModelController = context.GetService<CategoryModelController>();

                    CategoryModelController.ModelParameter oldCategoryParameter = new CategoryModelController.ModelParameter
                    {
                        Id = oldCategoryId
                    };
                    CategoryModel oldCategory = ((IModelController)categoryModelController).GetModel(oldCategoryParameter) as CategoryModel;
                    if (oldCategory != null)
                    {
                        if (oldCategory.ChildRecordModels.Contains(exitingRecordModel))
                        {
                            oldCategory.ChildRecordModels.Remove(exitingRecordModel);
                        }
                    }
                }
            }

            // CreateModel is called whether or not a model was found; the lookup above only
            // detaches the model from its previous category.
            exitingRecordModel = ((IModelController)recordController).CreateModel(parameter) as RecordModel;
            return exitingRecordModel;
        }

        private ChapterModel CreateChapterModel(OperationContext context, LibraryChapterData chapterData, RecordModel recordModel)
        {
            ChapterModelController chapterController = context.GetService<ChapterModelController>();
            int recordId = recordModel.Id;
            int chapterId = chapterData.Id;
            string chapterTitle = chapterData.Title;
            // The chapter number is the record's current chapter count plus one; for example, a
            // record holding 2 chapter models gives the next created chapter Number 3.
            int chapterNumber = recordModel.Chapters.Count + 1;

            ChapterModelController.ModelParameter parameter = new ChapterModelController.ModelParameter
            {
                RecordId = recordId,
                Id = chapterId,
                Title = chapterTitle,
                Number = chapterNumber
            };
            return ((IModelController)chapterController).CreateModel(parameter) as ChapterModel;
        }

        private FileStatusModel CreateFileStatusModel(OperationContext context, LibraryContentDeletionFileStatusResult fileStatusResult, ChapterModel chapterModel)
        {
            FileStatusModelController fileStatusCntroller = context.GetService<FileStatusModelController>();
            int chapterId = chapterModel.Id;
            // An error message is carried only for a Failed result, and other statuses give null.
            // Of the locals below, status holds ExpectingFileStatus and expectingStatus holds
            // Status, matching the parameter fields each is assigned to.
            string errorMessage = fileStatusResult.Status == ProcessStatus.Failed ? fileStatusResult.Message : null;
            LibraryFileStatus status = fileStatusResult.ExpectingFileStatus;
            ProcessStatus expectingStatus = fileStatusResult.Status;

            FileStatusModelController.ModelParameter modelParkameter = new FileStatusModelController.ModelParameter
            {
                ChapterId = chapterId,
                ErrorMessage = errorMessage,
                ExpectingStatus = status,
                Status = expectingStatus
            };
            return ((IModelController)fileStatusCntroller).CreateModel(modelParkameter) as FileStatusModel;
        }

        /// <summary>
        /// Reconciles a category's child categories with the library and calls
        /// UpdateCategoryRecordModels on each child, so the whole subtree below it, categories and
        /// records, is refreshed depth first. The view ids are captured before the loop, so
        /// children added during it are not counted as old entries when both id lists go to
        /// RemoveChildCategoryModels.
        /// </summary>
        private void UpdateCategoryModels(OperationContext context, CategoryModel categoryModel)
        {
            ILibraryDataReader libraryDataReader = context.GetService<ILibraryDataReader>();
            int categoryId = categoryModel.Id;
            LibraryCategoryData[] childCategoryData = libraryDataReader.GetChildCategories(categoryId);
            int[] childCategoryIdsFromDatabase = childCategoryData.Select(c => c.Id).ToArray();
            List<int> childCategoryIdsFromView = categoryModel.ChildCategoryModels.Select(c => c.Id).ToList();

            CategoryModelController categoryController = context.GetService<CategoryModelController>();
            foreach (LibraryCategoryData data in childCategoryData)
            {
                CategoryModel childCategoryModel = CreateSingleCategoryModel(context, data);
                categoryController.AddChildCategoryModel(childCategoryModel, categoryModel);
                UpdateCategoryRecordModels(context, childCategoryModel);
            }

            categoryController.RemoveChildCategoryModels(childCategoryIdsFromView, childCategoryIdsFromDatabase, categoryModel);
        }


        /// <summary>
        /// Returns true only when some, but not all, chapters have both the Ready and the
        /// DeletionInProgress flags set. Example: with 3 chapters, 1 matching gives true, while 0
        /// or 3 matching give false; a record with no chapters gives false.
        /// </summary>
        private bool IsDeletionInProgress(RecordModel recordModel)
        {
            if (recordModel.Chapters.Count > 0)
            {
                int allChapterCount = recordModel.Chapters.Count;
                int inProgressChapterCount = 0;

                foreach (ChapterModel chapterModel in recordModel.Chapters)
                {
                    if ((chapterModel.FileStatus & LibraryFileStatus.Ready) == LibraryFileStatus.Ready &&
                        ((chapterModel.FileStatus & LibraryFileStatus.DeletionInProgress) == LibraryFileStatus.DeletionInProgress))
                    {
                        inProgressChapterCount++;
                    }
                }

                if (inProgressChapterCount == 0)
                {
                    return false;
                }

                if (allChapterCount == inProgressChapterCount)
                {
                    return false;
                }

               

                return true;
            }
            else
            {
                return false;
            }
        }
        
        /// <summary>
        /// Copies the deleter's latest result for a record onto its chapter models, returning early
        /// when there is no result, no chapter models or no chapter results. A Failed record result
        /// sets the record's ErrorMessage, and other statuses leave that message as it was.
        /// </summary>
        private void UpdateFileStatusModel(OperationContext context, RecordModel recordModel)
        {
            ILibraryContentDeleter  contentDeleter = context.GetService<ILibraryContentDeleter>();
            int recordId = recordModel.Id;
            LibraryContentDeletionRecordResult recordResult = contentDeleter.GetDeletionResult(recordId);
            if (recordResult == null)
            {
                return;
            }
            if (recordResult.Status == ProcessStatus.Failed)
            {
                recordModel.ErrorMessage = recordResult.Message;
            }

            if (recordModel.Chapters == null || recordModel.Chapters.Count == 0)
            {
                return;
            }

            if (recordResult.Chapters == null || recordResult.Chapters.Length == 0)
            {
                return;
            }

            ChapterModelController chapterController = context.GetService<ChapterModelController>();
            foreach (LibraryContentDeletionChapterResult chapterResult in recordResult.Chapters)
            {
                // Chapter results whose id matches no chapter model are skipped.
                ChapterModel chapterModel = recordModel.Chapters.FirstOrDefault(c => c.Id == chapterResult.Id);
                if (chapterModel != null)
                {
                    // The message is set for failed chapters and reset to null otherwise, so a
                    // chapter that later succeeds loses its old message.
                    chapterModel.ErrorMessage = chapterResult.Status == ProcessStatus.Failed ? chapterResult.Message : null;
                    chapterModel.FileStatus = chapterResult.FileStatus;
                    chapterModel.Successful = (chapterResult.Status == ProcessStatus.Successful);

                    // A null or empty list of file status results empties the chapter's file
                    // status models.
                    if (chapterResult.FileStatusResults == null)
                    {
                        chapterModel.FileStatusModels.Clear();
                        continue;
                    }
                    if (chapterResult.FileStatusResults.Length == 0)
                    {
                        chapterModel.FileStatusModels.Clear();
                        continue;
                    }

                    // update File status model list
                    FileStatusModelController fsController = context.GetService<FileStatusModelController>();
                    // Old and new lists are keyed by expected file status rather than by an id.
                    // The old list is taken before any additions so RemoveFileStatusModels can
                    // compare what the chapter held with what the result now reports.
                    List<LibraryFileStatus> oldFileStatusList = chapterModel.FileStatusModels.Select(fs => fs.ExpectingStatus).ToList();
                    List<LibraryFileStatus> newFileStatusList = chapterResult.FileStatusResults.Select(fsr => fsr.ExpectingFileStatus).ToList();
                    foreach (LibraryContentDeletionFileStatusResult fileStatusResult in chapterResult.FileStatusResults)
                    {
                        FileStatusModel fileStatusModel = CreateFileStatusModel(context, fileStatusResult, chapterModel);
                        chapterController.AddFileStatusModel(fileStatusModel, chapterModel);
                    }
                    chapterController.RemoveFileStatusModels(oldFileStatusList, newFileStatusList, chapterModel);
                }
            }
        }


        /// <summary>
        /// Reconciles a record's chapters the same way categories are reconciled, then applies the
        /// deletion results. UpdateFileStatusModel runs last because it finds chapters by id and
        /// needs newly added chapters to be present.
        /// </summary>
        private void UpdateChapterModels(OperationContext context, RecordModel recordModel)
        {
            ILibraryDataReader libraryDataReader = context.GetService<ILibraryDataReader>();

            ChapterModelController chapterController = context.GetService<ChapterModelController>();
            RecordModelController recordController = context.GetService<RecordModelController>();

            int recordId = recordModel.Id;
            LibraryChapterData[] childChapterData = libraryDataReader.GetChildChapters(recordId);
            int[] childChapterIdsFromDatabase = childChapterData.Select(c => c.Id).ToArray();
            List<int> childChapterIdsFromView = recordModel.Chapters.Select(c => c.Id).ToList();

            foreach (LibraryChapterData data in childChapterData)
            {
                ChapterModel childChapterModel = CreateChapterModel(context, data, recordModel);
                recordController.AddChapterModel(childChapterModel, recordModel);
            }
            recordController.RemoveChapterModels(childChapterIdsFromView, childChapterIdsFromDatabase, recordModel);

            UpdateFileStatusModel(context, recordModel);
        }

        /// <summary>
        /// Reconciles the records directly under one category. Every record read gets a model added
        /// to the category, but chapters are loaded only for ReadyToDelete and Failed records;
        /// Undefined records and the default case, which covers Deleted, skip the chapter update.
        /// </summary>
        private void UpdateRecordModels(OperationContext context, CategoryModel categoryModel)
        {
            ILibraryDataReader libraryDataReader = context.GetService<ILibraryDataReader>();

            RecordModelController recordController = context.GetService<RecordModelController>();
            CategoryModelController categoryController = context.GetService<CategoryModelController>();

            int categoryId = categoryModel.Id;
            LibraryRecordData[] childRecordData = libraryDataReader.GetChildRecords(categoryId);
            int[] childRecordIdsFromDatabase = childRecordData.Select(r => r.Id).ToArray();
            List<int> childRecordIdsFromView = categoryModel.ChildRecordModels.Select(c => c.Id).ToList();

            foreach (LibraryRecordData data in childRecordData)
            {
                RecordModel childRecordModel = CreateRecordModel(context, data, categoryModel);
                categoryController.AddChildRecordModel(childRecordModel, categoryModel);
                switch (childRecordModel.ViewType)
                {
                    case RecordListViewTypes.Undefined:
                        continue;
                    case RecordListViewTypes.ReadyToDelete:
                        UpdateChapterModels(context, childRecordModel);
                        continue;
                    case RecordListViewTypes.Failed:
                        // break leaves the switch so that the UpdateChapterModels call after it
                        // runs, while every other case uses continue to move to the next record.
                        break;
                    default: continue;
                }
                UpdateChapterModels(context, childRecordModel);
            }
            categoryController.RemoveChildRecordModels(childRecordIdsFromView, childRecordIdsFromDatabase, categoryModel);
        }


        /// <summary>
        /// Child categories, with their subtrees, are refreshed before this category's own records.
        /// </summary>
        private void UpdateCategoryRecordModels(OperationContext context, CategoryModel categoryModel)
        {
            UpdateCategoryModels(context, categoryModel);
            UpdateRecordModels(context, categoryModel);
        }

        /// <summary>
        /// Full refresh starting at the root category model. Any exception from the walk, or from a
        /// ProcessStarted or ProcessCompleted handler, is caught and reported through
        /// ProcessAborted with Error set, and nothing is rethrown. If a Completed handler throws,
        /// subscribers see Completed followed by Aborted.
        /// </summary>
        private void UpdateAllDataModels(OperationContext context)
        {
            DataModelControllerEventArgs e = new DataModelControllerEventArgs
            {
                IncludingAllRecords = true
            };

            try
            {
                OnProcessStarted(e);

                RecordModelController controller = context.GetService<RecordModelController>();
                CategoryModelController categoryController = context.GetService<CategoryModelController>();
                // The root model is looked up, not created; the walk starts from whatever
                // CategoryModelController returns for Constants.ROOT_CATEGORY_ID.
                CategoryModel rootCategoryModel = ((IModelController)categoryController).GetModel(new CategoryModelController.ModelParameter
                {
                    Id = Constants.ROOT_CATEGORY_ID
                }) as CategoryModel;
                UpdateCategoryRecordModels(context, rootCategoryModel);

                OnProcessCompleted(e);
            }
            catch (Exception ex)
            {
                e.Error = ex;
                OnProcessAborted(e);
            }
        }

        /// <summary>
        /// Refreshes one record: it reads the record and its parent category, builds the category
        /// chain, creates or moves the record model, and loads its chapters whatever its view type,
        /// unlike UpdateRecordModels. A record or category that cannot be read becomes an
        /// exception, which subscribers receive through ProcessAborted.
        /// </summary>
        private void UpdateSingleRecordModel(OperationContext context, int recordId)
        {
            DataModelControllerEventArgs e = new DataModelControllerEventArgs
            {
                IncludingAllRecords = false,
                RecordId = recordId
            };
            try
            {
                OnProcessStarted(e);

                ILibraryDataReader libraryReader = context.GetService<ILibraryDataReader>();
                LibraryRecordData recordData = libraryReader.GetRecord(recordId);
                if (recordData == null)
                {
                    throw new Exception(string.Format("Unable to find Record {0} from remote database.", recordId));
                }

                int categoryId = recordData.ParentId;
                LibraryCategoryData categoryData = libraryReader.GetCategory(categoryId);
                if (categoryData == null)
                {
                    throw new Exception(string.Format("Unable to find Category {0} from remote database.", categoryId));
                }

                CategoryModel categoryModel = CreateChainedCategoryModels(context, categoryData);
                RecordModel recordModel = CreateRecordModel(context, recordData, categoryModel);
                context.GetService<CategoryModelController>().AddChildRecordModel(recordModel, categoryModel);

                UpdateChapterModels(context, recordModel);

                OnProcessCompleted(e);
            }
            catch (Exception ex)
            {
                e.Error = ex;
                OnProcessAborted(e);
            }
        }

        #region Class OperationContext

        /// <summary>
        /// Per-operation child container whose parent is the controller, holding its own remote
        /// deleter and reader. Cache flags set through the methods below change only these
        /// instances, so they last for a single using block.
        /// </summary>
        private class OperationContext : OperationContextBase
        {
            #region Constructor

            /// <summary>
            /// initialize OperationContext
            /// </summary>
            public OperationContext(IServiceProvider parentProvider)
                : base(parentProvider)
            {
                // services is the base class's container, already created by the base constructor
                // by the time this runs.
                InitializeServices(parentProvider, services);
            }

            #endregion Constructor

            #region Initialization

            /// <summary>
            /// initialize services
            /// </summary>
            private void InitializeServices(IServiceProvider parentProvider, ServiceContainer services)
            {
                // The remote controllers get the controller passed in as parentProvider, not this
                // context, as their provider.
                RemoteLibraryContentDeleterController contentDeleter = new RemoteLibraryContentDeleterController(parentProvider);
                services.AddService(typeof(ILibraryContentDeleter), contentDeleter);

                RemoteLibraryDataReaderController libraryDataReader = new RemoteLibraryDataReaderController(parentProvider);
                services.AddService(typeof(ILibraryDataReader), libraryDataReader);
            }

            #endregion Initialization



            #region RemoteLibraryDataReader

            /// <summary>
            /// Each setter casts the service back to the concrete type that InitializeServices
            /// registers for that interface.
            /// </summary>
            public void SetLibraryDataReaderUseCacheWhenPossible(bool useCacheWhenPossible)
            {
                (this.GetService<ILibraryDataReader>() as RemoteLibraryDataReaderController).UseCacheWhenPossible = useCacheWhenPossible;
            }

            #endregion
            #region RemoteLibraryContentDeleter

            public void SetLibraryContentDeleterUseCacheOnly(bool useCacheOnly)
            {
                (this.GetService<ILibraryContentDeleter>() as RemoteLibraryContentDeleterController).UseCacheDataOnly = useCacheOnly;
            }

            public void SetLibraryContentDeleterUseCacheWhenPossible(bool useCacheWhenPossible)
            {
                (this.GetService<ILibraryContentDeleter>() as RemoteLibraryContentDeleterController).UseCacheWhenPossible = useCacheWhenPossible;
            }

            #endregion RemoteLibraryContentDeleter

            #region RemoteLibraryDataReader

            public void SetLibraryDataReaderUseCacheOnly(bool useCacheOnly)
            {
                (this.GetService<ILibraryDataReader>() as RemoteLibraryDataReaderController).UseCacheDataOnly = useCacheOnly;
            }

            #endregion RemoteLibraryDataReader
        }

        #endregion Class OperationContext

        /// <summary>
        /// Per-record gate for UpdateRecordModel; token starts at 0 and is passed by ref to
        /// ThreadSafeAccessor, so it has to stay a field.
        /// </summary>
        class RecordAccessToken
        {
            public int recordId;
            public int token;

            public RecordAccessToken()
            {
                token = 0;
            }
        }
    }
}
