using System;
using System.Threading.Tasks;
using ElvaRia.LocalCache.Common.Data;
using ElvaRia.LocalCache.Common.Device;
using ElvaRia.LocalCache.Common.Initializer;
using Microsoft.Extensions.Logging;

namespace ElvaRia.LocalCache.Common.Application
{
    /// <summary>
    /// Setup progress is kept in the object store (in memory only when there is none); enabled and
    /// ready hold for this run, which gets its own ApplicationLifetimeId.
    /// </summary>
    public class ApplicationState : IApplicationState, IInitializable
    {
        private const string SetupCompleteKey = "setupcomplete";
        private readonly IObjectStore _objectStore;
        private readonly IDeviceStore _deviceStore;
        private readonly ILogger<ApplicationState> _logger;
        private readonly object _lock = new object();
        private bool _setupComplete;

        public ApplicationState(IObjectStore objectStore, IDeviceStore deviceStore, ILogger<ApplicationState> logger)
        {
            _objectStore = objectStore;
            _deviceStore = deviceStore;
            _logger = logger;
        }

        public bool RequiresSetup => !_setupComplete;
        public bool IsEnabled { get; private set; }
        public bool IsReady { get; private set; }
        public string ApplicationLifetimeId { get; } = Guid.NewGuid().ToString();
        public bool IsInitialized { get; private set; }

        public event ApplicationStateEventHandler OnEnable;
        public event ApplicationStateEventHandler OnDisable;
        public event ApplicationStateEventHandlerAsync OnReadyAsync;

        public Task InitializeAsync()
        {
            if (_objectStore != null && _objectStore.TryGetValue(SetupCompleteKey, out bool complete))
                _setupComplete = complete;
            IsInitialized = true;
            return Task.CompletedTask;
        }

        public void SetupStart() => SetSetupComplete(false);

        public void SetupComplete() => SetSetupComplete(true);

        /// <summary>
        /// Enables only after setup and with a registered device; enabling twice raises OnEnable once.
        /// </summary>
        public bool TryEnable()
        {
            Device.Device device;
            lock (_lock)
            {
                if (RequiresSetup || !_deviceStore.HasDevice)
                {
                    _logger?.LogInformation("Cannot enable: setup required {RequiresSetup}, device {HasDevice}", RequiresSetup, _deviceStore.HasDevice);
                    return false;
                }
                if (IsEnabled)
                    return true;
                IsEnabled = true;
                device = _deviceStore.GetDevice();
            }
            _logger?.LogInformation("Application enabled");
            OnEnable?.Invoke(this, new ApplicationStateEventArgs(device));
            return true;
        }

        public void Disable()
        {
            lock (_lock)
            {
                if (!IsEnabled)
                    return;
                IsEnabled = false;
                IsReady = false;
            }
            _logger?.LogInformation("Application disabled");
            OnDisable?.Invoke(this, new ApplicationStateEventArgs(_deviceStore.GetDevice()));
        }

        /// <summary>
        /// The ready handlers run without blocking the caller; their failures are logged.
        /// </summary>
        public void Ready()
        {
            IsReady = true;
            var handlers = OnReadyAsync;
            if (handlers == null)
                return;
            var args = new ApplicationStateEventArgs(_deviceStore.GetDevice());
            foreach (ApplicationStateEventHandlerAsync handler in handlers.GetInvocationList())
            {
                Task.Run(() => handler(this, args)).ContinueWith(t => _logger?.LogError(t.Exception, "Ready handler failed"), TaskContinuationOptions.OnlyOnFaulted);
            }
        }

        private void SetSetupComplete(bool complete)
        {
            _setupComplete = complete;
            _objectStore?.Set(SetupCompleteKey, complete);
        }
    }
}
