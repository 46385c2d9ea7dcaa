using System;

namespace ElvaRia.LocalCache.Sockets.Exceptions
{
    /// <summary>
    /// Base of the errors of the command channel.
    /// </summary>
    public class CommunicationException : Exception
    {
        public CommunicationException(string message) : base(message)
        {
        }
    }
}
