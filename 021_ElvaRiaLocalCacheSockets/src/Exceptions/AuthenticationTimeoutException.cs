/*
 * Communication exception for an authentication result that did not arrive in time; one
 * constructor gives a generic message, the other names the elapsed seconds.
 */
namespace ElvaRia.LocalCache.Sockets.Exceptions
{
    public class AuthenticationTimeoutException : CommunicationException
    {
        public AuthenticationTimeoutException() : base("Timeout expired. The timeout period elapsed prior to getting back authentication result.")
        {
        }

        public AuthenticationTimeoutException(int seconds) : base($"Timeout expired. The {seconds} seconds timeout period elapsed prior to getting back authentication result.")
        {
        }
    }
}
