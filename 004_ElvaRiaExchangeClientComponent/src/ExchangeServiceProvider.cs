/*
 * Lazily creates one shared provider that builds an authorization token manager and a master
 * exchange video manager and exposes them through read-only properties. If a manager's constructor
 * throws, the exception is logged and that manager stays null.
 */
using System;
using System.Windows.Forms;
using ElvaRia.Library.Api.Client;
using ElvaRiaPackageUtil.Log;

namespace ElvaRia.Exchange.Client.Component
{
    public class ExchangeServiceProvider
    {
        private static ExchangeServiceProvider _instance;

        public static ExchangeServiceProvider Instance
        {
            get
            {
                // Created on first access, and later reads return the same object.
                if (_instance == null)
                {
                    _instance = new ExchangeServiceProvider();
                }
                return _instance;
            }
        }

        private AuthorizationTokenManager _authManager;

        public AuthorizationTokenManager AuthorizationManager
        {
            get => _authManager;
        }

        private MasterExchangeVideoManager _exchangeManager;

        public MasterExchangeVideoManager ExchangeVideoManager
        {
            get => _exchangeManager;
        }

        public ExchangeServiceProvider()
        {
            try
            {
                _authManager = new AuthorizationTokenManager();
                _exchangeManager = new MasterExchangeVideoManager();
            }
            catch (Exception e)
            {
                // Logging instead of rethrowing still yields an instance, so callers should check
                // the managers for null.
                LoggerManager<CvLogger>.RecordMessage(e, null, "{FFC59BDF-CB78-4B85-806F-364FFC5A7CB4}");
            }
        }
    }
}
