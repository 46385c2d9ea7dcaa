/*
 * Converts between query-style key/value text and dictionaries for a WinForms browser, and sets
 * the urlmon session user agent. GetResultUrl escapes the name and value of each input element in
 * an HtmlDocument and joins them as name=value pairs with '&'. GetKeys splits that same shape back
 * into an unescaped dictionary.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using ElvaRia.Exchange.Client.Component;
using System.Windows.Forms;

namespace ElvaRia.Exchange.Client.Component
{
    public class WebBrowserHelper
    {
        [DllImport("urlmon.dll", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
        private static extern int UrlMkSetSessionOption(int dwOption, string pBuffer, int dwBufferLength, int dwReserved);

        private const int URLMON_OPTION_USERAGENT = 0x10000001;

        public static IDictionary<string, string> GetKeys(string resultUrl)
        {
            string[] tokens;
            // '#' is checked before '?': "a?x=1#b=2" yields tokens[1] "b=2", and only tokens[1] is
            // read.
            if (resultUrl.Contains("#"))
            {
                tokens = resultUrl.Split('#');
            }
            else if (resultUrl.Contains("?"))
            {
                tokens = resultUrl.Split('?');
            }
            else
            {
                // With no separator, the whole string is parsed as pairs, e.g. "a=1&b=2".
                tokens = new string[] { "", resultUrl }; // Off-set by one.
            }
            // Build dictionary.
            var keyValuePairs = tokens[1].Split('&');
            var returnUrls = new Dictionary<string, string>();
            foreach (var parameter in keyValuePairs.Select(param => param.Split('=')))
            {
                // Each pair needs exactly one '=': "a" or "a=b=c" throws, and so does empty text
                // after the separator. Add also throws on a duplicate key.
                if (parameter.Length != 2)
                {
                    throw new InvalidOperationException("Malformed callback URL.");
                }
                returnUrls.Add(Uri.UnescapeDataString(parameter[0]), Uri.UnescapeDataString(parameter[1]));
            }
            return returnUrls;
        }

        public static string GetResultUrl(HtmlDocument htmlDoc)
        {
            return string.Join(
                "&",
                htmlDoc.GetElementsByTagName("input")
                .Cast<HtmlElement>()
                .Select(
                    input => Uri.EscapeDataString(input.GetAttribute("name")) + "=" + Uri.EscapeDataString(input.GetAttribute("value")))
            );
        }

        public static void ChangeUserAgent(string agent)
        {
            // Applies process-wide through urlmon's session options, not to one WebBrowser
            // instance.
            UrlMkSetSessionOption(URLMON_OPTION_USERAGENT, agent, agent.Length, 0);
        }
    }
}
