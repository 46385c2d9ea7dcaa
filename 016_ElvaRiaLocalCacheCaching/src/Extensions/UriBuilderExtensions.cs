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
            // Removal by key ignores case in the collection this returns.
            var nameValueCollection = HttpUtility.ParseQueryString(uriBuilder.Query);

            foreach (var key in keys)
            {
                nameValueCollection.Remove(key);
            }

            // Removing every key renders an empty string, which leaves no query.
            uriBuilder.Query = RenderQuery(nameValueCollection);
        }

        private static string RenderQuery(NameValueCollection parameters)
        {
            var buffer = new StringBuilder();

            // Items are joined with "&" in their parsed order, with none after the last.
            for (var i = 0; i < parameters.Count; i++)
            {
                var key = parameters.Keys[i];
                buffer.Append(key + "=" + parameters[key]);
                if (i < parameters.Count - 1)
                {
                    buffer.Append("&");
                }
            }

            return buffer.ToString();
        }
    }
}
