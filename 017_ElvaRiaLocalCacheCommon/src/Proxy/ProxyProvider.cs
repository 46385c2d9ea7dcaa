using System;
using System.Net;
using System.Threading.Tasks;
using ElvaRia.LocalCache.Common.Data;
using ElvaRia.LocalCache.Common.Initializer;

namespace ElvaRia.LocalCache.Common.Proxy
{
    /// <summary>
    /// Keeps the proxy settings in the object store; callers get copies, so blanking a password
    /// for display does not touch the stored one.
    /// </summary>
    public class ProxyProvider : IProxyProvider, IInitializable
    {
        private const string ProxySettingsKey = "proxysettings";
        private readonly IObjectStore _objectStore;
        private ProxySettings _settings = new ProxySettings();

        public ProxyProvider(IObjectStore objectStore)
        {
            _objectStore = objectStore;
        }

        public bool IsInitialized { get; private set; }

        public Task InitializeAsync()
        {
            if (_objectStore.TryGetValue(ProxySettingsKey, out ProxySettings settings) && settings != null)
                _settings = settings;
            IsInitialized = true;
            return Task.CompletedTask;
        }

        public bool IsProxyEnabled => GetSettings().UseProxy;

        public IWebProxy GetHttpProxy() => GetSettings().ToWebProxy();

        public void SetHttpProxy(ProxySettings settings)
        {
            if (settings == null)
                throw new ArgumentNullException(nameof(settings));
            if (!settings.TryValidate(out var error))
                throw new ArgumentException(error, nameof(settings));
            var copy = settings.Clone();
            _objectStore.Set(ProxySettingsKey, copy);
            _settings = copy;
            IsInitialized = true;
        }

        public ProxySettings GetProxySettings() => GetSettings().Clone();

        private ProxySettings GetSettings()
        {
            if (!IsInitialized)
                InitializeAsync();
            return _settings;
        }
    }
}
