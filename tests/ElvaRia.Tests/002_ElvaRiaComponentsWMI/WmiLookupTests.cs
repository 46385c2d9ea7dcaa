using System;
using ElvaRia.Components.WMI;
using Xunit;

namespace ElvaRia.Tests.ComponentsWMI
{
    /// <summary>
    /// WMI cannot run under Mono: every wrapper's lookup fails with NotImplementedException, the error that the
    /// machine code (001's Permission.CurrentMachineCode, built on Win32_Processor, Win32_BIOS and Win32_DiskDrive)
    /// passes on. The jobs past the lookup are followed through the code.
    /// </summary>
    public class WmiLookupTests
    {
        [Fact]
        public void MachineCodeLookupsFailWithNotImplementedUnderMono()
        {
            Assert.Throws<NotImplementedException>(() => Win32_Processor.GetFirstProcessor());
            Assert.Throws<NotImplementedException>(() => Win32_BIOS.CreateInstance());
            Assert.Throws<NotImplementedException>(() => Win32_DiskDrive.CreateInstance());
        }
    }
}
