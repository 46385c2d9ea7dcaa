/*
 * Removes named parameters from a URI builder's query by parsing it into a NameValueCollection,
 * deleting the keys and writing the rest back through RenderQuery and Escape.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Text;
using System.Web;

namespace ElvaRia.LocalCache.Caching.Extensions
{
    public static class UriBuilderExtensions
    {
        public static void RemoveQueryItems(this UriBuilder uriBuilder, IList<string> keys)
        {
            // Parsing decodes names and values, so "b=x%26y" yields the value "x&y", which
            // RenderQuery must escape again.
            var nameValueCollection = HttpUtility.ParseQueryString(uriBuilder.Query);

            foreach (var key in keys)
            {
                // Remove drops every value stored under the key and ignores a key that is absent.
                nameValueCollection.Remove(key);
            }

            uriBuilder.Query = RenderQuery(nameValueCollection);
        }

        private static string RenderQuery(NameValueCollection parameters)
        {
            var buffer = new StringBuilder();

            for (var i = 0; i < parameters.Count; i++)
            {
                var key = parameters.Keys[i];
                // A null key marks an item written without "="; a repeated key gives one pair per
                // value, as in "t=1&t=2".
                buffer.Append(string.Join("&", parameters.GetValues(i).Select(value => key == null ? Escape(value) : Escape(key) + "=" + Escape(value))));
                if (i < parameters.Count - 1)
                {
                    buffer.Append("&");
                }
            }

            return buffer.ToString();
        }

        // Only the characters that would change how the query is read are escaped again, so the
        // rest of the address keeps the text it had.
        private static string Escape(string text)
        {
            return text.Replace("%", "%25").Replace("&", "%26").Replace("#", "%23").Replace("+", "%2B");
        }
    }
}
