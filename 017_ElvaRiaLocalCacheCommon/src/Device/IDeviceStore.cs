/*
 * Contract for holding a single device record, set from a name and token.
 */
namespace ElvaRia.LocalCache.Common.Device
{
    public interface IDeviceStore
    {
        bool HasDevice { get; }
        Device GetDevice();
        void SetDevice(string name, string deviceToken);
    }
}
