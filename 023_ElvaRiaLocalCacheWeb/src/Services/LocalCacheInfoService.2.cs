/*
 * Gathers the facts shown on the info page: the version and session id, the log directory and the
 * current local IP address. They are grouped under the headings Application, Paths and Network, in
 * that order. Each value is read from the injected services on every call, so the page shows the
 * current address after a network change.
 */
using System.Threading.Tasks;
using System.Collections.Generic;
using ElvaRia.LocalCache.Common.Application;
using ElvaRia.LocalCache.Common.Config.Application;
using ElvaRia.LocalCache.Common.Networking;
using ElvaRia.LocalCache.Web.Models;

namespace ElvaRia.LocalCache.Web.Services
{
    public class LocalCacheInfoService : ILocalCacheInfoService
    {
        private readonly INetworkingService _networkingService;
        private readonly IApplicationPaths _paths;
        private readonly IApplicationState _state;

        public LocalCacheInfoService(
            INetworkingService networkingService,
            IApplicationPaths paths,
            IApplicationState state
            )
        {
            _networkingService = networkingService;
            _paths = paths;
            _state = state;
        }

        public Task<ICollection<LocalCacheInfoGroup>> GetInfoAsync()
        {
            // All the data is available synchronously, so the list is wrapped in a completed task
            // instead of doing any asynchronous work.
            return Task.FromResult<ICollection<LocalCacheInfoGroup>>(new List<LocalCacheInfoGroup>
            {
                new LocalCacheInfoGroup("Application")
                {
                    // Rows are assigned through Content because the group constructor only takes
                    // the heading.
                    Content = new List<LocalCacheInfoItem>
                    {
                        new LocalCacheInfoItem("Version", _state.VersionLabel),
                        new LocalCacheInfoItem("Session", _state.ApplicationLifetimeId),
                    }
                },
                new LocalCacheInfoGroup("Paths")
                {
                    Content = new List<LocalCacheInfoItem>
                    {
                        new LocalCacheInfoItem("Log Path", _paths.Logs)
                    }
                },
                new LocalCacheInfoGroup("Network")
                {
                    Content = new List<LocalCacheInfoItem>
                    {
                        new LocalCacheInfoItem("Local IP Address", _networkingService.CurrentIpAddress.ToString())
                    }
                }
            });
        }
    }
}
