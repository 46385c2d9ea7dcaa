namespace ElvaRia.LocalCache.Common.Device
{
    /// <summary>
    /// The device this cache was registered as, with the token the cloud issued for it.
    /// </summary>
    public class Device
    {
        public string Name { get; set; }
        public string DeviceToken { get; set; }
    }
}
