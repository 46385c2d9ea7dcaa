using System;

namespace ElvaRia.Wizard
{
    /// <summary>
    /// Reads /name:value arguments of the command line; names match ignoring case.
    /// </summary>
    public static class CommandArgumentsHelper
    {
        public static string GetValue(string name)
        {
            return GetValue(Environment.GetCommandLineArgs(), name);
        }

        /// <summary>
        /// The value of the first /name:value in args, or null when there is none.
        /// </summary>
        public static string GetValue(string[] args, string name)
        {
            string prefix = "/" + name + ":";
            foreach (string arg in args)
            {
                if (arg.StartsWith(prefix, StringComparison.OrdinalIgnoreCase))
                {
                    return arg.Substring(prefix.Length);
                }
            }
            return null;
        }
    }
}
