/*
 * Picks the handler for an incoming socket message: the trimmed text is split on CRLF, the first
 * line is looked up in the command table, and the remaining lines are returned as extra values.
 */
using CommandRouter;
using CommandRouter.Routing;
using System;
using System.Linq;

namespace ElvaRia.LocalCache.Sockets.Implementations.Commands
{
    public class CommandSelector : ICommandSelector
    {
        public CommandRouter.CommandMethod SelectCommand(string str, ICommandTable commandTable, out object[] extra)
        {
            var lines = str?.Trim().Split(new[] { "\r\n" },StringSplitOptions.None);      // split by lines
            if(lines != null && lines.Any())
            {
                // For "authresult\r\nOk" the key is "authresult" and extra is ["Ok"]; null input
                // or an unknown name returns null with null extra.
                if(commandTable.TryGetValue(lines.FirstOrDefault(), out var commandMethod))
                {
                    extra = lines
                       .Skip(1)
                       .ToArray();
                    return commandMethod;
                }
            }
            extra = null;
            return null;
        }
    }
}
