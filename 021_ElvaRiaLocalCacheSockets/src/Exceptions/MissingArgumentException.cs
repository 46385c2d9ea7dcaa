/*
 * Communication exception for a command lacking arguments; each constructor adds detail, from a
 * fixed message to the command name and then the count of missing arguments.
 */
namespace ElvaRia.LocalCache.Sockets.Exceptions
{
    public class MissingArgumentException : CommunicationException
    {
        public MissingArgumentException() : base("Command is missing argument.") { }

        public MissingArgumentException(string command) : base($"Command '{command}' is missing argument.") { }

        public MissingArgumentException(string command, int missingCount) : base($"Command '{command}' is missing {missingCount} argument(s).") { }
    }
}
