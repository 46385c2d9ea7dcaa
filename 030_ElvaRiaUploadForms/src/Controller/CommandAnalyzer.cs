using System;
using System.Collections.Generic;
using System.Linq;

namespace ElvaRia.Upload.Forms.Controller
{
    /// <summary>
    /// Parses the program's key=value arguments ("id=12 link=4") into Arguments: each key (case
    /// ignored) with the values given for it in order. An argument without "=" is a key with no
    /// value.
    /// </summary>
    abstract class CommandAnalyzer
    {
        protected Dictionary<string, List<string>> Arguments { get; }

        /// <summary>
        /// Reads the arguments the program was started with.
        /// </summary>
        protected CommandAnalyzer() : this(Environment.GetCommandLineArgs().Skip(1).ToArray())
        {
        }

        protected CommandAnalyzer(string[] args)
        {
            Arguments = new Dictionary<string, List<string>>(StringComparer.OrdinalIgnoreCase);
            foreach (string arg in args ?? new string[0])
            {
                if (string.IsNullOrWhiteSpace(arg))
                    continue;
                int separator = arg.IndexOf('=');
                string key = (separator < 0 ? arg : arg.Substring(0, separator)).Trim();
                if (!Arguments.ContainsKey(key))
                    Arguments.Add(key, new List<string>());
                if (separator >= 0)
                    Arguments[key].Add(arg.Substring(separator + 1).Trim());
            }
        }
    }
}
