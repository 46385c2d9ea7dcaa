/*
 * Login exception with a fixed message for a failed token refresh, wrapping the underlying cause.
 */
using System;

namespace ElvaRia.LocalCache.Common.Auth
{
    public class RefreshTokenException : NoLoginException
    {
        public RefreshTokenException(Exception innerException) : base("Could not refresh token", innerException)
        {
        }
    }
}
