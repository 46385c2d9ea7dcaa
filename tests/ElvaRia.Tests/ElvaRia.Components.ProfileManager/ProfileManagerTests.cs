using System;
using ElvaRia.Components.ProfileManager;
using Microsoft.Win32;
using Xunit;

namespace ElvaRia.Tests.SharedLibraries
{
    [Collection("ElvaRia configuration registry")]
    public class ProfileManagerTests : IDisposable
    {
        const string Section = CConfigTests.Root + "ProfileManager";
        readonly RegistrySnapshot _section = new RegistrySnapshot(Section);

        public void Dispose()
        {
            _section.Restore();
        }

        [Theory]
        [InlineData(null, Profiles.MP4)]
        [InlineData("Profile200", Profiles.Profile200)]
        [InlineData("NoSuchProfile", Profiles.MP4)]
        public void ServerProfile_IsTheStoredProfileOrMP4(string stored, Profiles expected)
        {
            Registry.LocalMachine.DeleteSubKeyTree(Section, false);
            if (stored != null)
            {
                using (var key = Registry.LocalMachine.CreateSubKey(Section))
                    key.SetValue("ServerProfile", stored);
            }

            Assert.Equal(expected, ElvaRia.Components.ProfileManager.Configuration.ServerProfile);
        }
    }
}
