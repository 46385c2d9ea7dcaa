using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Linq;
using System.Threading;
using ElvaRia.Library.Components;
using ElvaRia.Library.Components.Host;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Controllers;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.ModelControllers;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModelControllers;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModels;
using Xunit;
using IModelController = ElvaRia.Upload.Forms.IModelController;
using ILibraryDataRemover = ElvaRia.Upload.Forms.BinaryContentDeletionAll.ILibraryDataRemover;

namespace ElvaRia.Tests.UploadForms
{
    /// <summary>
    /// A library reader and deleter held in memory, as the library host's would answer: category 1 holds
    /// record 10 (removed), 11 (failed) and 12 (pending), a chapter each.
    /// </summary>
    internal class DeletionLibraryHost : ILibraryDataReader, ILibraryContentDeleter, ILibraryContentValidator
    {
        public readonly List<int> Deleted = new List<int>();
        public bool Offline;
        public int FailuresReset;
        public Action<int> OnDelete = id => { };

        public LibraryCategoryData GetCategory(int categoryId) { return new LibraryCategoryData { Id = categoryId }; }
        public LibraryCategoryData[] GetChildCategories(int categoryId)
        {
            return categoryId == 0 ? new[] { new LibraryCategoryData { Id = 1, ParentId = 0, Title = "Science" } } : new LibraryCategoryData[0];
        }
        public LibraryRecordData[] GetChildRecords(int categoryId)
        {
            return categoryId != 1 ? new LibraryRecordData[0]
                : new[] { 10, 11, 12 }.Select(id => new LibraryRecordData { Id = id, ParentId = 1, Title = "Record " + id }).ToArray();
        }
        public LibraryRecordData GetRecord(int recordId)
        {
            if (Offline) throw new System.ServiceModel.EndpointNotFoundException("library server offline");
            return new LibraryRecordData { Id = recordId, ParentId = recordId == 13 ? 0 : 1, Title = "Record " + recordId };
        }
        public LibraryChapterData[] GetChildChapters(int recordId)
        {
            return new[] { new LibraryChapterData { Id = recordId * 10, ParentId = recordId, Title = "Chapter", FileExtension = ".mp4",
                ApproximateSize = recordId * 1000, FileStatus = LibraryFileStatus.Ready } };
        }
        public LibraryChapterData GetChapter(int chapterId) { return GetChildChapters(chapterId / 10)[0]; }
        public int[] GetRecordIdsByLibraryFileStatus(LibraryFileStatus libraryFileStatus) { return new int[0]; }

        public bool IsBinaryDeletionEnabled() { return true; }
        public LibraryContentDeletionState GetState() { return new LibraryContentDeletionState(); }
        public int[] GetProcessedRecordIds(int count) { return Deleted.ToArray(); }
        public void Delete(object state) { foreach (int id in ((LibraryContentDeletionState)state).RecordIds ?? new int[0]) { Deleted.Add(id); OnDelete(id); } }
        public void BeginDeletion(object state) { Delete(state); }
        public void EndDeletion() { }
        public bool IsBinaryReadyToDelete(int recordId) { return true; }
        public bool IsBinaryDeleted(int recordId) { return recordId == 10; }
        public LibraryContentDeletionRecordResult GetDeletionResult(int recordId)
        {
            if (recordId == 12) return null;
            var status = recordId == 10 ? ProcessStatus.ContentIsRemoved : ProcessStatus.FilesRemovalFailed;
            return new LibraryContentDeletionRecordResult
            {
                Id = recordId, Status = status, Message = recordId == 11 ? "share not reachable" : null,
                Chapters = new[] { new LibraryContentDeletionChapterResult { Id = recordId * 10, Status = status,
                    FileStatus = recordId == 10 ? LibraryFileStatus.Ready | LibraryFileStatus.FilesDeleted : LibraryFileStatus.Ready } }
            };
        }
        public void ResetFailedStatus() { FailuresReset++; }

        public event EventHandler<LibraryContentValidatorEventArgs> Validating { add { } remove { } }
        public event EventHandler<LibraryContentValidatorEventArgs> Validated { add { } remove { } }
        public LibraryFileStatus Validate(int chapterId) { return LibraryFileStatus.Ready; }
        public bool IsValid(LibraryFileStatus fileStatus) { return true; }
    }

    public class BinaryDeletionToolTests
    {
        private readonly DeletionLibraryHost host = new DeletionLibraryHost();
        private readonly ServiceContainer services = new ServiceContainer();
        private readonly LibraryCategoryModel root;

        public BinaryDeletionToolTests()
        {
            var validatorServices = new ServiceContainer();
            validatorServices.AddService(typeof(ILibraryContentValidator), host);
            services.AddService(typeof(HostServiceContext), new HostServiceContext { DeletionProcessorServiceProvider = new Lazy<IServiceProvider>(() => validatorServices) });
            services.AddService(typeof(ILibraryDataReader), host);
            services.AddService(typeof(ILibraryContentDeleter), host);
            services.AddService(typeof(ErrorMessageModelController), new ErrorMessageModelController(services));
            services.AddService(typeof(LibraryCategoryModelController), new LibraryCategoryModelController(services));
            services.AddService(typeof(LibraryRecordModelController), new LibraryRecordModelController(services));
            services.AddService(typeof(LibraryChapterModelController), new LibraryChapterModelController(services));
            services.AddService(typeof(LibraryChapterFileStatusModelController), new LibraryChapterFileStatusModelController(services));
            services.AddService(typeof(IRecordListSizeQuerier), new RecordListSizeQuerierController(services));
            services.AddService(typeof(ILibraryDataManager), new LibraryDataModelManager(services));

            root = (LibraryCategoryModel)((IModelController)services.GetService(typeof(LibraryCategoryModelController)))
                .CreateModel(new LibraryCategoryModelController.Parameter { Id = 0 });
            ((ILibraryDataManager)services.GetService(typeof(ILibraryDataManager))).LoadLibraryData(new LibraryDataManagerParameter { RootLibraryCategoryModel = root });
        }

        private LibraryRecordModel Record(int id) { return root.LibraryCategoryModels[0].LibraryRecordModels.Single(r => r.Id == id); }

        private RecordListSizeQuerierResult Query(RecordListTypes type)
        {
            RecordListSizeQuerierResult result = null;
            var querier = (IRecordListSizeQuerier)services.GetService(typeof(IRecordListSizeQuerier));
            EventHandler<RecordListSizeQuerierEventArgs> handler = (s, e) => result = e.Result;
            querier.QueryCompleted += handler;
            querier.QuerySize(new RecordListSizeQuerierParameter { RecordListType = type });
            querier.QueryCompleted -= handler;
            return result;
        }

        [Fact]
        public void The_library_is_loaded_into_models_with_each_records_deletion_result()
        {
            Assert.Equal("Science", root.LibraryCategoryModels.Single().Title);
            Assert.Equal(new[] { 10, 11, 12 }, root.LibraryCategoryModels[0].LibraryRecordModels.Select(r => r.Id));
            Assert.Equal((true, false), (Record(10).Removed, Record(10).RemovalFailed));
            Assert.Equal((true, "share not reachable"), (Record(11).RemovalFailed, Record(11).RemovalFailedMessage));
            Assert.Equal((false, false), (Record(12).Removed, Record(12).RemovalFailed));
            Assert.Equal(12000, Record(12).LibraryChapterModels.Single().ApproximateSize);
        }

        [Fact]
        public void A_chapter_that_fails_later_marks_its_record_failed()
        {
            Record(12).LibraryChapterModels.Single().RemovalFailed = true;
            Assert.True(Record(12).RemovalFailed);
        }

        [Fact]
        public void Lists_hold_the_records_of_their_deletion_state_with_their_sizes()
        {
            Record(12).Selected = true;
            Assert.Equal((3, 33000L), (Query(RecordListTypes.All).TotalNumber, Query(RecordListTypes.All).TotalApproximateSize));
            Assert.Equal((1, 10000L), (Query(RecordListTypes.Removed).TotalNumber, Query(RecordListTypes.Removed).TotalApproximateSize));
            Assert.Equal((1, 11000L), (Query(RecordListTypes.Failed).TotalNumber, Query(RecordListTypes.Failed).TotalApproximateSize));
            Assert.Equal((1, 12000L), (Query(RecordListTypes.Pending).TotalNumber, Query(RecordListTypes.Pending).TotalApproximateSize));

            var removed = Record(10).LibraryChapterModels.Single();
            removed.Size = 4096;
            Assert.Equal(4096, Record(10).GetRemovedDataSize());
            Assert.Equal(0, Record(12).GetRemovedDataSize());
        }

        [Fact]
        public void Cancelling_stops_the_remover_before_the_next_record()
        {
            // The local cache server answers the chapter sizes the remover asks for.
            using (var cacheServer = new System.Net.HttpListener())
            {
                cacheServer.Prefixes.Add("http://127.0.0.1:27030/");
                cacheServer.Start();
                ThreadPool.QueueUserWorkItem(_ =>
                {
                    try
                    {
                        while (cacheServer.IsListening)
                        {
                            var context = cacheServer.GetContext();
                            context.Response.ContentLength64 = 3;
                            context.Response.OutputStream.Write(new byte[3], 0, 3);
                            context.Response.Close();
                        }
                    }
                    catch (Exception) { }
                });
                var remover = new LibraryDataRemover(services) { LocalCacheServerAddress = "http://127.0.0.1:27030" };
                var para = new LibraryDataRemoverParameter();
                para.SelectedLibraryRecordModels.AddRange(new[] { Record(11), Record(12) });
                host.OnDelete = id => ((ILibraryDataRemover)remover).StopRemoving(para);
                var done = new ManualResetEvent(false);
                Exception error = null;
                ((ILibraryDataRemover)remover).ProcessAborted += (s, e) => { error = e.Exception; done.Set(); };
                ((ILibraryDataRemover)remover).ProcessCompleted += (s, e) => done.Set();

                ((ILibraryDataRemover)remover).RemoveBinaryDataAsync(para);

                Assert.True(done.WaitOne(30000));
                Assert.IsType<OperationCanceledException>(error);
                Assert.Equal(new[] { 11 }, host.Deleted);
                Assert.Equal(3, Record(11).LibraryChapterModels.Single().Size);
                Assert.False(Record(12).BeingRemoved);
            }
        }
    }

    public class BinaryDeletionOldToolTests
    {
        private readonly DeletionLibraryHost host = new DeletionLibraryHost();
        private readonly ServiceContainer services = new ServiceContainer();

        public BinaryDeletionOldToolTests()
        {
            services.AddService(typeof(ILibraryDataReader), host);
            services.AddService(typeof(ILibraryContentDeleter), host);
        }

        [Fact]
        public void Record_results_are_cached_used_while_valid_and_dropped_on_clearing()
        {
            using (var reader = new ElvaRia.Upload.Forms.BinaryContentDeletion.RemoteLibraryDataReaderController(services))
            {
                reader.ClearCacheData();
                string cached = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "ElvaRia", "BinaryContentDeletion", "LibraryData", "record_10.dat");
                Assert.Equal("Record 10", ((ILibraryDataReader)reader).GetRecord(10).Title);
                ((ILibraryDataReader)reader).GetRecord(13);
                Wait.Until(() => System.IO.File.Exists(cached) && System.IO.File.Exists(cached.Replace("_10", "_13")), 30000);

                host.Offline = true;
                reader.UseCacheWhenPossible = true;
                Assert.Equal("Record 10", ((ILibraryDataReader)reader).GetRecord(10).Title);
                // Record 13 was cached without a parent, which makes its cached copy invalid.
                Assert.Throws<System.ServiceModel.EndpointNotFoundException>(() => ((ILibraryDataReader)reader).GetRecord(13));

                reader.ClearCacheData();
                Assert.False(System.IO.File.Exists(cached));
                Assert.Throws<System.ServiceModel.EndpointNotFoundException>(() => ((ILibraryDataReader)reader).GetRecord(10));
            }
        }

        [Fact]
        public void A_single_record_is_deleted_through_the_deleter_controller_which_caches_its_result()
        {
            using (var deleter = new ElvaRia.Upload.Forms.BinaryContentDeletion.RemoteLibraryContentDeleterController(services))
            {
                var remote = (ILibraryContentDeleter)deleter;
                deleter.ClearCacheData();
                remote.BeginDeletion(new LibraryContentDeletionState { RecordIds = new[] { 10 } });
                Assert.Equal(new[] { 10 }, host.Deleted);
                Assert.True(remote.IsBinaryDeleted(10));

                deleter.UseCacheDataOnly = true;
                Assert.True(remote.IsBinaryDeleted(10));
                Assert.False(remote.IsBinaryDeleted(12));
            }
        }

        private class Lists : ElvaRia.Upload.Forms.BinaryContentDeletion.IDataModelController
        {
            public int Updates, Cleared;
            public event EventHandler<ElvaRia.Upload.Forms.BinaryContentDeletion.DataModelControllerEventArgs> ProcessStarted { add { } remove { } }
            public event EventHandler<ElvaRia.Upload.Forms.BinaryContentDeletion.DataModelControllerEventArgs> ProcessCompleted { add { } remove { } }
            public event EventHandler<ElvaRia.Upload.Forms.BinaryContentDeletion.DataModelControllerEventArgs> ProcessAborted { add { } remove { } }
            public void UpdateDataModels() { Updates++; }
            public void UpdateRecordModel(int recordId) { }
            public void ClearRecordModelCache() { Cleared++; }
        }

        [Fact]
        public void Retrying_resets_the_failures_starts_a_deletion_run_and_reloads_the_lists()
        {
            var lists = new Lists();
            services.AddService(typeof(ElvaRia.Upload.Forms.BinaryContentDeletion.IDataModelController), lists);
            using (var retry = new ElvaRia.Upload.Forms.BinaryContentDeletion.RetryFailedRecordsCommand(services))
            {
                retry.RetryFailedRecords();
                Assert.Equal((1, 1, 1), (host.FailuresReset, lists.Cleared, lists.Updates));
                Assert.True(((System.Windows.Input.ICommand)retry).CanExecute(null));
            }
        }
    }
}
