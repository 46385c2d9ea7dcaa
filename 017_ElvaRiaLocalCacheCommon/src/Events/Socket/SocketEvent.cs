/*
 * Base for socket events, passing the given event ID to Event.
 */
using ElvaRia.Eventer;

namespace ElvaRia.LocalCache.Common.Events.Socket
{
    public abstract class SocketEvent : Event
    {
        protected SocketEvent(EventId eventId) : base(eventId)
        {
        }
    }
}
