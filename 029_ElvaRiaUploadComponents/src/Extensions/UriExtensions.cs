/*
 * Returns a Uri without the given query keys, or the same Uri when there is no query or no key to
 * remove.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ElvaRia.Upload.Components.Extensions
{
    public static class UriExtensions
    {
        public static Uri DropQueryItems(this Uri uri, IList<string> keys)
        {
            // A bare "?" has length 1, so it counts as empty too.
            if (String.IsNullOrWhiteSpace(uri.Query) || uri.Query.Length == 1)
            {
                return uri; // Empty Query String
            }

            if (keys == null || !keys.Any())
            {
                return uri;
            }

            // The input Uri is left unchanged; a new one is built from the edited copy.
            var uriBuilder = new UriBuilder(uri);
            uriBuilder.RemoveQueryItems(keys);

            return uriBuilder.Uri;
        }
    }
}
