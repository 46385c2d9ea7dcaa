/*
 * Communication exception for an unsupported command, with an optional command name appended to
 * its fixed message.
 */
namespace ElvaRia.LocalCache.Sockets.Exceptions
{
    public class InvalidCommandException : CommunicationException
    {
        public InvalidCommandException() : base("This command is not supported.")
        {
        }

        public InvalidCommandException(string command) : base($"This command is not supported. Command name: {command}")
        {
        }
    }
}
