/*
 * Returns the same Uri untouched when its query is empty or only "?", or when no keys are given;
 * otherwise it rebuilds the Uri through UriBuilder without those parameters.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ElvaRia.LocalCache.Caching.Extensions
{
    public static class UriExtensions
    {
        public static Uri DropQueryItems(this Uri uri, IList<string> keys)
        {
            if (string.IsNullOrWhiteSpace(uri.Query) || uri.Query.Length == 1)
            {
                return uri;
            }

            if (keys == null || !keys.Any())
            {
                return uri;
            }

            var ub = new UriBuilder(uri);
            ub.RemoveQueryItems(keys);

            return ub.Uri;
        }
    }
}
