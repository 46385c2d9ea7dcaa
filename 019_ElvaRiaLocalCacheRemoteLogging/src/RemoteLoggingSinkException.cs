/*
 * Exception thrown by the remote logging sink when it cannot convert a log value.
 */
using ElvaRia.LocalCache.Common.Exceptions;

namespace ElvaRia.LocalCache.RemoteLogging
{
    public class RemoteLoggingSinkException : LocalCacheException
    {
        public RemoteLoggingSinkException(string message) : base(message)
        {
        }
    }
}
