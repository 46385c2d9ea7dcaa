using System;

namespace ElvaRia.Upload.Accelerate.Clients.Controllers
{
    public static class SimpleSettingManagerFactory
    {
        /// <summary>
        /// Creates a simple setting manager over the SimpleSetting of parentProvider.
        /// </summary>
        public static ISimpleSettingManager CreateLocalSimpleSettingManager(IServiceProvider parentProvider)
        {
            return new LocalSimpleSettingManager(parentProvider);
        }
    }
}
