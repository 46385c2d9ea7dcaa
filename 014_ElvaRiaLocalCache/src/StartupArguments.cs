/*
 * Declares the command-line options, each bound by name through its attribute: three service
 * flags, an admin value, and an environment initialized to "production".
 */
using ElvaRia.LocalCache.Common.Utils.CommandLineParser;

namespace ElvaRia.LocalCache
{
    public class StartupArguments
    {
        [CommandLineOption("install-service")]
        public bool InstallService { get; set; }

        [CommandLineOption("uninstall-service")]
        public bool UninstallService { get; set; }

        [CommandLineOption("service")]
        public bool RunAsService { get; set; }

        [CommandLineOption("setadmin")]
        public string SetAdmin { get; set; }

        [CommandLineOption("env")]
        public string Environment { get; set; } = "production";
    }
}
