using System.Linq;

namespace ElvaRia.LocalCache.Sockets.Utils
{
    /// <summary>
    /// A communication command formatter
    /// </summary>
    public static class CommandFormatter
    {
        /// <summary>
        /// Formats the specified command with parameters
        /// </summary>
        public static string Format(string command, params object[] values)
        {
            // Each value is turned into text with its ToString and joined by CRLF, so a value that
            // itself contains CRLF splits into extra fields on the receiving side.
            var parameters = string.Join("\r\n", values);
            return command + "\r\n" + parameters;
        }

        /// <summary>
        /// Extracts the command and it's message for the specified data
        /// </summary>
        public static string[] Extract(string data)
        {
            // Trim removes surrounding whitespace first, so blank fields at either end are
            // dropped; Split never returns an empty array, so null comes only from null input.
            var values = data?.Trim().Split(new[] {"\r\n"}, System.StringSplitOptions.None);
            if (values != null && values.Any())
            {
                return values;
            }
            return null;
        }
    }
}
