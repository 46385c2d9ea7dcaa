/*
 * Collects version, session id, log path and local IP address from four injected services into
 * three fixed groups: Application, Paths and Network. The work is synchronous, so GetInfoAsync
 * returns an already completed task. Each call reads the sources afresh and builds a new list.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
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
        private readonly IApplicationInformation _information;

        public LocalCacheInfoService(INetworkingService networkingService, IApplicationPaths paths,
            IApplicationState state, IApplicationInformation information)
        {
            _networkingService = networkingService;
            _paths = paths;
            _state = state;
            _information = information;
        }

        /// <summary>
        /// If CurrentIpAddress is null, the ToString call on it throws.
        /// </summary>
        public Task<ICollection<LocalCacheInfoGroup>> GetInfoAsync()
        {
            // The explicit ICollection type argument is needed here; without it, inference would
            // give a Task of List, which does not convert to the declared return type.
            return Task.FromResult<ICollection<LocalCacheInfoGroup>>(new List<LocalCacheInfoGroup>
            {
                new LocalCacheInfoGroup("Application")
                {
                    // Items serialize in list order, so Version comes before Session.
                    Content = new List<LocalCacheInfoItem>
                    {
                        new LocalCacheInfoItem("Version", _information.Version),
                        new LocalCacheInfoItem("Session", _state.ApplicationLifetimeId)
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
