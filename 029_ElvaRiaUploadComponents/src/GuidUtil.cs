/*
 * Parses a string into a Guid without throwing. Null or empty input, and any text the Guid
 * constructor rejects, return false with Guid.Empty as the out value.
 */
using System;

namespace ElvaRia.Upload.Components {
    using ElvaRiaPackageUtil.Log;

    public static class GuidUtil {
        public static bool TryParse(string guidStr, out Guid guid) {
            guid = new Guid();
            if (string.IsNullOrEmpty(guidStr)) {
                return false;
            }
            try {
                guid = new Guid(guidStr);
                return true;
            }
            catch  {
                return false;
            }
        }
    }
}
