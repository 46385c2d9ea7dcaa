/*
 * Formats a Guid as 32 upper-case hex digits with the hyphens removed.
 */
using System;

namespace ElvaRia.Upload.Components {
    public static class GuidExtension {
        public static string ToUpper(this Guid guid) {
            return guid.ToString().Replace("-", "").ToUpper();
        }
    }
}
