using System;
using System.Diagnostics;

namespace ElvaRia.LocalCache.Common.ProcessManager
{
    public class ProcessFactory : IProcessFactory
    {
        public IProcess CreateProcess(ProcessConfig config, Action<int> onProcessExit)
        {
            return new ChildProcess(config, onProcessExit);
        }

        /// <summary>
        /// Starts the program without a window and hands its exit code to the callback.
        /// </summary>
        private class ChildProcess : IProcess
        {
            private readonly ProcessConfig _config;
            private readonly Action<int> _onProcessExit;

            public ChildProcess(ProcessConfig config, Action<int> onProcessExit)
            {
                _config = config;
                _onProcessExit = onProcessExit;
            }

            public void Run()
            {
                var process = new Process
                {
                    StartInfo = new ProcessStartInfo(_config.ProcessName, _config.Arguments ?? "")
                    {
                        UseShellExecute = false,
                        CreateNoWindow = true
                    },
                    EnableRaisingEvents = true
                };
                process.Exited += (sender, args) =>
                {
                    var exitCode = process.ExitCode;
                    // A Unix exit status is one byte: negative codes arrive as 256 + code.
                    if (Environment.OSVersion.Platform == PlatformID.Unix && exitCode > 127 && exitCode < 256)
                        exitCode -= 256;
                    process.Dispose();
                    _onProcessExit?.Invoke(exitCode);
                };
                process.Start();
            }
        }
    }
}
