/*
 * Removes named keys from a UriBuilder's query. It parses the query into a name-value collection,
 * deletes the keys, and renders the rest back as a URL-encoded query string.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Collections.Specialized;
using System.Web;

namespace ElvaRia.Upload.Components.Extensions
{
    public static class UriBuilderExtensions
    {
        public static void RemoveQueryItems(this UriBuilder uriBuilder, IList<string> keys)
        {
            var queryParameters = HttpUtility.ParseQueryString(uriBuilder.Query);

            foreach (var key in keys)
            {
                // Removing a key that is not present does nothing.
                queryParameters.Remove(key);
            }

            // The rendered string carries no leading "?"; an empty collection sets an empty query.
            uriBuilder.Query = RenderQuery(queryParameters);
        }

        private static string RenderQuery(NameValueCollection parameters)
        {
            var buffer = new StringBuilder();
            for (int i = 0; i < parameters.Count; i++)
            {
                // A key repeated in the query comes back as one pair whose value is its values
                // joined by commas.
                var key = parameters.Keys[i];
                // Parsed keys and values are decoded, so encode them again
                buffer.Append(HttpUtility.UrlEncode(key) + "=" + HttpUtility.UrlEncode(parameters[key]));

                if (i < parameters.Count - 1)
                {
                    buffer.Append("&");
                }
            }

            return buffer.ToString();
        }
    }
}
