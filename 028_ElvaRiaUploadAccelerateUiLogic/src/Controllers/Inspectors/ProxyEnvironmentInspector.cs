/*
 * Checks that the Internet can be reached under the current proxy settings and throws when
 * validation aborts. Inspect calls Run, which builds a test address from a resource, stores it in
 * the static ProxyValidator.DefaultTestSite and runs a validator whose events update the optional
 * displayer. An abort event rethrows the exception it carries. Service lookups and disposal work
 * the same as in the other inspectors, through a ServiceContainer chained to the parent provider.
 */
using System;
using System.ComponentModel.Design;
using ElvaRia.Upload.Components;
using ZalroNex;

namespace ElvaRia.Upload.Accelerate.UiLogic.Controllers.Inspectors
{
    internal class ProxyEnvironmentInspector : IInspector
    {
        private bool disposed;
        private ServiceContainer services;
        private IDisplayer displayer;

        #region IDisposable Members

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                try
                {
                    services.Dispose();
                }
                // ReSharper disable EmptyGeneralCatchClause
                catch { /* Do not throw in destructor or IDisposable.Dispose */}
                // ReSharper restore EmptyGeneralCatchClause
                disposed = true;
            }
        }

        #endregion

        #region IServiceProvider Members

        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
            {
                return services.GetService(serviceType);
            }
            return null;
        }

        #endregion

        #region IInspector Members

        void IInspector.Inspect()
        {
            Run();
        }

        /// <summary>
        /// Null is allowed; every message write checks for it.
        /// </summary>
        public IDisplayer Displayer { get { return displayer; } set { if (displayer != value) { displayer = value; } } }

        #endregion

        public ProxyEnvironmentInspector(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);
        }

        ~ProxyEnvironmentInspector()
        {
            Dispose(false);
        }

        private void Run()
        {
            // 检查是否有效的 HTTP 代理设置，无效则抛出异常
            if (displayer != null) displayer.Message = "Validating the Internet connection...";

            ValidateProxySettings();

            // Reached only when no exception left ValidateProxySettings.
            if (displayer != null) displayer.Message = string.Empty;
        }

        private string GetTestUrl()
        {
            // 从资源读取远程测试网站地址
            var webSite = ElvaRia.Resources.LocalWebSite;


            // check if it is well-formed
            var builder = new UriBuilder(webSite);

            return builder.Uri.AbsoluteUri;
        }

        private void ValidateProxySettings()
        {
            // DefaultTestSite is static, so it is set before the validator is created and stays
            // set for any later validator.
            ProxyValidator.DefaultTestSite = GetTestUrl();

            using (var validator = new ProxyValidator())
            {
                // The handlers are attached before Run so that events raised while Run executes
                // reach them.
                validator.ProcessCompleted += validator_ProcessCompleted;
                validator.ProcessAborted += validator_ProcessAborted;
                validator.ProcessStarted += validator_ProcessStarted;
                validator.Run();
            }
        }

        void validator_ProcessStarted(object sender, EventArgs e)
        {
            if (displayer != null) displayer.Message = "Validating proxy settings...";
        }

        void validator_ProcessAborted(object sender, ProxyEventArgs e)
        {
            // Throws the exception carried by the event arguments, so an abort surfaces as that
            // exception from the code that raised the event.
            throw e.Exception;
        }

        void validator_ProcessCompleted(object sender, EventArgs e)
        {
            if (displayer != null) displayer.Message = "Proxy setting validated.";
        }
    }
}
