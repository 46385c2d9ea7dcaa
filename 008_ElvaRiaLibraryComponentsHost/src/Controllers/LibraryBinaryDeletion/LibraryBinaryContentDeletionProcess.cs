/*
 * Deletes the stored content of library chapters record by record, using a record enumerator and
 * reader, writer, remover, validator and reporter services resolved from a private
 * ServiceContainer built over the caller's provider. A run walks every record ID and loads its
 * chapters. It validates each chapter and removes the ones the validator accepts, then writes the
 * resulting file-status flags back and reports record and chapter progress after each step. Nine
 * events bracket the whole run, each record and each chapter with started, completed and aborted
 * notifications, and every status text goes both to the displayer and to the shared deletion
 * state. Cancellation is polled from that state and, like an unreachable endpoint outside a
 * chapter, ends the whole run, while other chapter or record failures are recorded and the loop
 * moves on.
 */
using System;
using System.ComponentModel.Design;
using System.Data;
using System.Linq;
using ElvaRia.Library.Components.Host.Controllers.LibraryContentValidator;
using ElvaRia.Upload.Components;

namespace ElvaRia.Library.Components.Host.Controllers.LibraryBinaryDeletion
{
    /// <summary>
    /// Explicit interface implementations keep the events, Run and GetService reachable only
    /// through IDeletionProcessor or IServiceProvider references; direct callers see only the
    /// constructor and Dispose.
    /// </summary>
    internal class LibraryBinaryContentDeletionProcess : IDeletionProcessor, IDisposable, IServiceProvider
    {
        #region Fields

        /// <summary>
        /// Makes Dispose(bool) dispose the container at most once.
        /// </summary>
        private bool disposed;
        /// <summary>
        /// Child container over the parent provider passed to the constructor; all service lookups
        /// in this class go through it.
        /// </summary>
        private ServiceContainer services;
        /// <summary>
        /// Backing delegates for the explicit IDeletionProcessor events; each stays null until a
        /// handler subscribes, which the On* callers check before invoking.
        /// </summary>
        private EventHandler<DeletionProcessEventArgs> processStarted; 
        private EventHandler<DeletionProcessEventArgs> processCompleted;
        private EventHandler<DeletionProcessEventArgs> processAborted;
        private EventHandler<DeletionProcessEventArgs> recordDeletionStarted;
        private EventHandler<DeletionProcessEventArgs> recordDeletionCompleted;
        private EventHandler<DeletionProcessEventArgs> recordDeletionAborted;
        private EventHandler<DeletionProcessEventArgs> recordChapterDeletionStarted;
        private EventHandler<DeletionProcessEventArgs> recordChapterDeletionCompleted;
        private EventHandler<DeletionProcessEventArgs> recordChapterDeletionAborted;
        /// <summary>
        /// Resolved once in the constructor; DisplayMessage writes every progress and error line to
        /// it.
        /// </summary>
        private IDisplayer displayer;

        #endregion

        #region Public Methods

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Disposes the container on both the explicit and finalizer paths regardless of disposing;
        /// an exception from the container is swallowed so neither path throws, and the flag turns
        /// later calls into no-ops.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if(!disposed)
            {
                try { services.Dispose(); } catch {}
                disposed = true;
            }
        }

        /// <summary>
        /// Delegates to the private container, which falls back to the parent provider for services
        /// it does not hold itself; returns null when there is no container.
        /// </summary>
        object IServiceProvider.GetService(Type serviceType)
        {
            if(services != null)
            {
                return services.GetService(serviceType);
            }

            return null;
        }

        /// <summary>
        /// Each accessor only combines or removes the handler on its backing field; raising happens
        /// through the matching On* method.
        /// </summary>
        event EventHandler<DeletionProcessEventArgs> IDeletionProcessor.ProcessStarted
        {
            add {processStarted += value;}
            remove {processStarted -= value;}
        }

        event EventHandler<DeletionProcessEventArgs> IDeletionProcessor.ProcessCompleted
        {
            add {processCompleted += value;}
            remove {processCompleted -= value;}
        }

        event EventHandler<DeletionProcessEventArgs> IDeletionProcessor.ProcessAborted
        {
            add {processAborted += value;}
            remove {processAborted -= value;}
        }

        event EventHandler<DeletionProcessEventArgs> IDeletionProcessor.RecordDeletionStarted
        {
            add {recordDeletionStarted += value;}
            remove {recordDeletionStarted -= value;}
        }

        event EventHandler<DeletionProcessEventArgs> IDeletionProcessor.RecordDeletionCompleted
        {
            add {recordDeletionCompleted += value;}
            remove {recordDeletionCompleted -= value;}
        }

        event EventHandler<DeletionProcessEventArgs> IDeletionProcessor.RecordDeletionAborted
        {
            add {recordDeletionAborted += value;}
            remove {recordDeletionAborted -= value;}
        }

        event EventHandler<DeletionProcessEventArgs> IDeletionProcessor.RecordChapterDeletionStarted
        {
            add {recordChapterDeletionStarted += value;}
            remove {recordChapterDeletionStarted -= value;}
        }

        event EventHandler<DeletionProcessEventArgs> IDeletionProcessor.RecordChapterDeletionCompleted
        {
            add {recordChapterDeletionCompleted += value;}
            remove {recordChapterDeletionCompleted -= value;}
        }

        event EventHandler<DeletionProcessEventArgs> IDeletionProcessor.RecordChapterDeletionAborted
        {
            add {recordChapterDeletionAborted += value;}
            remove {recordChapterDeletionAborted -= value;}
        }

        /// <summary>
        /// Runs synchronously on the caller's thread; state must be a LibraryContentDeletionState,
        /// or the cast in RunProcedure throws before ProcessStarted is raised.
        /// </summary>
        void IDeletionProcessor.Run(object state)
        {
            RunProcedure(state);
        }

        #endregion

        #region Constructors

        /// <summary>
        /// The displayer is resolved here, once, while the other services are looked up again at
        /// the start of every run.
        /// </summary>
        public LibraryBinaryContentDeletionProcess(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);
            displayer = services.GetService<IDisplayer>();
        }

        /// <summary>
        /// Runs only if Dispose was never called, since Dispose suppresses finalization.
        /// </summary>
        ~LibraryBinaryContentDeletionProcess()
        {
            Dispose(false);
        }

        #endregion

        #region Event Callers

        /// <summary>
        /// Raises with this as sender when a handler is subscribed; a handler's exception is
        /// handled by whichever RunProcedure catch encloses the call.
        /// </summary>
        private void OnProcessStarted(DeletionProcessEventArgs e)
        {
            if(processStarted != null)
            {
                processStarted(this, e);
            }
        }

        private void OnProcessCompleted(DeletionProcessEventArgs e)
        {
            if(processCompleted != null)
            {
                processCompleted(this, e);
            }
        }

        private void OnProcessAborted(DeletionProcessEventArgs e)
        {
            if(processAborted != null)
            {
                processAborted(this, e);
            }
        }

        private void OnRecordDeletionStarted(DeletionProcessEventArgs e)
        {
            if(recordDeletionStarted != null)
            {
                recordDeletionStarted(this, e);
            }
        }

        private void OnRecordDeletionCompleted(DeletionProcessEventArgs e)
        {
            if(recordDeletionCompleted != null)
            {
                recordDeletionCompleted(this, e);
            }
        }

        private void OnRecordDeletionAborted(DeletionProcessEventArgs e)
        {
            if(recordDeletionAborted != null)
            {
                recordDeletionAborted(this, e);
            }
        }

        private void OnRecordChapterDeletionStarted(DeletionProcessEventArgs e)
        {
            if(recordChapterDeletionStarted != null)
            {
                recordChapterDeletionStarted(this, e);
            }
        }

        private void OnRecordChapterDeletionCompleted(DeletionProcessEventArgs e)
        {
            if(recordChapterDeletionCompleted != null)
            {
                recordChapterDeletionCompleted(this, e);
            }
        }

        private void OnRecordChapterDeletionAborted(DeletionProcessEventArgs e)
        {
            if(recordChapterDeletionAborted != null)
            {
                recordChapterDeletionAborted(this, e);
            }
        }

        #endregion

        #region Run Procedure

        /// <summary>
        /// Three nested try levels match the three event scopes. The chapter level absorbs ordinary
        /// chapter failures, and the record level absorbs ordinary record failures. Cancellation,
        /// an EndpointNotFoundException thrown outside a chapter's try, and failures outside the
        /// record loop all reach the outer level, which raises ProcessAborted and rethrows.
        /// </summary>
        private void RunProcedure(object state)
        {
            // The cast and the service lookups sit outside the outer try, so a failure here raises
            // no ProcessAborted.
            LibraryContentDeletionState s = (LibraryContentDeletionState)state;

            ILibraryRecordEnumerator enumerator = services.GetService<ILibraryRecordEnumerator>();
            ILibraryDataReader reader = services.GetService<ILibraryDataReader>();
            ILibraryDataWriter writer = services.GetService<ILibraryDataWriter>();
            ILibraryDataRemover remover = services.GetService<ILibraryDataRemover>();
            ILibraryContentValidator validator = services.GetService<ILibraryContentValidator>();
            ILibraryContentDeletionReporter reporter = services.GetService<ILibraryContentDeletionReporter>();

            try
            {
                OnProcessStarted(new DeletionProcessEventArgs {State = state});
                // The enumerator yields record IDs.
                while(enumerator.MoveNext())
                {
                    // Per-record locals. procedureMessage holds the latest chapter or record error
                    // and decides at the end whether the record completed, and recordStatus is
                    // what the finally block reports.
                    int recordId = 0;
                    string procedureMessage = null;
                    string recordMessage = null;
                    ProcessStatus recordStatus = ProcessStatus.Undefined;
                    LibraryRecordData record = null;

                    try
                    {
                        recordId = enumerator.Current;
                        OnRecordDeletionStarted(new DeletionProcessEventArgs {RecordId = recordId, State = state});

                        record = reader.GetRecord(recordId);
                        // A missing record is skipped without a report, because the finally block
                        // reports only loaded records; the run continues with the next ID.
                        if(record == null)
                        {
                            string message = string.Format("Unable to find Record {0}.", recordId);
                            DisplayMessage(message, s);
                            OnRecordDeletionAborted(new DeletionProcessEventArgs{Error = new Exception(message), RecordId = recordId, State = state});
                            continue;
                        }

                        recordStatus = ProcessStatus.Started;
                        // The record is reported as Started, then as Processing once its chapters
                        // are loaded, and finally with its outcome in the finally block.
                        LibraryContentValidatorUtil.TryReportRecordValidationResult(reporter, record, null, recordStatus);

                        DisplayMessage(string.Format("Validating {0} ({1}) for deletion...", record.Title, recordId), s);
                        LibraryChapterData[] chapters = reader.GetChildChapters(recordId);
                        // Cancellation is polled from the shared state between steps; throwing
                        // here goes through the record-level handler, which aborts the record and
                        // rethrows to end the run.
                        if(s.ProcessStatus == ProcessStatus.Cancelled)
                        {
                            throw new OperationCanceledException();
                        }

                        recordStatus = ProcessStatus.Processing;
                        LibraryContentValidatorUtil.TryReportRecordValidationResult(reporter, record, null, recordStatus);

                        // A record with no chapters leaves procedureMessage empty and therefore
                        // completes.
                        foreach(int chapterId in chapters.Select(c => c.Id))
                        {
                            if(s.ProcessStatus == ProcessStatus.Cancelled)
                            {
                                throw new OperationCanceledException();
                            }

                            ProcessStatus chapterStatus = ProcessStatus.Undefined;
                            LibraryFileStatus chapterFileStatus = LibraryFileStatus.None;
                            string chapterMessage = null;
                            LibraryChapterData chapter = null;
                            try
                            {
                                // Stored on the shared state before the chapter is read; nothing
                                // here clears it afterwards.
                                s.CurrentChapterId = chapterId;
                                OnRecordChapterDeletionStarted(new DeletionProcessEventArgs {ChapterId = chapterId, RecordId = recordId, State = state});
                                chapter = reader.GetChapter(chapterId);

                                // A missing chapter raises a chapter abort but leaves
                                // procedureMessage untouched, so on its own it does not fail the
                                // record; the finally block still runs.
                                if(chapter == null)
                                {
                                    string message = string.Format("Unable to find Chapter {0} in {1} ({2}) for deletion...", chapterId, record.Title, recordId);
                                    DisplayMessage(message, s);
                                    OnRecordChapterDeletionAborted(new DeletionProcessEventArgs{ChapterId = chapterId, Error = new Exception(message), RecordId = recordId, State = state});
                                    continue;
                                }

                                // FileStatus is copied into a local, so clearing the size-limit
                                // flag changes only the copy and, through the writer, the stored
                                // value; chapter.FileStatus keeps its loaded flags for
                                // ShouldUpdate.
                                LibraryFileStatus fileStatus = chapter.FileStatus;
                                if((fileStatus & LibraryFileStatus.MasterMediaFileSizeExceedLimit) == LibraryFileStatus.MasterMediaFileSizeExceedLimit)
                                {
                                    writer.RemoveChapterFileStatus(chapterId, LibraryFileStatus.MasterMediaFileSizeExceedLimit);
                                    fileStatus &= ~LibraryFileStatus.MasterMediaFileSizeExceedLimit;
                                }

                                // The result is rebuilt from scratch: only InitialFinalized
                                // survives from the old status and Validate's flags are OR'd onto
                                // it. Example: an old status of InitialFinalized plus
                                // DeletedByProcedure starts as just InitialFinalized.
                                chapterFileStatus = GetInitialLibraryFileStatus(fileStatus);

                                // Reporting the chapter start is best effort; an exception here is
                                // swallowed so validation still happens.
                                try
                                {
                                    chapterStatus = ProcessStatus.Started;
                                    LibraryContentValidatorUtil.TryReportChapterValidationResult(reporter, record, chapter, chapterStatus, null);
                                }
                                catch {}

                                try
                                {
                                    DisplayMessage(string.Format("Validating {0} ({1}) in {2} ({3}) for deletion...", chapter.Title, chapterId, record.Title, recordId), s);
                                    chapterFileStatus |= validator.Validate(chapterId);
                                }
                                catch(OperationCanceledException)
                                {
                                    // Cancellation from Validate, IsValid or RemoveChapter marks
                                    // the chapter Aborted and goes on to the chapter-level
                                    // handler, which raises the abort event and rethrows again.
                                    chapterStatus = ProcessStatus.Aborted;
                                    throw;
                                }
                                catch(Exception validationException)
                                {
                                    // A validation failure ends only this chapter. Its message
                                    // becomes procedureMessage, which later marks the whole record
                                    // as ProcessingError, and the size-limit flag is added back
                                    // whenever ShouldUpdate allows it, whether or not it was set
                                    // before.
                                    chapterStatus = ProcessStatus.ProcessingError;
                                    chapterMessage = string.Format("Error occurred while validating {0} ({1}) in {2} ({3}). Error: {4}", chapter.Title, chapterId, record.Title, recordId, validationException.Message);
                                    procedureMessage = chapterMessage;

                                    OnRecordChapterDeletionAborted(new DeletionProcessEventArgs{ChapterId = chapterId, Error = validationException, RecordId = recordId, State = state});

                                    if(ShouldUpdate(chapter, LibraryFileStatus.MasterMediaFileSizeExceedLimit, validationException))
                                    {
                                        writer.AddChapterFileStatus(chapterId, LibraryFileStatus.MasterMediaFileSizeExceedLimit);
                                    }
                                    // continue still runs the finally block below, so the chapter
                                    // is re-read and reported with ProcessingError.
                                    continue;
                                }

                                if(s.ProcessStatus == ProcessStatus.Cancelled)
                                {
                                    throw new OperationCanceledException();
                                }

                                bool isValid = false;
                                try
                                {
                                    isValid = validator.IsValid(chapterFileStatus);
                                }
                                catch(OperationCanceledException)
                                {
                                    chapterStatus = ProcessStatus.Aborted;
                                    throw;
                                }
                                catch(Exception invalidException)
                                {
                                    chapterStatus = ProcessStatus.ProcessingError;
                                    chapterMessage = string.Format("{0} ({1}) in {2} ({3}) is not valid for deletion. Error: {4}", chapter.Title, chapterId, record.Title, recordId, invalidException.Message);
                                    procedureMessage = chapterMessage;

                                    OnRecordChapterDeletionAborted(new DeletionProcessEventArgs{ChapterId = chapterId, Error = invalidException, RecordId = recordId, State = state});

                                    if(ShouldUpdate(chapter, LibraryFileStatus.MasterMediaFileSizeExceedLimit, invalidException))
                                    {
                                        writer.AddChapterFileStatus(chapterId, LibraryFileStatus.MasterMediaFileSizeExceedLimit);
                                    }
                                    continue;
                                }

                                // Removal happens only for a valid status. The value passed to
                                // UpdateChapterFileStatus combines InitialFinalized (if it was
                                // kept), Validate's flags and DeletedByProcedure.
                                if(isValid)
                                {
                                    DisplayMessage(string.Format("{0} ({1}) in {2} ({3}) is valid for deletion.", chapter.Title, chapterId, record.Title, recordId), s);
                                    try
                                    {
                                        remover.RemoveChapter(chapter);
                                        chapterFileStatus |= LibraryFileStatus.DeletedByProcedure;
                                        writer.UpdateChapterFileStatus(chapterId, chapterFileStatus);
                                    }
                                    catch(OperationCanceledException)
                                    {
                                        chapterStatus = ProcessStatus.Aborted;
                                        throw;
                                    }
                                    catch(Exception ex)
                                    {
                                        // If RemoveChapter succeeds but the status update throws,
                                        // the chapter is still reported as a ProcessingError
                                        // although its content was removed.
                                        chapterStatus = ProcessStatus.ProcessingError;
                                        chapterMessage = string.Format("Error occurred while deleting {0} ({1}) in {2} ({3}). Error: {4}", chapter.Title, chapterId, record.Title, recordId, ex.Message);
                                        procedureMessage = chapterMessage;

                                        OnRecordChapterDeletionAborted(new DeletionProcessEventArgs{ChapterId = chapterId, Error = ex, RecordId = recordId, State = state});
                                        continue;
                                    }

                                    // A cancellation seen after a successful removal still marks
                                    // the chapter Aborted, even though removal and status update
                                    // have already happened.
                                    if(s.ProcessStatus == ProcessStatus.Cancelled)
                                    {
                                        throw new OperationCanceledException();
                                    }

                                    chapterStatus = ProcessStatus.Completed;
                                    DisplayMessage(string.Format("{0} ({1}) in {2} ({3}) has been deleted successfully.", chapter.Title, chapterId, record.Title, recordId), s);
                                    OnRecordChapterDeletionCompleted(new DeletionProcessEventArgs{ChapterId = chapterId, RecordId = recordId, State = state});
                                }
                                else
                                {
                                    // An invalid status counts as a chapter failure without an
                                    // exception: it sets procedureMessage and raises the abort
                                    // event with a synthesized exception.
                                    chapterStatus = ProcessStatus.ProcessingError;
                                    string message = string.Format("{0} ({1}) in {2} ({3}) is not valid for deletion.", chapter.Title, chapterId, record.Title, recordId);
                                    procedureMessage = message;
                                    OnRecordChapterDeletionAborted(new DeletionProcessEventArgs{ChapterId = chapterId, Error = new Exception(message), RecordId = recordId, State = state});
                                }
                            }
                            catch(OperationCanceledException ex)
                            {
                                chapterStatus = ProcessStatus.Aborted;
                                OnRecordChapterDeletionAborted(new DeletionProcessEventArgs{ChapterId = chapterId, Error = ex, RecordId = recordId, State = state});
                                throw;
                            }
                            catch(Exception ex)
                            {
                                // Catches failures outside the guarded calls, such as reading the
                                // chapter or clearing the flag. The chapter is marked
                                // ProcessingError and the loop moves to the next chapter without
                                // rethrowing, and titles fall back to (N/A) when not loaded.
                                chapterStatus = ProcessStatus.ProcessingError;
                                procedureMessage = string.Format("Error occurred while validating and deleting {0} ({1}) in {2} ({3}). Error: {4}", (chapter?.Title ?? "(N/A)"), chapterId, (record?.Title ?? "(N/A)"), recordId, ex.Message);
                                OnRecordChapterDeletionAborted(new DeletionProcessEventArgs {ChapterId = chapterId, Error = ex, RecordId = recordId, State = state});
                            }
                            finally
                            {
                                try
                                {
                                    // Re-read so the report shows the status just written. A
                                    // failed read is ignored and keeps the earlier chapter object,
                                    // while a null result skips the report.
                                    chapter = reader.GetChapter(chapterId);
                                }
                                catch {}

                                if(chapter != null)
                                {
                                    LibraryContentValidatorUtil.TryReportChapterValidationResult(reporter, record, chapter, chapterStatus, procedureMessage);
                                }

                                // procedureMessage is held per record, so once a chapter fails,
                                // its message is shown again after each later chapter of the same
                                // record.
                                if(!string.IsNullOrEmpty(procedureMessage))
                                {
                                    DisplayMessage(procedureMessage, s);
                                }
                            }
                        }

                        if(s.ProcessStatus == ProcessStatus.Cancelled)
                        {
                            throw new OperationCanceledException();
                        }

                        // The record completes only if no chapter and no earlier step set
                        // procedureMessage; otherwise it becomes a ProcessingError with a generic
                        // abort.
                        if(string.IsNullOrEmpty(procedureMessage))
                        {
                            recordStatus = ProcessStatus.Completed;
                            OnRecordDeletionCompleted(new DeletionProcessEventArgs{RecordId = recordId, State = state});
                        }
                        else
                        {
                            recordStatus = ProcessStatus.ProcessingError;
                            OnRecordDeletionAborted(new DeletionProcessEventArgs {Error = new Exception("Not all of the chapters have been deleted."), RecordId = recordId, State = state});
                        }
                    }
                    catch(OperationCanceledException ex)
                    {
                        recordStatus = ProcessStatus.Aborted;
                        OnRecordDeletionAborted(new DeletionProcessEventArgs {Error = ex, RecordId = recordId, State = state});
                        throw;
                    }
                    catch(System.ServiceModel.EndpointNotFoundException ex)
                    {
                        // An unreachable service endpoint at record level is handled like
                        // cancellation: the record is aborted and the exception ends the whole
                        // run.
                        recordStatus = ProcessStatus.Aborted;
                        OnRecordDeletionAborted(new DeletionProcessEventArgs {Error = ex, RecordId = recordId, State = state});
                        throw;
                    }
                    catch(Exception ex)
                    {
                        // Any other record-level failure is shown and reported, and the run moves
                        // on to the next record.
                        recordStatus = ProcessStatus.ProcessingError;
                        procedureMessage = string.Format("Error occurred while processing {0} ({1}). Error: {2}", (record?.Title ?? "(N/A)"), recordId, ex.Message);
                        DisplayMessage(procedureMessage, s);
                        OnRecordDeletionAborted(new DeletionProcessEventArgs {Error = ex, RecordId = recordId, State = state});
                        continue;
                    }
                    finally
                    {
                        // Runs on every exit path, including the rethrowing ones, and reports the
                        // final record status only when the record was loaded.
                        if(record != null)
                        {
                            LibraryContentValidatorUtil.TryReportRecordValidationResult(reporter, record, procedureMessage, recordStatus);
                        }
                    }
                }

                // Reset and ProcessCompleted happen only after the loop runs out of records; when
                // an exception propagates, neither happens and ProcessAborted is raised instead.
                enumerator.Reset();
                OnProcessCompleted(new DeletionProcessEventArgs {State = state});
            }
            catch(Exception ex)
            {
                OnProcessAborted(new DeletionProcessEventArgs{Error = ex, State = state});
                throw;
            }
        }

        /// <summary>
        /// Keeps only the InitialFinalized bit. Example: InitialFinalized plus
        /// MasterMediaFileSizeExceedLimit gives InitialFinalized, and a status without
        /// InitialFinalized gives None.
        /// </summary>
        private LibraryFileStatus GetInitialLibraryFileStatus(LibraryFileStatus existingStatus)
        {
            if((existingStatus & LibraryFileStatus.InitialFinalized) == LibraryFileStatus.InitialFinalized)
            {
                return LibraryFileStatus.InitialFinalized;
            }

            return LibraryFileStatus.None;
        }

        /// <summary>
        /// Returns true only for the size-limit target, when the chapter's status as loaded carries
        /// InitialFinalized and the error is a LibraryContentValidatorException; any other target
        /// yields false.
        /// </summary>
        private bool ShouldUpdate(LibraryChapterData chapter, LibraryFileStatus targetStatus, Exception ex)
        {
            if(targetStatus == LibraryFileStatus.MasterMediaFileSizeExceedLimit)
            {
                if((chapter.FileStatus & LibraryFileStatus.InitialFinalized) != LibraryFileStatus.InitialFinalized)
                {
                    return false;
                }

                if(ex is LibraryContentValidatorException)
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Writes the same text to the displayer and to the shared state, so observers of either
        /// see the latest line.
        /// </summary>
        private void DisplayMessage(string message, LibraryContentDeletionState processState)
        {
            displayer.Message = message;
            processState.Message = message;
        }
        #endregion
    }
}
