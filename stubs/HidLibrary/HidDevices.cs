// Stand-in for HidLibrary's HidDevices (the NuGet package HidLibrary, which reads USB HID devices through Windows
// hid.dll and setupapi). No device is found here unless one is connected with Connect (a test or a program's
// start-up code plays the USB device).
using System.Collections.Generic;
using System.Linq;

namespace HidLibrary
{
    public static class HidDevices
    {
        private static readonly List<HidDevice> Connected = new List<HidDevice>();

        /// <summary>Plugs a stand-in device in, so that Enumerate finds it.</summary>
        public static void Connect(HidDevice device)
        {
            lock (Connected) Connected.Add(device);
        }

        /// <summary>Unplugs a stand-in device.</summary>
        public static void Disconnect(HidDevice device)
        {
            lock (Connected) Connected.Remove(device);
        }

        /// <summary>The connected devices with this vendor id and one of these product ids.</summary>
        public static IEnumerable<HidDevice> Enumerate(int vendorId, params int[] productIds)
        {
            lock (Connected)
                return Connected.Where(d => d.VendorId == vendorId && productIds.Contains(d.ProductId)).ToList();
        }
    }
}
