/*
 * Mirrors the codec service's hardware acceleration flag into a lazily created view model. The
 * constructor builds a ServiceContainer over the parent provider, resolves CodecInfo through it
 * and subscribes to its PropertyChanged event. Dispose removes that subscription and disposes the
 * container. When the handler sees HardwareAccelerationInUse change to a known value, it picks a
 * status text and hands the flag and the text to DispatchUtil.Dispatch, which assigns them to the
 * view model.
 */
using System;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Threading;
using System.Windows;
using ElvaRia.Upload.Accelerate.Wpf.ViewModels;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Accelerate.Wpf.Helper;

namespace ElvaRia.Upload.Accelerate.Wpf.ViewModelControllers
{
    class CodecInfoViewModelController : IDisposable, IServiceProvider
    {
        private bool disposed;
        /// <summary>
        /// Child container that falls back to the parent provider. Every GetService lookup in this
        /// class goes through it, and Dispose disposes it.
        /// </summary>
        private ServiceContainer services;
        /// <summary>
        /// Built on first Value access with the view model's parameterless constructor.
        /// ExecutionAndPublication lets only one thread run that creation, so the event handler and
        /// GetViewModel get the same instance.
        /// </summary>
        private Lazy<CodecInfoViewModel> viewModel;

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
                try
                {
                    if (disposing)
                    {
                        CodecInfo codecInfo = this.GetService<CodecInfo>();
                        // Unsubscribing drops the reference that CodecInfo's event holds to this
                        // controller. This runs only on an explicit Dispose, because a finalizer
                        // must not touch other managed objects.
                        codecInfo.PropertyChanged -= new PropertyChangedEventHandler(this.codecInfo_PropertyChanged);
                    }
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
        public CodecInfoViewModelController(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);

            viewModel = new Lazy<CodecInfoViewModel>(LazyThreadSafetyMode.ExecutionAndPublication);

            CodecInfo codecInfo = this.GetService<CodecInfo>();
            codecInfo.PropertyChanged += new PropertyChangedEventHandler(this.codecInfo_PropertyChanged);
        }

        ~CodecInfoViewModelController()
        {
            this.Dispose(false);
        }

        /// <summary>
        /// Creates the view model on the first call and returns it as its base type. Later calls
        /// return the same object.
        /// </summary>
        public LibraryViewModel GetViewModel()
        {
            return viewModel.Value;
        }

        private void UpdateHardwareAccelerationInUseText(bool inUse)
        {
            string text = null;
            if (inUse)
            {
                text = "hardware acceleration in use";
            }
            else
            {
                text = "hardware acceleration not available";
            }

            // The text is chosen before dispatch and captured together with the flag, so the
            // dispatched action assigns both as a pair.
            DispatchUtil.Dispatch(() =>
            {
                this.viewModel.Value.HardwareAccelerationInUse = inUse;
                this.viewModel.Value.HardwareAccelerationInUseText = text;
            });
        }

        // event handlers
        private void codecInfo_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == "HardwareAccelerationInUse")
            {
                CodecInfo codecInfo = (CodecInfo)sender;
                // A null value means no known state, and the view model is left unchanged.
                if (codecInfo.HardwareAccelerationInUse.HasValue)
                {
                    UpdateHardwareAccelerationInUseText(codecInfo.HardwareAccelerationInUse.Value);
                }
            }
        }
    }
}
