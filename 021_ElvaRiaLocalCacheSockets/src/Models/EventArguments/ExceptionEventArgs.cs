/*
 * Event arguments that carry one exception, fixed at construction and exposed read-only.
 */
using System;

namespace ElvaRia.LocalCache.Sockets.Models.EventArguments
{
    public class ExceptionEventArgs : EventArgs
    {
        public Exception Error { get; }

        public ExceptionEventArgs(Exception e)
        {
            Error = e;
        }
    }
}
