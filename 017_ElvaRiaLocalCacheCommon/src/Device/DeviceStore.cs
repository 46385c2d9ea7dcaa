using System;
using System.Threading.Tasks;
using ElvaRia.LocalCache.Common.Data;
using ElvaRia.LocalCache.Common.Initializer;

namespace ElvaRia.LocalCache.Common.Device
{
    /// <summary>
    /// Keeps the registered device in the object store; InitializeAsync loads it once.
    /// </summary>
    public class DeviceStore : IDeviceStore, IInitializable
    {
        private const string DeviceKey = "device";
        private readonly IObjectStore _objectStore;
        private Device _device;

        public DeviceStore(IObjectStore objectStore)
        {
            _objectStore = objectStore;
        }

        public bool IsInitialized { get; private set; }

        public Task InitializeAsync()
        {
            _objectStore.TryGetValue(DeviceKey, out _device);
            IsInitialized = true;
            return Task.CompletedTask;
        }

        public bool HasDevice => GetDevice() != null;

        public Device GetDevice()
        {
            if (!IsInitialized)
                InitializeAsync();
            return _device;
        }

        public void SetDevice(string name, string deviceToken)
        {
            if (String.IsNullOrWhiteSpace(name))
                throw new ArgumentNullException(nameof(name));
            if (String.IsNullOrWhiteSpace(deviceToken))
                throw new ArgumentNullException(nameof(deviceToken));
            var device = new Device { Name = name, DeviceToken = deviceToken };
            _objectStore.Set(DeviceKey, device);
            _device = device;
            IsInitialized = true;
        }
    }
}
