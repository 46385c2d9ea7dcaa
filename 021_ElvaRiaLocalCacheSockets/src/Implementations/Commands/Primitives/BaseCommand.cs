/*
 * Base for socket commands; GetData returns the context item "DataContext", which may be null.
 */
using CommandRouter.Commands;

namespace ElvaRia.LocalCache.Sockets.Implementations.Commands.Primitives
{
    public abstract class BaseCommand : Command
    {
        protected object GetData()
        {
            return this.Context.Items["DataContext"];
        }
    }
}
