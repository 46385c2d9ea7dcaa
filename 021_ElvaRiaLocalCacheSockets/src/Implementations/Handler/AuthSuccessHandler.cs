/*
 * Reacts to a successful authentication event by asking the communication service to reconnect,
 * but only while the application state reports it is enabled; otherwise it logs at debug level and
 * finishes without reconnecting.
 */
using System.Threading.Tasks;

using ElvaRia.LocalCache.Common.Application;
using ElvaRia.LocalCache.Common.Events.Auth;
using ElvaRia.LocalCache.Sockets.Abstractions;

using Microsoft.Extensions.Logging;

using ElvaRia.Eventer.Handler;

namespace ElvaRia.LocalCache.Sockets.Implementations.Handler
{
    public class AuthSuccessHandler : IEventHandler<AuthenticationSuccessEvent>
    {
        readonly ICommunicationService _socketService;
        readonly IApplicationState _applicationState;
        readonly ILogger<AuthSuccessHandler> _logger;

        public AuthSuccessHandler(
            ICommunicationService socketService,
            IApplicationState applicationState,
            ILogger<AuthSuccessHandler> logger)
        {
            _socketService = socketService;
            _applicationState = applicationState;
            _logger = logger;
        }

        public Task HandleEventAsync(AuthenticationSuccessEvent evt)
        {
            if (!_applicationState.IsEnabled)
            {
                _logger.LogDebug("Application is not enabled. Skipping reconnect");
                return Task.CompletedTask;
            }

            // The reconnect task is returned rather than awaited, so whoever awaits this handler
            // waits on the reconnect and sees any failure it raises.
            return _socketService.Reconnect();
        }
    }
}
