/*
 * Health problems as bit flags; several can be set together, and NoError, zero, means none.
 */
using System;

namespace ElvaRia.Upload.Components.Models {
    [Flags]
    public enum LibraryServiceHealthStatus {
        NoError = 0,
        BinaryPathPermissionError = 1,
        LocalCachePathPermissionError = 2,
        DatabasePathPermissionError = 4,
        InternetConnectivityError = 8,
        HomeServiceError = 16,
        MediastoreServiceError = 32,
        OnlineCommonServiceError = 64
    }
}
