/*
 * Returns the local IOnlineInfoManager implementation, built with the given parent service
 * provider, so callers depend only on the interface.
 */
using System;
using System.ComponentModel.Design;
using ElvaRia.Library.Components.Host.Controllers;

namespace ElvaRia.Library.Components.Host
{
    public static class OnlineInfoManagerFactory
    {
        #region Public Static Methods

        public static IOnlineInfoManager CreateLocalManager(IServiceProvider parentProvider)
        {
            return new LocalOnlineInfoManager(parentProvider);
        }

        #endregion
    }
}
