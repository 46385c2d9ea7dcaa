/*
 * Event arguments that carry a socket idle state, set once in the constructor and exposed
 * read-only to handlers.
 */
using System;
using ElvaRia.LocalCache.Sockets.Models.Enums;

namespace ElvaRia.LocalCache.Sockets.Models.EventArguments
{
    public class IdleStateEventArgs : EventArgs
    {
        public SocketIdleState State { get; }

        public IdleStateEventArgs(SocketIdleState state)
        {
            State = state;
        }
    }
}
