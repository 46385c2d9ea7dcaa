/*
 * Reads one account's user name and password from a fixed key under HKEY_LOCAL_MACHINE and hands
 * them out through IExchangeAccountManager. The stored password bytes are passed to a CvCrypto
 * taken from the service container. That container is built over the parent provider given to the
 * constructor, so the provider must be able to supply CvCrypto. Disposal, whether explicit or
 * through the finalizer, disposes that container once.
 */
using System;

namespace ElvaRia.Exchange.Components.Controllers
{
    using System.ComponentModel.Design;
    using ElvaRia.Exchange.Components.Models;
    using ElvaRia.Upload.Components;
    using Microsoft.Win32;
    using ElvaRiaPackageUtil;

    /// <summary>
    /// This class is a registry information manager class.
    /// The registry information contains the user name and the encrypted password of the account.
    /// 
    /// This class will read this registry location.
    /// </summary>
    internal class ExchangeLocalAccountManager : IDisposable, IServiceProvider, IExchangeAccountManager
    {
        private bool disposed = false;

        /// <summary>
        /// Created in the constructor over the caller's provider, so any service this container
        /// cannot supply is looked up in that parent.
        /// </summary>
        private ServiceContainer services;

        private const string EXCHANGE_REG_KEY = @"SOFTWARE\ElvaRia\ElvaRia Exchange";
        private const string EXCHANGE_REG_USERNAME = "Username";
        private const string EXCHANGE_REG_PASSWORD = "RegistryCheck";

        #region IDisposable Members

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                try
                {
                    // Any exception from disposing the container is swallowed and disposed is
                    // still set, so later calls do nothing.
                    this.services.Dispose();
                }
                catch
                {
                }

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


        #region IExchangeAccountManager Members

        ExchangeAccount IExchangeAccountManager.GetAccountInfo()
        {
            return this.GetRegistryAccountInfo();
        }

        #endregion


        /// <summary>
        /// Constructor
        /// </summary>
        public ExchangeLocalAccountManager(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
        }

        ~ExchangeLocalAccountManager()
        {
            Dispose(false);
        }

        #region private methods

        private ExchangeAccount GetRegistryAccountInfo()
        {
            // OpenSubKey opens the key read-only and returns null when it is missing; the using
            // block closes the handle on every return path.
            using (RegistryKey regKey = Registry.LocalMachine.OpenSubKey(EXCHANGE_REG_KEY))
            {
                if (regKey == null)
                {
                    return null;
                }

                CvCrypto crypto = this.GetService<CvCrypto>();

                string username = regKey.GetValue<string>(EXCHANGE_REG_USERNAME);

                // A missing or empty user name means there is no account, so the password value is
                // never read.
                if (string.IsNullOrEmpty(username))
                {
                    return null;
                }

                byte[] passwordValue = regKey.GetValue<byte[]>(EXCHANGE_REG_PASSWORD);
                // The raw bytes go to SimpleDecrypt, and the resulting string is stored unchanged
                // in Password.
                string password = crypto.SimpleDecrypt(passwordValue);

                return new ExchangeAccount()
                {
                    UserName = username,
                    Password = password
                };
            }
        }
        #endregion private methods
    }
}
