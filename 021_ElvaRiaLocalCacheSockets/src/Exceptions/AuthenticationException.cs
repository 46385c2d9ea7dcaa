/*
 * Thrown when sending the authenticate command fails, with a fixed message.
 */
namespace ElvaRia.LocalCache.Sockets.Exceptions
{
    public class AuthenticationException : CommunicationException
    {
        public AuthenticationException() : base("Failed to send authenticate command.")
        {
        }
    }
}
