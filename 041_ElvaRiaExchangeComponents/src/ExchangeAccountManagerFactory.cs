/*
 * Exposes the internal local account manager to outside callers as an IExchangeAccountManager,
 * passing the caller's provider straight through.
 */
namespace ElvaRia.Exchange.Components
{
    using System;

    using ElvaRia.Exchange.Components.Controllers;

    public static class ExchangeAccountManagerFactory
    {
        public static IExchangeAccountManager CreateLocalAccountManager(IServiceProvider parentProvider)
        {
            return new ExchangeLocalAccountManager(parentProvider);
        }
    }
}
