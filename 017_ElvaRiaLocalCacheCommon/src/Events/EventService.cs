using System;
using System.Threading.Tasks;
using ElvaRia.Eventer;
using ElvaRia.Eventer.Handler;
using Microsoft.Extensions.Logging;

namespace ElvaRia.LocalCache.Common.Events
{
    /// <summary>
    /// Publishes events to the handlers found by ElvaRia.Eventer's registry.
    /// </summary>
    public class EventService : IEventService
    {
        private readonly IServiceProvider _services;
        private readonly EventHandlerRegistry _registry;
        private readonly ILogger<EventService> _logger;

        public EventService(IServiceProvider services, EventHandlerRegistry registry, ILogger<EventService> logger)
        {
            _services = services;
            _registry = registry;
            _logger = logger;
        }

        public void FireAndForget(Event evt)
        {
            Task.Run(() => RaiseEventAsync(evt)).ContinueWith(
                t => _logger.LogError(t.Exception, "Event {EventId} handler failed", evt.EventId),
                TaskContinuationOptions.OnlyOnFaulted);
        }

        public Task RaiseEventAsync(Event evt)
        {
            return _registry.PublishAsync(_services, evt);
        }
    }
}
