/*
 * Contract for publishing an Event, either without awaiting it or as an awaitable Task.
 */
using ElvaRia.Eventer;
using System.Threading.Tasks;

namespace ElvaRia.LocalCache.Common.Events
{
    public interface IEventService
    {
        void FireAndForget(Event evt);
        Task RaiseEventAsync(Event evt);
    }
}
