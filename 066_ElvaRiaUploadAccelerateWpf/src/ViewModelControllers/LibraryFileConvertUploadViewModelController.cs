/*
 * Turns file conversion and upload progress events into a status message and a 0–100 progress
 * value on one shared view model. The constructor resolves FileConversionProgress and
 * FileUploadProgress from a ServiceContainer over the parent provider and subscribes to each one
 * it finds. Each handler ignores events until GetViewModel has created the view model. After that
 * it passes the event to DispatchUtil.Dispatch, and the dispatched action calls
 * UpdateViewModelForConversion or UpdateViewModelForUpload. Both update methods write the same
 * Message and Progress, so whichever process reported last decides what is shown.
 */
using System;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Windows;
using ElvaRia.Upload.Accelerate.Wpf.ViewModels;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Accelerate.Wpf.Helper;

namespace ElvaRia.Upload.Accelerate.Wpf.ViewModelControllers
{
    class LibraryFileConvertUploadViewModelController : IDisposable, IServiceProvider
    {
        private bool disposed;
        private ServiceContainer services;
        /// <summary>
        /// Guards the creation of viewModel in GetViewModel so that concurrent first calls create
        /// only one instance.
        /// </summary>
        private object accessLock;
        /// <summary>
        /// Null until GetViewModel runs, and the event handlers drop events that arrive before
        /// then. Once set, it is never reset.
        /// </summary>
        private LibraryFileConvertUploadViewModel viewModel;

        #region IDisposable Members

        public void Dispose()
        {
            this.Dispose(disposing: true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                if (disposing)
                {
                    FileConversionProgress convertProgress = this.GetService<FileConversionProgress>();
                    if (convertProgress != null)
                    {
                        // The null checks match the constructor, where either service may be
                        // absent. Unsubscribing drops the references that the progress objects'
                        // events hold to this controller.
                        convertProgress.PropertyChanged -= new PropertyChangedEventHandler(this.convertProgress_PropertyChanged);
                    }

                    FileUploadProgress uploadProgress = this.GetService<FileUploadProgress>();
                    if (uploadProgress != null)
                    {
                        uploadProgress.PropertyChanged -= new PropertyChangedEventHandler(this.uploadProgress_PropertyChanged);
                    }
                }
                // Any exception from disposing the container is swallowed, so disposed is still
                // set and a second Dispose call does nothing.
                try
                {
                    this.services.Dispose();
                }
                catch { }
                this.disposed = true;
            }
        }

        #endregion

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
        public LibraryFileConvertUploadViewModelController(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);

            this.accessLock = new object();

            FileConversionProgress convertProgress = this.GetService<FileConversionProgress>();
            if (convertProgress != null)
            {
                convertProgress.PropertyChanged += new PropertyChangedEventHandler(this.convertProgress_PropertyChanged);
            }

            FileUploadProgress uploadProgress = this.GetService<FileUploadProgress>();
            if (uploadProgress != null)
            {
                uploadProgress.PropertyChanged += new PropertyChangedEventHandler(this.uploadProgress_PropertyChanged);
            }
        }

        ~LibraryFileConvertUploadViewModelController()
        {
            this.Dispose(false);
        }

        /// <summary>
        /// Creates the view model on the first call only. Every later call returns the same
        /// instance, which is also the one the handlers update.
        /// </summary>
        public LibraryViewModel GetViewModel()
        {
            lock (accessLock)
            {
                if (viewModel == null)
                {
                    LibraryFileConvertUploadViewModel viewModel = new LibraryFileConvertUploadViewModel();
                    this.viewModel = viewModel;
                }
            }

            return viewModel;
        }

        /// <summary>
        /// Reacts to three property names. Percentage sets Progress. ConversionState sets Message
        /// and may reset Progress. Exception rewrites Message to include the error. Any other name
        /// is ignored.
        /// </summary>
        private void UpdateViewModelForConversion(object sender, PropertyChangedEventArgs e)
        {
            FileConversionProgress progInfo = (FileConversionProgress)sender;

            if (e.PropertyName == "Percentage")
            {
                // Percentage is scaled by 100 and truncated, so a value of 0.375 gives 37.
                int percent = (int)(progInfo.Percentage * 100);
                viewModel.Progress = percent;
            }
            else if (e.PropertyName == "ConversionState")
            {
                string msg = null;
                // Stays null for every state except Preparing, so only the start of a conversion
                // resets the bar to 0. All other states keep the last percentage.
                int? progress = null;

                switch (progInfo.ConversionState)
                {
                    case FileConversionStates.Preparing:
                        msg = "Preparing...";
                        progress = 0;
                        break;
                    case FileConversionStates.Analyzing:
                        msg = "Analysing...";
                        break;
                    case FileConversionStates.Converting:
                        msg = "Converting...";
                        break;
                    case FileConversionStates.Completed:
                        msg = "Converted.";
                        break;
                    case FileConversionStates.Aborted:
                        msg = "Conversion aborted.";
                        break;
                    case FileConversionStates.Canceled:
                        msg = "Conversion cancelled.";
                        break;
                    default:
                        // An unlisted state clears the message rather than leaving the previous
                        // text in place.
                        msg = String.Empty;
                        break;
                }

                this.viewModel.Message = msg;

                if (progress.HasValue)
                {
                    this.viewModel.Progress = progress.Value;
                }
            }
            else if (e.PropertyName == "Exception" && progInfo.Exception != null)
            {
                // Reached only when Exception changed to a non-null value. The error text is shown
                // only while preparing, analysing or converting. For the final states the plain
                // state message is used, so an error reported after completion does not appear.
                string msg = null;
                switch (progInfo.ConversionState)
                {
                    case FileConversionStates.Preparing:
                        msg = String.Format("Preparing(error: {0})...", progInfo.Exception.Message);
                        break;
                    case FileConversionStates.Analyzing:
                        msg = String.Format("Analysing(error: {0})...", progInfo.Exception.Message);
                        break;
                    case FileConversionStates.Converting:
                        msg = String.Format("Converting(error: {0})...", progInfo.Exception.Message);
                        break;
                    case FileConversionStates.Completed:
                        msg = "Converted.";
                        break;
                    case FileConversionStates.Aborted:
                        msg = "Conversion aborted.";
                        break;
                    case FileConversionStates.Canceled:
                        msg = "Conversion cancelled.";
                        break;
                    default:
                        msg = String.Empty;
                        break;
                }

                this.viewModel.Message = msg;
            }

        }

        /// <summary>
        /// Same scheme as the conversion method, applied to FileUploadProgress and keyed on
        /// UploadState.
        /// </summary>
        private void UpdateViewModelForUpload(object sender, PropertyChangedEventArgs e)
        {
            FileUploadProgress progInfo = (FileUploadProgress)sender;

            if (e.PropertyName == "Percentage")
            {
                int percent = (int)(progInfo.Percentage * 100);
                viewModel.Progress = percent;
            }
            else if (e.PropertyName == "UploadState")
            {
                string msg = null;
                int? progress = null;

                switch (progInfo.UploadState)
                {
                    case FileUploadStates.Preparing:
                        msg = "Preparing...";
                        // As with conversion, Preparing is the only state that resets Progress to
                        // 0.
                        progress = 0;
                        break;
                    case FileUploadStates.Uploading:
                        msg = "Uploading...";
                        break;
                    case FileUploadStates.Completed:
                        msg = "Uploaded.";
                        break;
                    case FileUploadStates.Aborted:
                        msg = "Upload aborted.";
                        break;
                    case FileUploadStates.Canceled:
                        msg = "Upload cancelled.";
                        break;
                    default:
                        msg = String.Empty;
                        break;
                }

                this.viewModel.Message = msg;

                if (progress.HasValue)
                {
                    this.viewModel.Progress = progress.Value;
                }
            }
            else if (e.PropertyName == "Exception" && progInfo.Exception != null)
            {
                // Unlike conversion, the error text is also shown for Completed and Aborted; only
                // Canceled hides it. For example, an Aborted upload whose exception message is
                // "timeout" shows "Upload aborted. Error: timeout.".
                string msg = null;
                switch (progInfo.UploadState)
                {
                    case FileUploadStates.Preparing:
                        msg = String.Format("Preparing(error: {0})...", progInfo.Exception.Message);
                        break;
                    case FileUploadStates.Uploading:
                        msg = String.Format("Uploading(error: {0})...", progInfo.Exception.Message);
                        break;
                    case FileUploadStates.Completed:
                        msg = String.Format("Uploaded(error: {0}).", progInfo.Exception.Message);
                        break;
                    case FileUploadStates.Aborted:
                        msg = String.Format("Upload aborted. Error: {0}.", progInfo.Exception.Message);
                        break;
                    case FileUploadStates.Canceled:
                        msg = "Upload cancelled.";
                        break;
                    default:
                        msg = String.Empty;
                        break;
                }

                this.viewModel.Message = msg;
            }
        }

        //event handler
        private void convertProgress_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Events that arrive before the view model exists are dropped rather than queued, and
            // they are not replayed later. Sender and args are captured by the lambda, so the
            // update reads the progress object's values at the moment the dispatched action runs.
            if (viewModel != null)
            {
                DispatchUtil.Dispatch(() =>
                {
                    this.UpdateViewModelForConversion(sender, e);
                });
            }
        }

        private void uploadProgress_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (viewModel != null)
            {
                // Same gating and dispatch as the conversion handler, routed to the upload update.
                DispatchUtil.Dispatch(() =>
                {
                    this.UpdateViewModelForUpload(sender, e);
                });
            }
        }
    }
}
