/*
 * Keeps an in-memory cache of record models keyed by record id, and refreshes them while a library
 * content deletion runs. Callers create, read and remove models through the IModelController
 * methods, each of which holds the data access token around the dictionary work. Process state
 * events drive the refresh. A running state maps the current chapter to its record, queues that
 * record in the processing list and asks the data model controller to update it. Any other state
 * flushes the queued records, fetches newly processed ids and clears the chapter-to-record cache.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.ComponentModel.Design;

using ElvaRia.Upload.Components;
using ElvaRia.Library.Components;
using ElvaRia.Library.Components.Client;

namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
    class RecordModelController : IModelController, IDisposable, IServiceProvider
    {
        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        private bool disposed = false;
        /// <summary>
        /// Disposal runs at most once, guarded by the disposed flag. Any exception from disposing
        /// the service container is swallowed, so a finalizer call cannot throw.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                try
                {
                    this.services.Dispose();
                }
                catch
                {
                }
                this.disposed = true;
            }
        }

        #region IServiceProvider Members

        object IServiceProvider.GetService(Type serviceType)
        {
            if (this.services != null)
            {
                return this.services.GetService(serviceType);
            }
            return null;
        }

        #endregion

        #region IModelController Members

        /// <summary>
        /// Argument for the three IModelController methods. Id is the dictionary key. A null Title
        /// or ViewType means "keep the current value" on update, and a null ViewType means
        /// ReadyToDelete on create.
        /// </summary>
        public class ModelParameter
        {
            public int CategoryId { get; set; }
            public int Id { get; set; }
            public string Title { get; set; }
            public RecordListViewTypes? ViewType { get; set; }
        }


        /// <summary>
        /// Returns the cached model for para.Id, creating and storing it if absent, otherwise
        /// overwriting its fields from para. The lookup and the insert happen under one token, so
        /// two callers with the same Id cannot both reach SetModel, whose Add would throw on a
        /// duplicate key.
        /// </summary>
        ModelBase IModelController.CreateModel(object parameter)
        {
            var para = parameter as ModelParameter;
            if (para == null)
            {
                throw new ArgumentException("parameter must be of type ModelParameter.");
            }

            ThreadSafeAccessor.AcquireAccess(ref this.dataAccessToken);
            try
            {
                var recordModel = this.GetModel(para);
                if (recordModel == null)
                {
                    recordModel = this.CreateModel(para);
                    this.SetModel(para, recordModel);
                }
                else
                {
                    this.UpdateModel(para, recordModel);
                }
                return recordModel;
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref this.dataAccessToken);
            }
        }

        ModelBase IModelController.GetModel(object parameter)
        {
            var para = parameter as ModelParameter;
            if (para == null)
            {
                throw new ArgumentException("parameter must be of type ModelParameter.");
            }

            ThreadSafeAccessor.AcquireAccess(ref this.dataAccessToken);
            try
            {
                return this.GetModel(para);
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref this.dataAccessToken);
            }
        }
        
        void IModelController.RemoveModel(object parameter)
        {
            var para = parameter as ModelParameter;
            if (para == null)
            {
                throw new ArgumentException("parameter must be of type ModelParameter.");
            }

            ThreadSafeAccessor.AcquireAccess(ref this.dataAccessToken);
            try
            {
                this.RemoveModel(para);
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref this.dataAccessToken);
            }
        }

        #endregion

        #region Construct/Destruct routines
        public RecordModelController(IServiceProvider parentProvider)
        {
            // The container is built on the parent provider, so services not registered here are
            // requested from the parent.
            this.services = new ServiceContainer(parentProvider);
            this.dataAccessToken = 0;
            this.processingRecords = new List<int>();
            this.recordModels = new Dictionary<int, RecordModel>();
            this.chapterRecordIds = new Dictionary<int, int>();
            // Starts at -1 so that the first non-running state whose Id is not -1 triggers a fetch
            // of processed records.
            this.lastStateId = -1;
        }

        ~RecordModelController()
        {
            this.Dispose(false);
        }
        #endregion
        
        /// <summary>
        /// Each call adds another subscription, so registering the same monitor twice runs the
        /// handler twice per event.
        /// </summary>
        public void RegisterProcessMonitor(IProcessMonitor processMonitor)
        {
            processMonitor.ProcessStateChanged += this.processMonitor_ProcessStateChanged;
        }

        public void AddChapterModel(ChapterModel chapterModel, RecordModel recordModel)
        {
            // The unlocked check skips the lock in the common already-present case. The check is
            // repeated inside the lock because another thread may add the same chapter in between.
            if (recordModel.Chapters.Contains(chapterModel))
            {
                return;
            }

            lock (recordModel)
            {
                if (recordModel.Chapters.Contains(chapterModel))
                {
                    return;
                }
                recordModel.Chapters.Add(chapterModel);
            }
        }

        public List<int> RemoveChapterModels(IEnumerable<int> oldChapterIds, IEnumerable<int> newChapterIds, RecordModel recordModel)
        {
            lock (recordModel)
            {
                // Left outer join of old ids against new ids. An old id with no match gets the int
                // default 0, which marks it as removed. Example: old {1,2,3}, new {2,3,4} gives
                // {1}. The query is lazy and runs inside the lock during the foreach.
                var removedChapterIds = from pair in from oldChapterId in oldChapterIds
                                                     join newChapterId in newChapterIds
                                                     on oldChapterId equals newChapterId into grp
                                                     from missingChapterId in grp.DefaultIfEmpty()
                                                     select new { oldChapterId, missingChapterId }
                                        where pair.missingChapterId == 0
                                        select pair.oldChapterId;


                // Holds only ids whose chapter was actually found and removed, so an old id that
                // was never in Chapters does not appear in the result.
                var removedChapters = new List<int>();
                foreach (var removedChapterId in removedChapterIds)
                {
                    var chapter = (from c in recordModel.Chapters
                                   where c.Id == removedChapterId
                                   select c).FirstOrDefault();
                    if (chapter != null)
                    {
                        recordModel.Chapters.Remove(chapter);
                        removedChapters.Add(removedChapterId);
                    }
                }

                return removedChapters;
            }
        }

        public void RemoveProcessingRecords(List<int> recordIds)
        {
            lock (this.processingRecords)
            {
                // Iterates over a copy, so passing the processingRecords list itself does not
                // break enumeration while items are removed.
                foreach (var recordId in recordIds.ToList())
                {
                    if (this.processingRecords.Contains(recordId))
                    {
                        this.processingRecords.Remove(recordId);
                    }
                }
            }
        }

        /// <summary>
        /// Only ProcessStatus.Processing counts as running. Every other status takes the
        /// not-running path.
        /// </summary>
        private void processMonitor_ProcessStateChanged(object sender, ProcessMonitorEventArgs e)
        {
            var state = e.State;
            var isRunning = false;
            switch (state.ProcessStatus)
            {
                case ProcessStatus.Processing:
                    isRunning = true;
                    break;
            }
            if (isRunning)
            {
                this.UpdateModelsWhileRunning(state);
            }
            else
            {
                this.UpdateModelsWhileNotRunning(state);

                // Clear the temp cached data.
                var chapterRecordIds = this.chapterRecordIds;
                // The chapter-to-record cache is only valid for one run, so it is emptied whenever
                // the process is not running.
                if (chapterRecordIds.Count > 0)
                {
                    chapterRecordIds.Clear();
                }
            }
        }

        /// <summary>
        /// Resolves a chapter's record id in three steps: the cache, then the chapter model's
        /// RecordId, then the chapter data's ParentId from the library reader. It returns 0 when
        /// nothing resolves, and 0 is not cached, so it is looked up again on the next call.
        /// </summary>
        private int GetRecordIdByChapterId(int chapterId)
        {
            var chapterRecordIds = this.chapterRecordIds;
            if (chapterRecordIds.ContainsKey(chapterId))
            {
                return chapterRecordIds[chapterId];
            }

            var chapterModel = ((IModelController)this.GetService<ChapterModelController>()).GetModel(new ChapterModelController.ModelParameter
            {
                Id = chapterId
            }) as ChapterModel;

            var recordId = 0;
            if (chapterModel != null && chapterModel.RecordId > 0)
            {
                recordId = chapterModel.RecordId;
            }
            else
            {
                var chapterData = this.GetService<ILibraryDataReader>().GetChapter(chapterId);
                if (chapterData != null)
                {
                    recordId = chapterData.ParentId;
                }
            }
            if (recordId > 0)
            {
                chapterRecordIds.Add(chapterId, recordId);
            }
            return recordId;
        }

        /// <summary>
        /// Caps both how many processed ids are fetched from the deleter and how many queued
        /// records are refreshed per event.
        /// </summary>
        private const int MAX_UPDATING_PROCESSING_RECORDS = 32;
        private int dataAccessToken;
        private void UpdateProcessingRecords()
        {
            // Merges up to 32 processed record ids into the processing list without adding
            // duplicates.
            var recordIds = this.GetService<ILibraryContentDeleter>().GetProcessedRecordIds(MAX_UPDATING_PROCESSING_RECORDS);
            if (recordIds != null && recordIds.Length > 0)
            {
                var processingRecords = this.processingRecords;
                lock (processingRecords)
                {
                    foreach (var recordId in recordIds)
                    {
                        if (!processingRecords.Contains(recordId))
                        {
                            processingRecords.Add(recordId);
                        }
                    }
                }
            }
        }

        private void UpdateProcessingRecordModels(List<int> recordIds)
        {
            // The record model is looked up through the RecordModelController that the service
            // container resolves, not directly through this instance.
            IModelController recordModelController = this.GetService<RecordModelController>();
            var contentModelController = this.GetService<IDataModelController>();
            List<int> ids;
            // Snapshots the 32 highest ids under the lock. Example: {5, 40, 12} gives 40, 12, 5.
            // The list can then be changed while each id is processed.
            lock (recordIds)
            {
                ids = (from i in recordIds
                       orderby i descending
                       select i).Take(MAX_UPDATING_PROCESSING_RECORDS).ToList();
            }
            foreach (var id in ids)
            {
                var param = new RecordModelController.ModelParameter
                {
                    Id = id
                };
                // An id with no cached model can never be refreshed, so it is dropped from the
                // queue.
                var recordModel = recordModelController.GetModel(param) as RecordModel;
                if (recordModel == null)
                {
                    lock (recordIds) recordIds.Remove(id);
                    continue;
                }

                contentModelController.UpdateRecordModel(id);

                // Records that end in Deleted or Failed leave the queue. ReadyToDelete and
                // Undefined stay queued for the next event.
                switch (recordModel.ViewType)
                {
                    case RecordListViewTypes.ReadyToDelete:
                    case RecordListViewTypes.Undefined:
                        break;

                    case RecordListViewTypes.Deleted:
                        lock (recordIds) recordIds.Remove(id);
                        break;

                    case RecordListViewTypes.Failed:
                        lock (recordIds) recordIds.Remove(id);
                        break;
                }
            }
        }

        private long lastStateId;

        private int lastRecordId;
        private System.Collections.Generic.List<int> processingRecords;
        /// <summary>
        /// The current record is refreshed immediately. Processed ids are fetched from the deleter
        /// only when the current record changes from the one seen last, which limits those calls to
        /// once per record rather than once per event.
        /// </summary>
        private void UpdateModelsWhileRunning(LibraryContentDeletionState contentDeletionState)
        {
            var contentModelController = this.GetService<IDataModelController>();

            var processingRecords = this.processingRecords;

            // Update Current Chapter's info.
            var currentChapterId = contentDeletionState.CurrentChapterId;
            if (currentChapterId > 0)
            {
                var currentRecordId = this.GetRecordIdByChapterId(currentChapterId);
                if (currentRecordId > 0)
                {
                    contentModelController.UpdateRecordModel(currentRecordId);
                }

                lock (processingRecords)
                {
                    if (!processingRecords.Contains(currentRecordId))
                    {
                        processingRecords.Add(currentRecordId);
                    }
                }

                if (currentRecordId != this.lastRecordId)
                {
                    this.UpdateProcessingRecords();
                    this.lastRecordId = currentRecordId;
                }
            }

            this.UpdateProcessingRecordModels(processingRecords);
        }

        /// <summary>
        /// Queued records are refreshed first. New processed ids are fetched only once per distinct
        /// state Id, so repeated events for the same finished state do not call the deleter again.
        /// </summary>
        private void UpdateModelsWhileNotRunning(LibraryContentDeletionState contentDeletionState)
        {
            var processingRecords = this.processingRecords;
            if (processingRecords.Count > 0)
            {
                this.UpdateProcessingRecordModels(processingRecords);
            }

            if (this.lastStateId != contentDeletionState.Id)
            {
                this.UpdateProcessingRecords();
                this.lastStateId = contentDeletionState.Id;
            }
        }

        #region Creating records methods
        RecordModel CreateModel(ModelParameter para)
        {
            var categoryId = para.CategoryId;
            var id = para.Id;
            var title = para.Title;
            // A new model defaults to ReadyToDelete when the parameter has no ViewType.
            var viewType = para.ViewType.HasValue ? para.ViewType.Value : RecordListViewTypes.ReadyToDelete;

            return new RecordModel
            {
                CategoryId = categoryId,
                Id = id,
                Title = title,
                ViewType = viewType
            };
        }

        RecordModel GetModel(ModelParameter para)
        {
            var models = this.recordModels;

            var id = para.Id;
            if (models.ContainsKey(id))
            {
                return models[id];
            }
            return null;
        }

        void SetModel(ModelParameter para, RecordModel recordModel)
        {
            var models = this.recordModels;

            var id = para.Id;

            // Add throws if the id already exists. CreateModel calls this only after GetModel
            // returned null under the same token.
            models.Add(id, recordModel);
        }

        void UpdateModel(ModelParameter para, RecordModel recordModel)
        {
            var categoryId = para.CategoryId;
            var id = para.Id;
            // CategoryId and Id are always overwritten, so an unset CategoryId becomes 0. Title
            // and ViewType keep their current values when the parameter leaves them null.
            var title = para.Title != null ? para.Title : recordModel.Title;
            var viewType = para.ViewType.HasValue ? para.ViewType.Value : recordModel.ViewType;

            recordModel.CategoryId = categoryId;
            recordModel.Id = id;
            recordModel.Title = title;
            recordModel.ViewType = viewType;
        }

        void RemoveModel(ModelParameter para)
        {
            var models = this.recordModels;

            var id = para.Id;

            // Removing an id that is not cached does nothing.
            if (models.ContainsKey(id))
            {
                models.Remove(id);
            }
        }
        #endregion

        private ServiceContainer services;
        private Dictionary<int, int> chapterRecordIds;
        private Dictionary<int, RecordModel> recordModels;




    }
}
