using System;

namespace ElvaRia.MediaStore.Components
{
    public static class MediaStoreCustomerInfoManagerFactory
    {
        /// <summary>
        /// Creates new instance that reads the CustomerInfo from the webservice.
        /// </summary>
        /// <param name="parentProvider"></param>
        /// <returns></returns>
        public static IMediaStoreCustomerInfoManager CreateRemoteManager(IServiceProvider parentProvider)
        {
            // Callers get the interface only and never reference the internal remote class
            // directly.
            return new ElvaRia.MediaStore.Components.Controllers.MediaStoreRemoteCustomerInfoManager(parentProvider);
        }
    }
}
