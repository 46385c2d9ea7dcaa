using System;
using System.Globalization;
using ElvaRia.Components.Configuration;
using Microsoft.Win32;
using Xunit;

namespace ElvaRia.Tests.SharedLibraries
{
    /// <summary>CConfig on the (Mono) registry; each test puts the sections back as they were.</summary>
    [Collection("ElvaRia configuration registry")]
    public class CConfigTests : IDisposable
    {
        internal const string Root = @"SOFTWARE\ElvaRia\Configuration\";
        readonly RegistrySnapshot _dvr = new RegistrySnapshot(Root + "DVR");
        readonly RegistrySnapshot _elvaria = new RegistrySnapshot(Root + "ElvaRia");

        public void Dispose()
        {
            _dvr.Restore();
            _elvaria.Restore();
        }

        [Fact]
        public void Values_RoundTripThroughTheRegistry()
        {
            CConfig.DVR.DisabledTuners = "Tuner A;Tuner B";
            CConfig.DVR.MaxTunersCount = 3;
            CConfig.DVR.EnableHD = true;
            CConfig.ElvaRia.Culture = "en-AU";

            Assert.Equal(new[] { "Tuner A", "Tuner B" }, CConfig.DVR.DisabledTuners.Split(';'));
            Assert.Equal(3, CConfig.DVR.MaxTunersCount);
            Assert.True(CConfig.DVR.EnableHD);
            Assert.Equal("en-AU", CConfig.ElvaRia.Culture);
            using (var key = Registry.LocalMachine.OpenSubKey(Root + "DVR"))
            {
                Assert.Equal(1, key.GetValue("EnableHD"));
                Assert.Equal(RegistryValueKind.DWord, key.GetValueKind("MaxTunersCount"));
            }
        }

        [Fact]
        public void AbsentValues_GiveDefaults()
        {
            Registry.LocalMachine.DeleteSubKeyTree(Root + "DVR", false);
            Registry.LocalMachine.DeleteSubKeyTree(Root + "ElvaRia", false);

            Assert.Equal("", CConfig.DVR.DisabledTuners);
            Assert.Equal(0, CConfig.DVR.MaxTunersCount);
            Assert.False(CConfig.DVR.EnableHD);
            Assert.Equal("", CConfig.ElvaRia.ActivationKey);
            Assert.Equal(CultureInfo.CurrentCulture.Name, CConfig.ElvaRia.Culture);
        }
    }

    /// <summary>Keeps a registry key's values to put them back later.</summary>
    internal sealed class RegistrySnapshot
    {
        readonly string _path;
        readonly Tuple<string, object, RegistryValueKind>[] _values;

        public RegistrySnapshot(string path)
        {
            _path = path;
            using (var key = Registry.LocalMachine.OpenSubKey(path))
            {
                _values = key == null ? null : Array.ConvertAll(key.GetValueNames(), n => Tuple.Create(n, key.GetValue(n), key.GetValueKind(n)));
            }
        }

        public void Restore()
        {
            Registry.LocalMachine.DeleteSubKeyTree(_path, false);
            if (_values == null)
                return;
            using (var key = Registry.LocalMachine.CreateSubKey(_path))
            {
                foreach (var value in _values)
                    key.SetValue(value.Item1, value.Item2, value.Item3);
            }
        }
    }
}
