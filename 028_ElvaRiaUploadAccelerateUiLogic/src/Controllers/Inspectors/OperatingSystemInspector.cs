/*
 * Checks that the running Windows version is at least 6.1 and throws NotSupportedException
 * otherwise, reporting progress through an optional displayer. Inspect calls Run, which first asks
 * a CvNetEx instance whether the machine is a local library server, then validates
 * Environment.OSVersion and finally clears the displayed message. Service requests go to a
 * ServiceContainer chained to the parent provider given at construction, and disposing releases
 * that container once.
 */
using System;
using System.ComponentModel.Design;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Accelerate.UiLogic.Properties;
using ElvaRiaPackageUtil;

namespace ElvaRia.Upload.Accelerate.UiLogic.Controllers.Inspectors
{
    internal class OperatingSystemInspector : IInspector
    {
        /// <summary>
        /// Set after the first Dispose call so the container is released only once, whether through
        /// Dispose or the finalizer.
        /// </summary>
        private bool disposed;
        /// <summary>
        /// Created in the constructor with the parent provider as its parent, so lookups it cannot
        /// answer fall through to that parent.
        /// </summary>
        private ServiceContainer services;
        private IDisplayer displayer;

        #region IDisposable Members

        public void Dispose()
        {
            Dispose(true);
            // The container is already released, so the finalizer has nothing left to do.
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Both paths release the container the same way, since disposing is not consulted, and any
        /// failure is swallowed.
        /// </summary>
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
        /// May stay null; every message write checks for null, so the inspector also runs without
        /// any output.
        /// </summary>
        public IDisplayer Displayer { get { return displayer; } set { if (displayer != value) { displayer = value; } } }

        #endregion

        public OperatingSystemInspector(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);
        }

        ~OperatingSystemInspector()
        {
            Dispose(false);
        }

        private void Run()
        {
            // 检查是否是有效的操作系统版本，无效则抛出异常
            if (displayer != null) displayer.Message = "Checking operating system support...";

            // 先检查是不是服务器。

            bool server = false;
            // The CvNetEx instance is disposed as soon as the server query returns.
            using (var cv = new CvNetEx())
            {
                server = cv.IsLocalLibraryServer();
            }

            {
                var os = Environment.OSVersion;
                if (server)
                {
                    ValidateOsInServer(os);
                }
                else
                {
                    ValidateOsInServer(os);
                }
                
                // Reached only when validation did not throw; on failure the progress text stays
                // on the displayer.
                if (displayer != null) displayer.Message = string.Empty;
            }
        }

        /// <summary>
        /// Rejects Major below 6 and Major 6 with Minor below 1. For example, 5.1 and 6.0 both
        /// throw, while 6.1, 6.2 and 10.0 pass both checks.
        /// </summary>
        private void ValidateOsInServer(OperatingSystem currentOs)
        {
            if (currentOs.Version.Major < 6)
            {
                throw new NotSupportedException("Current operating system is not supported by COSA. Recommended OS: Windows Server 2008 R2, 2012, 2012 R2 (64-bit).");
            }
            if (currentOs.Version.Major == 6 && currentOs.Version.Minor < 1)
            {
                throw new NotSupportedException("Current operating system is not supported by COSA. Recommended OS: Windows Server 2008 R2, 2012, 2012 R2 (64-bit).");
            }
            if (currentOs.Version.Minor > 6 && displayer != null)
            {
                displayer.Message = "Current operating system version is higher than the supported version. COSA may not function properly.";
            }
        }

        private void ValidateOsInManager(OperatingSystem currentOs)
        {
            if (currentOs.Version.Major < 6)
            {
                throw new NotSupportedException("Current operating system is not supported by COSA. Recommended OS: Windows Server 2008 R2, 2012, 2012 R2 (64-bit).");
            }
            if (currentOs.Version.Major == 6 && currentOs.Version.Minor < 1)
            {
                throw new NotSupportedException("Current operating system is not supported by COSA. Recommended OS: Windows Server 2008 R2, 2012, 2012 R2 (64-bit).");
            }
            if (currentOs.Version.Minor > 6 && displayer != null)
            {
                displayer.Message = "Current operating system version is higher than the supported version. COSA may not function properly.";
            }
        }
    }
}
