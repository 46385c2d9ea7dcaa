// Stand-in for ElvaRiaOnlineUploadService.exe, the Windows service that converts and uploads the library's
// media on the schedule that 060's cache manager writes. Here it is a plain program that carries the
// service's file version (060 refuses versions below 1.1.1.0) and, when run, reports the schedule file
// the manager named under HKLM SOFTWARE\ElvaRia\ElvaRia Home (HomeConfigFile); it converts nothing.
using System;
using System.Reflection;
using Microsoft.Win32;

[assembly: AssemblyVersion("1.1.1.0")]
[assembly: AssemblyFileVersion("1.1.1.0")]
[assembly: AssemblyProduct("ElvaRia Online Upload Service")]

namespace ElvaRiaOnlineUploadService
{
    internal static class Program
    {
        private static int Main()
        {
            using (RegistryKey key = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\ElvaRia\ElvaRia Home", false))
            {
                object file = key == null ? null : key.GetValue("HomeConfigFile");
                Console.WriteLine("ElvaRia Online Upload Service stand-in: schedule file {0}; no conversion runs here.", file ?? "(none)");
            }
            return 0;
        }
    }
}
