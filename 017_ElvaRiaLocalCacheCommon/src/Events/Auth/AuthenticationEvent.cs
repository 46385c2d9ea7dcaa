/*
 * Base for authentication events, passing the given event ID to Event.
 */
using ElvaRia.Eventer;

namespace ElvaRia.LocalCache.Common.Events.Auth
{
    public abstract class AuthenticationEvent : Event
    {
        protected AuthenticationEvent(EventId eventId) : base(eventId)
        {
        }
    }
}
