using System;

namespace ElvaRia.LocalCache.Common.Auth
{
    /// <summary>
    /// No usable login: no tokens stored, or the auth server refused the code or refresh token.
    /// </summary>
    public class NoLoginException : Exception
    {
        public NoLoginException(string message, Exception innerException = null) : base(message, innerException)
        {
        }
    }
}
