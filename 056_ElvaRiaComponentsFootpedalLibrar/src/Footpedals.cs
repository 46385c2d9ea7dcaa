/*
 * Keeps the process-wide list of connected foot pedals, found by HID vendor and product ID. Each
 * pedal's list position becomes the index reported in its events.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using HidLibrary;

namespace ElvaRia.Components.FootpedalLibrary {
    public static class Footpedals
    {
        private static readonly int VENDORID  = 0x05F3;
        private static readonly int PRODUCTID = 0x00FF;

        public static List<Footpedal> Pedals
        {
            get; private set;
        }
        
        static Footpedals()
        {
            Pedals = new List<Footpedal>();
        }

        public static bool IsRegistered() {
            return Pedals.Count > 0 && Pedals[0] != null;
        }

        /// <summary>
        /// Existing pedals are disposed and dropped first, so repeated calls don't duplicate them;
        /// returns false when no matching device exists.
        /// </summary>
        public static bool RegisterAll(bool leftRightSwap) {
            DeregisterAll();
            foreach (var device in HidDevices.Enumerate(VENDORID, PRODUCTID)) {
                Pedals.Add(new Footpedal(Pedals.Count, device, leftRightSwap));
            }
            return IsRegistered();
        }

        public static void DeregisterAll()
		{
	        foreach (var pedal in Pedals) {
	            pedal.Dispose();
	        }
	        Pedals.Clear();
        }
    }
}
