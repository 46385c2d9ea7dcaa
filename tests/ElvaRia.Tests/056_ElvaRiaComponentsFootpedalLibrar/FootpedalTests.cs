using System;
using System.Collections.Generic;
using System.Linq;
using ElvaRia.Components.FootpedalLibrary;
using HidLibrary;
using Xunit;

namespace ElvaRia.Tests.FootpedalLibrary
{
    /// <summary>Foot pedals on the HidLibrary stand-in: a test plugs a pedal in and pushes its 2-byte reports.</summary>
    public class FootpedalTests : IDisposable
    {
        readonly List<HidDevice> _plugged = new List<HidDevice>();
        readonly List<string> _events = new List<string>();

        public FootpedalTests()
        {
            FootpedalEvents.ButtonPress += OnPress;
            FootpedalEvents.ButtonRelease += OnRelease;
        }

        public void Dispose()
        {
            FootpedalEvents.ButtonPress -= OnPress;
            FootpedalEvents.ButtonRelease -= OnRelease;
            Footpedals.DeregisterAll();
            foreach (var device in _plugged)
                HidDevices.Disconnect(device);
        }

        void OnPress(object sender, FootpedalEventArgs e) { _events.Add("press " + e.index + " " + Name(e.button)); }
        void OnRelease(object sender, FootpedalEventArgs e) { _events.Add("release " + e.index + " " + Name(e.button)); }

        static string Name(FootpedalButton b)
        {
            return b.IsRewind() ? "rewind" : b.IsStartStop() ? "startstop" : b.IsFastForward() ? "fastforward" : "initial";
        }

        HidDevice Plug(int productId = 0x00FF)
        {
            var device = new HidDevice(0x05F3, productId);
            _plugged.Add(device);
            HidDevices.Connect(device);
            return device;
        }

        [Fact]
        public void RegisterAll_OpensEveryPedalAndDeregisterClosesThem()
        {
            Plug(0x0001);
            Assert.False(Footpedals.RegisterAll(false));

            var first = Plug();
            var second = Plug();
            Assert.True(Footpedals.RegisterAll(false));
            Assert.Equal(2, Footpedals.Pedals.Count);

            // Registering again closes the open pedals first; indexes start at 0 again.
            var old = Footpedals.Pedals.ToList();
            Assert.True(Footpedals.RegisterAll(false));
            Assert.Equal(2, Footpedals.Pedals.Count);
            Assert.DoesNotContain(Footpedals.Pedals, old.Contains);
            second.Push(2, 0);
            Assert.Equal(new[] { "press 1 startstop" }, _events);

            Footpedals.DeregisterAll();
            Assert.False(Footpedals.IsRegistered());
            Assert.False(first.IsOpen);
            Assert.False(second.IsOpen);
        }

        [Fact]
        public void Reports_BecomePressAndReleaseEvents()
        {
            var device = Plug();
            Footpedals.RegisterAll(false);
            var pedal = Footpedals.Pedals[0];
            Assert.True(pedal.GetActiveFootPedalButton().IsInitial());

            device.Push(1, 0);
            Assert.True(pedal.RewindPressed());
            Assert.True(pedal.GetActiveFootPedalButton().IsRewind());
            device.Push(0, 0);
            device.Push(4, 0);

            Assert.Equal(new[] { "press 0 rewind", "release 0 rewind", "press 0 fastforward" }, _events);
            Assert.True(pedal.FastForwardPressed());
            Assert.False(pedal.RewindPressed());
            Assert.False(pedal.StartStopPressed());
        }

        [Fact]
        public void OneReport_CanReleaseOnePedalAndPressAnother()
        {
            var device = Plug();
            Footpedals.RegisterAll(false);

            device.Push(1, 0);
            device.Push(4, 0);
            Assert.Equal(new[] { "press 0 rewind", "release 0 rewind", "press 0 fastforward" }, _events);
        }

        [Fact]
        public void OtherReports_AreSkippedAndReadingGoesOn()
        {
            var device = Plug();
            Footpedals.RegisterAll(false);

            device.Push(1, 1);
            device.Push(1, 0, 0);
            Assert.Empty(_events);
            device.Push(2, 0);
            Assert.Equal(new[] { "press 0 startstop" }, _events);
        }

        [Fact]
        public void ActiveButton_IsTheFirstPressedUntilItIsReleased()
        {
            var device = Plug();
            Footpedals.RegisterAll(false);
            var pedal = Footpedals.Pedals[0];

            device.Push(1, 0);
            device.Push(3, 0);
            Assert.True(pedal.GetActiveFootPedalButton().IsRewind());
            device.Push(2, 0);
            Assert.True(pedal.GetActiveFootPedalButton().IsInitial());
            Assert.True(pedal.StartStopPressed());
            Assert.Equal(new[] { "press 0 rewind", "press 0 startstop", "release 0 rewind" }, _events);
        }

        [Fact]
        public void LeftRightSwap_ExchangesRewindAndFastForward()
        {
            var device = Plug();
            Footpedals.RegisterAll(true);
            var pedal = Footpedals.Pedals[0];

            device.Push(1, 0);
            Assert.True(pedal.FastForwardPressed());
            Assert.False(pedal.RewindPressed());
            device.Push(5, 0);
            Assert.True(pedal.RewindPressed());
            Assert.Equal(new[] { "press 0 fastforward", "press 0 rewind" }, _events);
        }
    }
}
