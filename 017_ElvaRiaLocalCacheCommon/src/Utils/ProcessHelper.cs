/*
 * Starts an external program and checks whether a process with a given name is running. On
 * Windows, Run starts the process with no console window and returns without waiting for it or
 * keeping the Process object.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Runtime.InteropServices;
using JetBrains.Annotations;

namespace ElvaRia.LocalCache.Common.Utils
{
    public class ProcessHelper
    {
        public static void Run([NotNull] string processName, [NotNull] string extraArguments = "")
        {
            if (RuntimeInformation.IsOSPlatform(OSPlatform.Windows))
            {
                var startInfo = new ProcessStartInfo
                {
                    Arguments = extraArguments,
                    CreateNoWindow = true,
                    FileName = processName,
                };

                Process.Start(startInfo);
                return;
            }

            if (RuntimeInformation.IsOSPlatform(OSPlatform.Linux))
            {
                throw new NotImplementedException();
            }

            if (RuntimeInformation.IsOSPlatform(OSPlatform.OSX))
            {
                throw new NotImplementedException();
            }

            throw new Exception("Unknown OS platform.");
        }

        public static bool IsRunning([NotNull] string processName)
        {
            // GetProcessesByName expects a name without an extension, so "app.exe" is trimmed to
            // "app" first. Any process with that name counts.
            var processes = Process.GetProcessesByName(Path.GetFileNameWithoutExtension(processName));

            if (processes == null)
            {
                return false;
            }

            return processes.Length > 0;
        }
    }
}
