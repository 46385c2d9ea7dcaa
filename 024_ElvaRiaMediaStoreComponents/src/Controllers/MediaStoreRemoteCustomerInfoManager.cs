/*
 * Fetches the current customer's details from the remote media store web service. The request is
 * keyed by an application id and by the activation key from an activation data manager, which is
 * looked up through this instance's service container. The first CustomerInfo built is cached, so
 * later calls reuse it. Disposing releases the container once.
 */
using System;
using System.ComponentModel.Design;
using ElvaRia.MediaStore.Components.StoreService;
using ElvaRia.Upload.Components;

namespace ElvaRia.MediaStore.Components.Controllers
{
    internal class MediaStoreRemoteCustomerInfoManager : IDisposable, IServiceProvider, IMediaStoreCustomerInfoManager
    {
        private bool disposed;
        /// <summary>
        /// Chained to the caller's provider, and nothing is added to it here, so every lookup is
        /// answered by the parent.
        /// </summary>
        private ServiceContainer services;

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            // The flag makes repeated Dispose calls do nothing. Any exception from the container
            // is swallowed, so the flag is still set.
            if (disposed == false)
            {
                try
                {
                    services.Dispose();
                }
                catch
                {
                }

                disposed = true;
            }
        }

        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
            {
                return services.GetService(serviceType);
            }

            return null;
        }

        private CustomerInfo _customerInfo;

        #region IMediaStoreCustomerInfoManager Members

        CustomerInfo IMediaStoreCustomerInfoManager.GetCustomerInfo()
        {
            // Only the first call contacts the service. The built object is never null, so every
            // later call on this instance returns it, even when it is marked invalid.
            if (_customerInfo == null)
            {
                _customerInfo = GetCustomerInfoFromRemoteService();
            }

            return _customerInfo;
        }

        #endregion

        public MediaStoreRemoteCustomerInfoManager(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);
        }

        ~MediaStoreRemoteCustomerInfoManager()
        {
            Dispose(false);
        }

        // remote version
        private CustomerInfo GetCustomerInfoFromRemoteService()
        {
            ElvaRia.Upload.Components.IActivationDataManager activationDataManager =
                ((IServiceProvider) this).GetService<ElvaRia.Upload.Components.IActivationDataManager>();

            var appId = "YOUR-APP-ID";
            var activationKey = activationDataManager.GetActivationKey();

            using (MediaStoreService mss = new MediaStoreService())
            {
                // Validity comes from the response itself and is kept even when Result is null.
                var response = mss.GetCustomerInformation2(appId, activationKey);
                var valid = response.IsValid;

                // Defaults used when the response carries no Result: an empty Guid, a zero id and
                // null strings.
                Guid customerGuid = Guid.Empty;
                int centralId = 0;
                string country = null;
                string institiution = null;
                string customerName = null;
                if (response.Result != null)
                {
                    customerGuid = new Guid(response.Result.CustomerGuid);
                    centralId = response.Result.CvcCustomerId;
                    country = response.Result.CountryCode;
                    institiution = response.Result.Institution;
                    customerName = response.Result.CustomerName;
                }

                return new CustomerInfo()
                           {
                               CentralId = centralId,
                               Country = country,
                               Institution = institiution,
                               MediaStoreId = customerGuid,
                               Name = customerName,
                               Valid = valid
                           };
            }
        }
    }
}
