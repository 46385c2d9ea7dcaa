/*
 * Removes the binary data of the records selected in a library category. Execute checks that a
 * backup directory is configured and exists, collects the selected records of the category passed
 * as parameter, and asks the user to confirm. It then hands the list to RemoveBinaryDataAsync. If
 * any step fails, it returns with nothing removed. The constructor subscribes to the remover's
 * events, so CanExecute is false while a removal runs and true again when it completes or aborts,
 * and the process monitor is started and stopped around each record. Services come from a
 * ServiceContainer chained to the parent provider.
 */
namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.Commands
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel.Design;
    using System.Linq;
    using System.Windows.Input;
    using ElvaRia.Library.Components;
    using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models;
    using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Resources;
    using ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModels;
    using CM = System.Windows.Forms;
    using BM = ElvaRia.Library.Components.Host.IBackupManager;

    internal class RemoveSelectedCommand : IDisposable, IServiceProvider, ICommand
    {
        private bool disposed;
        /// <summary>
        /// Lookups that this container cannot answer fall through to the parent provider given at
        /// construction. Every GetService call in this class goes through it.
        /// </summary>
        private ServiceContainer services;
        /// <summary>
        /// Set to false by the remover's ProcessStarted and back to true by ProcessCompleted or
        /// ProcessAborted. CanExecute returns it unchanged.
        /// </summary>
        private bool canExecute;
        private EventHandler canExecuteChangedHandler;

        #region Disposal

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Disposes the container once, whatever the disposing argument is. The flag blocks a
        /// second disposal, and any exception from the container is ignored.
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

        object IServiceProvider.GetService(Type serviceType)
        {
            return (this.services != null) ? this.services.GetService(serviceType) : null;
        }

        #endregion

        #region ICommand Interface

        bool ICommand.CanExecute(object parameter)
        {
            return this.canExecute;
        }

        event EventHandler ICommand.CanExecuteChanged
        {
            add { this.canExecuteChangedHandler += value; }
            remove { this.canExecuteChangedHandler -= value; }
        }

        /// <summary>
        /// The order matters. The backup check runs first, so no confirmation appears when backups
        /// are not set up, and removal starts only after an explicit Yes.
        /// </summary>
        void ICommand.Execute(object parameter)
        {
            if (!VerifyBackupConfiguration())
            {
                return;
            }

            // A parameter of any type other than LibraryCategoryModel throws InvalidCastException
            // at this cast.
            var model = (LibraryCategoryModel)parameter;
            List<LibraryRecordModel> selectedLibraryRecordModels = GetSelectedLibraryRecordModels(model);

            int recordCount = selectedLibraryRecordModels.Count;
            // With zero selected records, this shows an information box with only an OK button,
            // which never returns Yes, so Execute stops here.
            if (!ConfirmRemovalOperation(recordCount))
            {
                return;
            }

            RemoveSelectedLibraryRecords(selectedLibraryRecordModels);
        }

        #endregion

        #region Construction and Destruction

        ~RemoveSelectedCommand()
        {
            this.Dispose(false);
        }

        public RemoveSelectedCommand(
                IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
            // The command starts out enabled, and only the remover's process events below change
            // that.
            this.canExecute = true;

            // The remover is resolved directly from the parent provider. These subscriptions keep
            // canExecute and the process monitor in step with a running removal.
            ILibraryDataRemover libraryDataRemover = parentProvider.GetService<ILibraryDataRemover>();
            libraryDataRemover.ProcessStarted += this.libraryDataRemover_ProcessStarted;
            libraryDataRemover.ProcessCompleted += this.libraryDataRemover_ProcessCompleted;
            libraryDataRemover.ProcessAborted += this.libraryDataRemover_ProcessAborted;
            libraryDataRemover.RecordProcessStarted += this.libraryDataRemover_RecordProcessStarted;
            libraryDataRemover.RecordProcessCompleted += this.libraryDataRemover_RecordProcessCompleted;
            libraryDataRemover.RecordProcessAborted += this.libraryDataRemover_RecordProcessAborted;
        }

        #endregion

        #region Private Operations

        /// <summary>
        /// Checks for subscribers before invoking the stored CanExecuteChanged handlers with this
        /// command as sender.
        /// </summary>
        private void OnCanExecuteChanged(EventArgs e)
        {
            if (this.canExecuteChangedHandler != null)
            {
                this.canExecuteChangedHandler(this, e);
            }
        }

        private void RaiseCanExecuteChangedEvent()
        {
            // Wraps the notification in an Action and hands it to the DispatchWpf extension
            // instead of calling the handlers inline from the remover's event.
            new Action(() =>
            {
                this.OnCanExecuteChanged(EventArgs.Empty);
            }).DispatchWpf();
        }

        /// <summary>
        /// Returns true only when the backup manager's configuration has a non-empty TargetDirPath
        /// that exists on disk. Any exception inside the try is caught and turned into an error
        /// message whose details line carries the exception text. That includes the two thrown here
        /// for an empty or missing path and any raised while reading the configuration. The user
        /// then sees an error box, and the method returns false.
        /// </summary>
        private bool VerifyBackupConfiguration()
        {
            BM backupManager = this.GetService<BM>();

            bool configurationOk = false;
            string errorMessage = null;
            try
            {
                string targetDirPath = backupManager.GetConfiguration().TargetDirPath;
                if (String.IsNullOrEmpty(targetDirPath))
                {
                    throw new System.IO.DirectoryNotFoundException(
                                    "Backup directory path was not configured.");
                }

                if (!System.IO.Directory.Exists(targetDirPath))
                {
                    throw new System.IO.DirectoryNotFoundException(
                                    "Could not find backup directory: " + targetDirPath);
                }

                configurationOk = true;
            }
            catch (Exception ex)
            {
                // {0} is the two-character newline, used twice to leave a blank line before the
                // details.
                errorMessage = String.Format("Data backup is strongly recommended by ElvaRia in order to proceed with removal. Please configure it by going to Tools->Backup Utility in ElvaRia Publisher.{0}{0}Details: {1}", "\r\n", ex.Message);
            }

            if (configurationOk == false)
            {
                string caption = TextStrings.RecordRemovalToolTitle;
                CM.MessageBoxButtons buttons = CM.MessageBoxButtons.OK;
                CM.MessageBoxIcon icon = CM.MessageBoxIcon.Error;
                CM.MessageBoxDefaultButton defaultButton = CM.MessageBoxDefaultButton.Button1;

                CM.MessageBox.Show(errorMessage, caption, buttons, icon, defaultButton);
            }

            return configurationOk;
        }

        /// <summary>
        /// Orders the category's selected records by how the currently selected record list is
        /// organized. Tree keeps the category's own order. DataGrid sorts records by the sum of
        /// their chapters' ApproximateSize, largest first. For example, records with chapter sizes
        /// {10, 20} and {50} come out as the 50 record, then the 30 record. Ties keep their
        /// incoming order because OrderByDescending is stable. Any other organize type, such as
        /// None, yields an empty list, so the result is never null.
        /// </summary>
        private List<LibraryRecordModel> GetSelectedLibraryRecordModels(
                                              LibraryCategoryModel libraryCategoryModel)
        {
            List<LibraryRecordModel> libraryRecordModels = null;

            IRecordListManager recordListManager = this.GetService<IRecordListManager>();
            IRecordListOrganizer recordListOrganizer = this.GetService<IRecordListOrganizer>();

            // The organize type is looked up for the list type that is selected at this moment, so
            // the same selection can be ordered differently depending on which list is showing.
            RecordListTypes recordListType = recordListManager.SelectedRecordListType;
            RecordOrganizeTypes recordOrganizeType = recordListOrganizer.GetOrganizeType(
                                                          new RecordListOrganizerParameter()
                                                          {
                                                              RecordListType = recordListType,
                                                          });

            switch (recordOrganizeType)
            {
                case RecordOrganizeTypes.Tree:
                    libraryRecordModels = libraryCategoryModel.GetSelectedLibraryRecordModels().ToList();
                    break;
                case RecordOrganizeTypes.DataGrid:
                    libraryRecordModels = libraryCategoryModel.GetSelectedLibraryRecordModels()
                                            .Select(
                                                libraryRecordModel =>
                                                    new
                                                    {
                                                        LibraryRecordModel = libraryRecordModel,
                                                        ApproximateSize = libraryRecordModel.LibraryChapterModels.Sum(
                                                                            lcm => lcm.ApproximateSize)
                                                    })
                                            .OrderByDescending(
                                                libraryRecordModel2 => libraryRecordModel2.ApproximateSize)
                                            .Select(
                                                libraryRecordModel2 => libraryRecordModel2.LibraryRecordModel)
                                            .ToList();
                    break;
            }

            if (libraryRecordModels == null)
            {
                libraryRecordModels = new List<LibraryRecordModel>();
            }

            return libraryRecordModels;
        }

        /// <summary>
        /// Shows one message box and returns true only if the user answers Yes. A count of zero or
        /// less gets an information box with only OK, so the result is always false. One record
        /// gets the single-record text. More records get the plural text, formatted with the
        /// newline as {0} and the count as {1}; for example, 3 records pass 3. Both confirmation
        /// boxes use Yes/No with No as the default button.
        /// </summary>
        private bool ConfirmRemovalOperation(int recordCount)
        {
            bool confirmed = false;

            string caption = TextStrings.RecordRemovalToolTitle;
            string message = null;
            CM.MessageBoxButtons buttons = CM.MessageBoxButtons.OK;
            CM.MessageBoxIcon icon = CM.MessageBoxIcon.None;
            CM.MessageBoxDefaultButton defaultButton = CM.MessageBoxDefaultButton.Button1;

            if (recordCount <= 0)
            {
                message = TextStrings.RemoveSelectedRecordsNoSelectionText;
                buttons = CM.MessageBoxButtons.OK;
                icon = CM.MessageBoxIcon.Asterisk;
                defaultButton = CM.MessageBoxDefaultButton.Button1;
            }
            else
            {
                if (recordCount == 1)
                {
                    message = String.Format(TextStrings.RemoveSelectedSingleRecordConfirmationText,
                                              "\r\n");
                }
                else
                {
                    message = String.Format(TextStrings.RemoveSelectedRecordsConfirmationText,
                                              "\r\n", recordCount);
                }

                buttons = CM.MessageBoxButtons.YesNo;
                icon = CM.MessageBoxIcon.Exclamation;
                defaultButton = CM.MessageBoxDefaultButton.Button2;
            }

            if (CM.MessageBox.Show(message, caption, buttons, icon, defaultButton) ==
                                        CM.DialogResult.Yes)
            {
                confirmed = true;
            }

            return confirmed;
        }

        /// <summary>
        /// Starts removal without waiting for it to finish. Progress and completion come back
        /// through the remover events subscribed in the constructor.
        /// </summary>
        private void RemoveSelectedLibraryRecords(
                        List<LibraryRecordModel> libraryRecordModels)
        {
            ILibraryDataRemover libraryDataRemover = this.GetService<ILibraryDataRemover>();
            libraryDataRemover.RemoveBinaryDataAsync(
                new LibraryDataRemoverParameter()
                {
                    SelectedLibraryRecordModels = libraryRecordModels
                });
        }

        private void processMonitor_ProcessStateChanged(object sender, ProcessMonitorEventArgs e)
        {
            LibraryContentDeletionState libraryContentDeletionState = e.LibraryContentDeletionState;
        }

        /// <summary>
        /// Makes CanExecute report false for as long as the removal runs.
        /// </summary>
        private void libraryDataRemover_ProcessStarted(object sender, LibraryDataRemoverEventArgs e)
        {
            this.canExecute = false;
            this.RaiseCanExecuteChangedEvent();
        }

        /// <summary>
        /// Re-enables the command once the whole removal has finished.
        /// </summary>
        private void libraryDataRemover_ProcessCompleted(object sender, LibraryDataRemoverEventArgs e)
        {
            this.canExecute = true;
            this.RaiseCanExecuteChangedEvent();
        }

        /// <summary>
        /// An aborted removal re-enables the command in the same way as a completed one.
        /// </summary>
        private void libraryDataRemover_ProcessAborted(object sender, LibraryDataRemoverEventArgs e)
        {
            this.canExecute = true;
            this.RaiseCanExecuteChangedEvent();
        }

        /// <summary>
        /// Starts the process monitor with the deletion state of the record now being removed. Each
        /// record start is paired with a Stop when that record completes or aborts.
        /// </summary>
        private void libraryDataRemover_RecordProcessStarted(object sender, LibraryDataRemoverEventArgs e)
        {
            LibraryContentDeletionState libraryContentDeletionState = e.LibraryContentDeletionState;
            LibraryRecordModel libraryRecordModel = e.LibraryRecordModel;

            var para = new ProcessMonitorParameter()
            {
                LibraryContentDeletionState = libraryContentDeletionState
            };
            IProcessMonitor processMonitor = this.GetService<IProcessMonitor>();
            processMonitor.Start(para);
        }

        /// <summary>
        /// Stops the monitor that was started for this record.
        /// </summary>
        private void libraryDataRemover_RecordProcessCompleted(object sender, LibraryDataRemoverEventArgs e)
        {
            LibraryContentDeletionState libraryContentDeletionState = e.LibraryContentDeletionState;
            LibraryRecordModel libraryRecordModel = e.LibraryRecordModel;

            IProcessMonitor processMonitor = this.GetService<IProcessMonitor>();
            processMonitor.Stop();
        }

        /// <summary>
        /// An aborted record stops the monitor just as a completed one does.
        /// </summary>
        private void libraryDataRemover_RecordProcessAborted(object sender, LibraryDataRemoverEventArgs e)
        {
            LibraryContentDeletionState libraryContentDeletionState = e.LibraryContentDeletionState;
            LibraryRecordModel libraryRecordModel = e.LibraryRecordModel;

            IProcessMonitor processMonitor = this.GetService<IProcessMonitor>();
            processMonitor.Stop();
        }

        #endregion
    }
}
