using System;

namespace ElvaRia.LocalCache.Common.Updater.Exceptions
{
    public class UpdaterException : Exception
    {
        public UpdaterException(string message) : base(message)
        {
        }

        public UpdaterException(string message, Exception innerException) : base(message, innerException)
        {
        }
    }
}
