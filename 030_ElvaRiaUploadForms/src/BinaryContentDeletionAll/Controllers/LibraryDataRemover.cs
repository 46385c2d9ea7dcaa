/*
 * Runs removal of binary data for a list of selected library records on a thread-pool thread, one
 * record at a time, and reports progress through run-level and record-level events.
 * RemoveBinaryDataAsync queues RemoveBinaryDataInOrder, which registers the parameter and its
 * event args in a shared dictionary, clears earlier failure flags and calls RemoveBinaryData for
 * each record. That method refreshes chapter sizes from the local cache server, passes a
 * one-record deletion state to the content deleter service, then updates the record's file status
 * and sorts it into the success or failure list. StopRemoving sets the parameter's Stopping flag,
 * which the loop checks before each record, and updates the deletion state of the record in
 * progress. The dictionary is shared between the worker and callers of StopRemoving and is guarded
 * by locking on itself.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Threading;
using System.Net;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models;
using ElvaRia.Upload.Components.Net;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.Controllers
{
    /// <summary>
    /// This class implements ILibraryDataRemover interface.
    /// </summary>
    internal class LibraryDataRemover : IDisposable, IServiceProvider, ILibraryDataRemover
    {
        #region Fields

        /// <summary>
        /// Set once Dispose has run, so the container is disposed at most once whether the call
        /// comes from Dispose or from the finalizer.
        /// </summary>
        private bool disposed;
        /// <summary>
        /// Child container of the parent provider; service lookups made through this instance fall
        /// back to the parent when the container itself has no entry.
        /// </summary>
        private ServiceContainer services;

        /// <summary>
        /// These delegates back the explicit interface events and are invoked on the worker thread,
        /// so subscribers run there, not on the UI thread.
        /// </summary>
        private EventHandler<LibraryDataRemoverEventArgs> processStartedEventHandler;
        private EventHandler<LibraryDataRemoverEventArgs> processCompletedEventHandler;
        private EventHandler<LibraryDataRemoverEventArgs> processAbortedEventHandler;
        /// <summary>
        /// The three record-level handlers fire once per record from RemoveBinaryData; the three
        /// above fire once per whole run.
        /// </summary>
        private EventHandler<LibraryDataRemoverEventArgs> recordProcessStartedEventHandler;
        private EventHandler<LibraryDataRemoverEventArgs> recordProcessCompletedEventHandler;
        private EventHandler<LibraryDataRemoverEventArgs> recordProcessAbortedEventHandler;

        /// <summary>
        /// Maps each running parameter to the args of its run, so StopRemoving can reach the
        /// deletion state of the record in progress. Entries are added when a run starts and
        /// removed in its finally block, and every access locks on the dictionary itself.
        /// </summary>
        private Dictionary<LibraryDataRemoverParameter, LibraryDataRemoverEventArgs> processingLibraryDataRemoverEventArgList;
        /// <summary>
        /// Base address for chapter binary URIs, stored without trailing '/' characters.
        /// </summary>
        private string localCacheServerAddress;

        #endregion Fields

        #region Constructors

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="parentProvider"></param>
        public LibraryDataRemover(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
            this.processingLibraryDataRemoverEventArgList = new Dictionary<LibraryDataRemoverParameter, LibraryDataRemoverEventArgs>();
        }

        /// <summary>
        /// Destructor.
        /// </summary>
        ~LibraryDataRemover()
        {
            // The finalizer passes false, but Dispose(bool) disposes the container in both cases.
            this.Dispose(false);
        }

        #endregion Constructors

        #region Methods for implementing IDisposable interface

        /// <summary>
        /// This method is the implementation of Dispose method of IDisposable interface.
        /// This method prepares the instance for being released by garbage collector thread.
        /// </summary>
        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// This method realizes the process of Disposing.
        /// </summary>
        /// <param name="disposing">true: The instance is being disposed. 
        /// false: The destructor is being called.</param>
        protected virtual void Dispose(bool disposing)
        {
            // The guard turns repeated Dispose calls into no-ops.
            if (this.disposed == false)
            {
                // Exceptions from disposing the container are swallowed so the disposed flag below
                // is still set.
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

        #endregion Methods for implementing IDisposable interface

        #region Methods for implementing IServiceProvider

        /// <summary>
        /// Methods for implementing IServiceProvider interface.
        /// </summary>
        /// <param name="serviceType"></param>
        /// <returns></returns>
        object IServiceProvider.GetService(Type serviceType)
        {
            // Returns null instead of throwing when the container is absent.
            return (this.services != null) ? this.services.GetService(serviceType) : null;
        }

        #endregion Methods for implementing IServiceProvider

        #region Events

        /// <summary>
        /// Events for implementing ILibraryDataRemover interface.
        /// </summary>
        event EventHandler<LibraryDataRemoverEventArgs> ILibraryDataRemover.ProcessStarted
        {
            // Each accessor here and in the events below combines or removes the handler on its
            // backing delegate field.
            add
            {
                this.processStartedEventHandler += value;
            }
            remove
            {
                this.processStartedEventHandler -= value;
            }
        }
        event EventHandler<LibraryDataRemoverEventArgs> ILibraryDataRemover.ProcessCompleted
        {
            add
            {
                this.processCompletedEventHandler += value;
            }
            remove
            {
                this.processCompletedEventHandler -= value;
            }
        }
        event EventHandler<LibraryDataRemoverEventArgs> ILibraryDataRemover.ProcessAborted
        {
            add
            {
                this.processAbortedEventHandler += value;
            }
            remove
            {
                this.processAbortedEventHandler -= value;
            }
        }
        /// <summary>
        /// Record events carry args whose LibraryRecordModel and LibraryContentDeletionState are
        /// set for the current record only.
        /// </summary>
        event EventHandler<LibraryDataRemoverEventArgs> ILibraryDataRemover.RecordProcessStarted
        {
            add
            {
                this.recordProcessStartedEventHandler += value;
            }
            remove
            {
                this.recordProcessStartedEventHandler -= value;
            }
        }
        event EventHandler<LibraryDataRemoverEventArgs> ILibraryDataRemover.RecordProcessCompleted
        {
            add
            {
                this.recordProcessCompletedEventHandler += value;
            }
            remove
            {
                this.recordProcessCompletedEventHandler -= value;
            }
        }
        event EventHandler<LibraryDataRemoverEventArgs> ILibraryDataRemover.RecordProcessAborted
        {
            add
            {
                this.recordProcessAbortedEventHandler += value;
            }
            remove
            {
                this.recordProcessAbortedEventHandler -= value;
            }
        }

        #endregion Events

        #region Methods for implementing ILibraryDataRemover

        /// <summary>
        /// Methods for implementing ILibraryDataRemover interface.
        /// </summary>
        void ILibraryDataRemover.RemoveBinaryDataAsync(LibraryDataRemoverParameter para)
        {
            // Returns at once; results arrive only through the events. Each call queues an
            // independent run.
            ThreadPool.QueueUserWorkItem(this.RemoveBinaryDataInOrder, para);
        }

        /// <summary>
        /// Stopping is cooperative: the loop in RemoveBinaryDataInOrder checks the flag before each
        /// record, so the record already being deleted runs to the end.
        /// </summary>
        void ILibraryDataRemover.StopRemoving(LibraryDataRemoverParameter para)
        {
            LibraryDataRemoverEventArgs libraryChapterUploaderArgs = null;
            // The lookup is done under the lock so it cannot interleave with the worker's Add or
            // Remove; args stay null if the run has not registered yet or has already finished.
            lock (this.processingLibraryDataRemoverEventArgList)
            {
                if (this.processingLibraryDataRemoverEventArgList.ContainsKey(para) == true)
                {
                    libraryChapterUploaderArgs = this.processingLibraryDataRemoverEventArgList[para];
                }
            }
            // The flag is set even when no run is registered, so a queued run that has not started
            // yet throws OperationCanceledException before its first record and ends with
            // ProcessAborted.
            para.Stopping = true;
            // LibraryContentDeletionState is non-null only while RemoveBinaryData works on a
            // record, because its finally block clears it.
            if (libraryChapterUploaderArgs != null && libraryChapterUploaderArgs.LibraryContentDeletionState != null)
            {
                libraryChapterUploaderArgs.LibraryContentDeletionState.ProcessStatus = Library.Components.ProcessStatus.Removing;
            }
        }

        /// <summary>
        /// This property defines the local cache server address.
        /// </summary>
        public string LocalCacheServerAddress
        {
            get
            {
                return this.localCacheServerAddress;
            }
            set
            {
                // Null or empty values throw ArgumentException and leave the stored address
                // unchanged.
                if (string.IsNullOrEmpty(value) == true)
                {
                    throw new ArgumentException("local cache server address cannot be empty.");
                }
                if (this.localCacheServerAddress != value)
                {
                    this.localCacheServerAddress = value.TrimEnd(System.IO.Path.AltDirectorySeparatorChar);
                }
            }
        }

        #endregion Methods for implementing ILibraryDataRemover

        #region Methods for raising events

        /// <summary>
        /// This method raises ProcessStarted event.
        /// </summary>
        /// <param name="e"></param>
        private void OnProcessStarted(LibraryDataRemoverEventArgs e)
        {
            // Handlers run synchronously; an exception thrown by one propagates into
            // RemoveBinaryDataInOrder, whose outer catch then raises ProcessAborted.
            if (this.processStartedEventHandler != null)
            {
                this.processStartedEventHandler(this, e);
            }
        }

        /// <summary>
        /// This method raises ProcessCompleted event.
        /// </summary>
        /// <param name="e"></param>
        private void OnProcessCompleted(LibraryDataRemoverEventArgs e)
        {
            // If a ProcessCompleted handler throws, the outer catch in RemoveBinaryDataInOrder
            // raises ProcessAborted for the same run as well.
            if (this.processCompletedEventHandler != null)
            {
                this.processCompletedEventHandler(this, e);
            }
        }

        /// <summary>
        /// This method raises ProcessAborted event.
        /// </summary>
        /// <param name="e"></param>
        private void OnProcessAborted(LibraryDataRemoverEventArgs e)
        {
            if (this.processAbortedEventHandler != null)
            {
                this.processAbortedEventHandler(this, e);
            }
        }

        /// <summary>
        /// This method raises RecordProcessStarted event.
        /// </summary>
        /// <param name="e"></param>
        private void OnRecordProcessStarted(LibraryDataRemoverEventArgs e)
        {
            // A throw from a RecordProcessStarted handler is caught in RemoveBinaryData, marks the
            // record as failed, raises RecordProcessAborted and reaches the per-record error
            // message.
            if (this.recordProcessStartedEventHandler != null)
            {
                this.recordProcessStartedEventHandler(this, e);
            }
        }

        /// <summary>
        /// This method raises RecordProcessCompleted event.
        /// </summary>
        /// <param name="e"></param>
        private void OnRecordProcessCompleted(LibraryDataRemoverEventArgs e)
        {
            if (this.recordProcessCompletedEventHandler != null)
            {
                this.recordProcessCompletedEventHandler(this, e);
            }
        }

        /// <summary>
        /// This method raises RecordProcessAborted event.
        /// </summary>
        /// <param name="e"></param>
        private void OnRecordProcessAborted(LibraryDataRemoverEventArgs e)
        {
            if (this.recordProcessAbortedEventHandler != null)
            {
                this.recordProcessAbortedEventHandler(this, e);
            }
        }

        #endregion Methods for raising events

        #region Helper methods

        private Uri GetBinaryUri(string address, int chapterId, string extension)
        {
            string uriPath = string.Format("{0}/{1}/{2}{3}", address, "binary", chapterId, extension);
            return new Uri(uriPath);
        }

        private void UpdateLibraryChapterModelSize(string address, LibraryChapterModel libraryChapterModel)
        {
            int chapterId = libraryChapterModel.Id;
            string extension = libraryChapterModel.Extension;
            Uri chapterUri = this.GetBinaryUri(address, chapterId, extension);
            // Size is overwritten only when the resource exists and reports a positive length;
            // otherwise the model keeps its earlier Size.
            Upload.Components.UriData uriData = WebRequestUtil.GetUriData(null, chapterUri, null, null);
            if (uriData != null && uriData.Exists == true && uriData.Length > 0L)
            {
                libraryChapterModel.Size = uriData.Length;
            }
        }

        private void UpdateLibraryRecordModelSize(string address, LibraryRecordModel libraryRecordModel)
        {
            // One request per chapter, all made before contentDeleter.Delete is called for the
            // record.
            foreach (LibraryChapterModel libraryChapterModel in libraryRecordModel.LibraryChapterModels)
            {
                this.UpdateLibraryChapterModelSize(address, libraryChapterModel);
            }
        }

        /// <summary>
        /// Deletes one record and reports it either way: the finally block updates the file status,
        /// adds the record to the success or failure list and raises the matching record event
        /// before clearing the per-record fields of the shared args. Exceptions are recorded on the
        /// model and then rethrown to the loop.
        /// </summary>
        private void RemoveBinaryData(LibraryDataRemoverEventArgs args, LibraryRecordModel libraryRecordModel)
        {
            Library.Components.ILibraryContentDeleter contentDeleter = this.GetService<Library.Components.ILibraryContentDeleter>();
            bool successful = true;
            // Read once, so all chapter URIs of this record use the same address.
            string address = this.localCacheServerAddress;

            Library.Components.LibraryContentDeletionState state = new Library.Components.LibraryContentDeletionState();
            // The deletion state targets exactly one record id.
            state.RecordIds = new int[] { libraryRecordModel.Id };

            try
            {
                // Published on the shared args before the start event, so StopRemoving and
                // record-event handlers can reach the state of the record in progress.
                args.LibraryContentDeletionState = state;
                args.LibraryRecordModel = libraryRecordModel;
                this.OnRecordProcessStarted(args);
                this.UpdateLibraryRecordModelSize(address, libraryRecordModel);
                contentDeleter.Delete(state);
            }
            catch (Exception ex)
            {
                args.Exception = ex;
                libraryRecordModel.RemovalFailedMessage = ex.Message;
                libraryRecordModel.RemovalFailed = true;
                successful = false;
                // The rethrow lets RemoveBinaryDataInOrder report the error; the finally block
                // below runs first.
                throw;
            }
            finally
            {
                // Runs whether or not deletion succeeded; its own errors become an error message,
                // so the list update and record event below still happen.
                this.TryToUpdateLibraryRecordFileStatus(libraryRecordModel);
                // RemovalFailed, set in the catch above and cleared beforehand by
                // RemoveFailureStatus, decides which list the record joins.
                this.UpdateProcessedList(libraryRecordModel, args);

                if (successful == true)
                {
                    this.OnRecordProcessCompleted(args);
                }
                else
                {
                    this.OnRecordProcessAborted(args);
                }
                // The same args object serves every record of the run, so clearing these keeps a
                // later event or StopRemoving from seeing the previous record's state.
                args.LibraryContentDeletionState = null;
                args.LibraryRecordModel = null;
                args.Exception = null;
            }
        }

        private void DisplayErrorMessage(string message)
        {
            // The message is delivered by creating an ErrorMessageModel through its controller,
            // keyed by BasicServiceProvider.ServiceGuid, and then setting its Message.
            ModelControllers.ErrorMessageModelController errorMessageModelController = this.GetService<ModelControllers.ErrorMessageModelController>();
            Guid serviceGuid = BasicServiceProvider.ServiceGuid;
            Models.ErrorMessageModel errorMessageModel = (Models.ErrorMessageModel)((IModelController)errorMessageModelController).CreateModel(new ModelControllers.ErrorMessageModelController.Parameter() { ServiceGuid = serviceGuid });
            errorMessageModel.Message = message;
        }

        private void DisplayNotificationMessage(string message)
        {
            ModelControllers.NotificationMessageModelController notificationMessageModelController = this.GetService<ModelControllers.NotificationMessageModelController>();
            Guid serviceGuid = BasicServiceProvider.ServiceGuid;
            Models.NotificationMessageModel notificationMessageModel = (Models.NotificationMessageModel)((IModelController)notificationMessageModelController).CreateModel(new ModelControllers.NotificationMessageModelController.Parameter() { ServiceGuid = serviceGuid });
            notificationMessageModel.Message = message;
        }

        /// <summary>
        /// Errors are turned into a message rather than thrown because this runs inside
        /// RemoveBinaryData's finally block, where a new exception would replace the one being
        /// rethrown.
        /// </summary>
        private void TryToUpdateLibraryRecordFileStatus(LibraryRecordModel libraryRecordModel)
        {
            ILibraryDataManager libraryDataManager = this.GetService<ILibraryDataManager>();
            try
            {
                libraryDataManager.UpdateLibraryRecordFileStatus(libraryRecordModel);
            }
            catch (Exception ex)
            {
                string message = string.Format("Error occurred while updating library record file status. {0}.", ex.Message);
                this.DisplayErrorMessage(message);
            }
        }

        private void UpdateProcessedList(LibraryRecordModel libraryRecordModel, LibraryDataRemoverEventArgs args)
        {
            // Each list is locked on itself while the record is added.
            if (libraryRecordModel.RemovalFailed == true)
            {
                lock (args.FailedLibraryRecordModels)
                {
                    args.FailedLibraryRecordModels.Add(libraryRecordModel);
                }
            }
            else
            {
                lock (args.SuccessfulLibraryRecordModels)
                {
                    args.SuccessfulLibraryRecordModels.Add(libraryRecordModel);
                }
            }
        }

        /// <summary>
        /// Clears failure flags left from an earlier run, so results reflect this run only. Each
        /// previously failed record ends with Selected true after a false-then-true change, and an
        /// exception on one record is swallowed so the others are still processed.
        /// </summary>
        private void RemoveFailureStatus(List<LibraryRecordModel> libraryRecordModels)
        {
            foreach (LibraryRecordModel libraryRecordModel in libraryRecordModels)
            {
                try
                {
                    if (libraryRecordModel.RemovalFailed == true)
                    {
                        libraryRecordModel.RemovalFailed = false;
                        libraryRecordModel.Selected = false;
                        libraryRecordModel.Selected = true;
                    }
                }
                catch
                {
                }
            }
        }

        #endregion Helper methods

        #region Thread methods

        /// <summary>
        /// Worker body, one per RemoveBinaryDataAsync call. A single args object collects the
        /// successful and failed records of the whole run.
        /// </summary>
        private void RemoveBinaryDataInOrder(object state)
        {
            LibraryDataRemoverParameter para = (LibraryDataRemoverParameter)state;
            LibraryDataRemoverEventArgs args = new LibraryDataRemoverEventArgs() { Parameter = para };
            List<LibraryRecordModel> libraryRecordModels = null;

            try
            {
                lock (this.processingLibraryDataRemoverEventArgList)
                {
                    // Registered before ProcessStarted, so a handler such as the cancel command,
                    // which later calls StopRemoving, can find the run. Dictionary.Add throws if
                    // the same parameter is already present, which aborts this run through the
                    // outer catch.
                    this.processingLibraryDataRemoverEventArgList.Add(para, args);
                }
                this.OnProcessStarted(args);

                libraryRecordModels = para.SelectedLibraryRecordModels;
                this.RemoveFailureStatus(libraryRecordModels);
                foreach (LibraryRecordModel libraryRecordModel in libraryRecordModels)
                {
                    try
                    {
                        // Checked only between records; a stop requested while the last record is
                        // being deleted lets the run end with ProcessCompleted.
                        if (para.Stopping == true)
                        {
                            // Thrown here and rethrown below, it skips the remaining records and
                            // reaches the outer catch, which raises ProcessAborted.
                            throw new OperationCanceledException("Removal process was stopped by user.");
                        }
                        libraryRecordModel.BeingRemoved = true;
                        // Records not yet reached keep their selection.
                        libraryRecordModel.Selected = false;
                        this.RemoveBinaryData(args, libraryRecordModel);
                    }
                    catch (OperationCanceledException)
                    {
                        // Cancellation ends the whole run; any other exception affects only the
                        // current record.
                        throw;
                    }

                    catch (Exception ex)
                    {
                        // Other failures become an error message with a local timestamp, and the
                        // loop moves on to the next record.
                        string message = string.Format("Error occurred while removing binary data. {0}. {1}", ex.Message, DateTime.Now.ToString("yyyy/MM/dd/, HH:mm:ss"));
                        this.DisplayErrorMessage(message);
                    }
                    finally
                    {
                        // Cleared even when cancellation is rethrown.
                        libraryRecordModel.BeingRemoved = false;
                    }
                }

                // Raised only when the loop finishes without cancellation; records that failed are
                // still listed in FailedLibraryRecordModels.
                this.OnProcessCompleted(args);

            }
            catch (Exception ex)
            {
                // Exception is set so ProcessAborted subscribers can tell an
                // OperationCanceledException from other errors, such as a failed registration or a
                // throwing handler.
                args.Exception = ex;
                this.OnProcessAborted(args);
            }
            finally
            {
                // The run is always unregistered, so later StopRemoving calls for this parameter
                // find no args and only set the flag.
                lock (this.processingLibraryDataRemoverEventArgList)
                {
                    this.processingLibraryDataRemoverEventArgList.Remove(para);
                }
            }
        }

        #endregion Thread methods
    }
}
