/*
 * Runs startup checks before the shared services are used. Each inspector wraps the caller's
 * provider in its own child ServiceContainer, reports progress through displayer.Message, and
 * signals failure either by showing a dialog or by throwing. The operating system check throws on
 * any unrecognised result. The conversion check only reports. The host check probes the TCP port
 * first, then asks two remote services in turn, and throws if the port is closed or neither
 * service answers as normal. Dispose nulls both fields, so Inspect and GetService are only valid
 * before disposal.
 */
using System;
using System.ComponentModel.Design;

using System.ServiceModel;

using ElvaRia.Upload.Accelerate.UiLogic.Models;

using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Conversion;
using ElvaRiaPackageUtil.Io.MediaFile;
using ElvaRiaPackageUtil.Network;

namespace ElvaRia.Upload.Accelerate.UiLogic.Controllers
{
    abstract class Inspector : IInspector
    {
        /// <summary>
        /// Child container whose parent is the provider passed in, so lookups not satisfied here
        /// fall through to the parent's registrations.
        /// </summary>
        protected ServiceContainer services;

        protected IDisplayer displayer;

        public Inspector(IServiceProvider services, IDisplayer displayer)
        {
            if (services == null)
                throw new ArgumentNullException("services");
            if (displayer == null)
                throw new ArgumentNullException("displayer");

            // Disposing this child later disposes only what was added to the child itself, not the
            // parent's services.
            this.services = new ServiceContainer(services);
            this.displayer = displayer;
        }

        public abstract void Inspect();

        /// <summary>
        /// Nulling the container makes a second Dispose call skip the container branch and do
        /// nothing.
        /// </summary>
        public virtual void Dispose()
        {
            if (services != null)
            {
                services.Dispose();
                services = null;
            }
            displayer = null;
        }

        /// <summary>
        /// Needs the instance undisposed, because Dispose sets the container to null.
        /// </summary>
        public object GetService(Type serviceType)
        {
            return services.GetService(serviceType);
        }
    }

    class OperatingSystemInspector : Inspector
    {
        public OperatingSystemInspector(IServiceProvider services, IDisplayer displayer)
            : base(services, displayer) { }

        /// <summary>
        /// Win7Ok passes silently. XPAccessError shows a stop dialog but returns normally, so
        /// startup goes on. Every other result throws.
        /// </summary>
        public override void Inspect()
        {
            displayer.Message = "Checking operating system";

            var inspector = new ElvaRiaPackageUtil.Platform.Operating.OperationSystemInspector();
            Result result = inspector.Inspect();

            switch (result)
            {
                case Result.Win7Ok:
                    break;
                case Result.XPAccessError:
                    XpWarning();
                    break;
                default:
                    // The throw leaves Inspect. The caller's using block still disposes the
                    // inspector, and the remaining checks never run.
                    UnsupportedOSException();
                    break;
            }
        }

        private void XpWarning()
        {
            displayer.ShowMessage(
                null,
                "Windows XP compatible mode must be selected before continuing. (Please refer to documetation for more info)", 
                DialogType.Stop
            );
        }
        private void UnsupportedOSException()
        {
            throw new Exception("Unsupported OS. Windows Vista SP1 upwards is supported OS for ElvaRia Uploader) ");
        }
    }

    class ConversionInspector : Inspector
    {
        public ConversionInspector(IServiceProvider services, IDisplayer displayer)
            : base(services, displayer) { }

        public override void Inspect()
        {
            // Resolved through the child container from the parent, where CodecInfo is registered
            // as a model.
            var codecInfo = services.GetService<CodecInfo>();

            displayer.Message = "Checking Intel media SDK";

            string p = codecInfo.IntelMediaSDKPath;

            // An empty or null path counts as not found without reading IntelMediaSDKExists. For
            // example, p = "" gives exists = false.
            bool exists = (string.IsNullOrEmpty(p) == false ? codecInfo.IntelMediaSDKExists : false);

            // Only the status text changes; a missing SDK never stops startup.
            displayer.Message = exists ? string.Format("Intel media SDK located: {0}", p) : "Intel media SDK not found";
        }
    }

    class HostCommunicationInspector : Inspector
    {
        private Uri hostUri;

        public HostCommunicationInspector(IServiceProvider services, IDisplayer displayer, Uri hostUri)
            : base(services, displayer)
        {
            if (hostUri == null)
                throw new ArgumentNullException("hostUri");

            this.hostUri = hostUri;
        }

        /// <summary>
        /// The port check comes first, so a closed port throws before any remote call. A server
        /// that is not normal gets two dialogs and then an exception.
        /// </summary>
        public override void Inspect()
        {
            displayer.Message = "Checking library port availability";

            if (!IsPortOpen(hostUri))
                NotPortOpenException();

            displayer.Message = "Checking library server availability";

            if (IsServerNormal(hostUri))
            {
                AnnoceServerIsNormal();
            }
            else
            {
                AnnoceServerIsNotNormal();
                NotNormalServerException();
            }
        }

        private bool IsPortOpen(Uri hostUri)
        {
            var host = hostUri.Host;
            var port = hostUri.Port;

            var net = new NetHelper();
            return net.IsPortOpen(host, port);
        }

        /// <summary>
        /// Returns true if the sync service reports normal, and only otherwise asks the search
        /// service. The first call swallows every exception. The second swallows only
        /// EndpointNotFoundException, so other failures there leave Inspect after the finally block
        /// has closed the channel.
        /// </summary>
        private bool IsServerNormal(Uri hostUri)
        {
            bool isServiceRunning = false;

            var fileSyncService = services.GetService<ISyncFileRepositoryService>();
            var remoteInterface = fileSyncService.GetRemoteInterface();
            try
            {
                isServiceRunning = remoteInterface.IsServiceNormal();
            }
            catch(Exception)
            {
            }
            finally
            {
                // Close can throw on a faulted or timed-out channel. Each catch falls back to
                // Abort, so the channel is released either way.
                try
                {
                    remoteInterface.Close();
                }
                catch(CommunicationException)
                {
                    remoteInterface.Abort();
                }
                catch(TimeoutException)
                {
                    remoteInterface.Abort();
                }
                catch (Exception)
                {
                    remoteInterface.Abort();
                }
            }

            // Fallback runs only when the first service did not report normal, including when its
            // call threw.
            if (isServiceRunning == false)
            {
                var fileSearchService = services.GetService<IFileSearchService>();
                remoteInterface = fileSearchService.GetRemoteInterface();
                try
                {
                    isServiceRunning = remoteInterface.IsServiceNormal();
                }
                catch(EndpointNotFoundException)
                {
                }
                finally
                {
                    try
                    {
                        remoteInterface.Close();
                    }
                    catch (CommunicationException)
                    {
                        remoteInterface.Abort();
                    }
                    catch (TimeoutException)
                    {
                        remoteInterface.Abort();
                    }
                    catch (Exception)
                    {
                        remoteInterface.Abort();
                    }
                }
            }
            return isServiceRunning;
        }

        private void AnnoceServerIsNormal()
        {
            displayer.Message = string.Format("Library Server is available on machine '{0}' port: {1}", hostUri.Host, hostUri.Port);
        }

        private void AnnoceServerIsNotNormal()
        {
            // Shown as two separate stop dialogs in sequence before the caller throws.
            var message = string.Format("Cannot access the library server on machine '{0}' Port '{1}'.", hostUri.Host, hostUri.Port);
            var message2 = "You may have reached us in error, please contact your IT support or contact ElvaRia.";

            displayer.ShowMessage(null, message, DialogType.Stop);
            displayer.ShowMessage(null, message2, DialogType.Stop);
        }

        private void NotPortOpenException()
        {
            var ms1 = "Failed to access library server machine";
            var ms2 = "We are unable to connect to the library server. Please contact ElvaRia.";
            // The two parts are joined with a blank line, e.g. "Failed to access library server
            // machine\r\n\r\nWe are unable...".
            throw new Exception(string.Format("{0}\r\n\r\n{1}", ms1, ms2));
        }

        private void NotNormalServerException()
        {
            var ms1 = "Failed to access library server";
            var ms2 = "The library server might not start or cannot access";
            throw new Exception(string.Format("{0}\r\n\r\n{1}", ms1, ms2));
        }
    }

    class ProxyInspector : Inspector
    {
        public ProxyInspector(IServiceProvider services, IDisplayer displayer)
            : base(services, displayer)
        {

        }

        public override void Inspect()
        {
            var network = new NetHelper();
            var proxy = network.GetProxyConfiguration();

            if (proxy == null)
                return;
        }
    }
}
