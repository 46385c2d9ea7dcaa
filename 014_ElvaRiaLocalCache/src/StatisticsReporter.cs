/*
 * Sends statistics JSON to the server through the message sender, but only after the application
 * state reports ready; before that, ReportAsync returns false without sending anything.
 * ReportInterval sets the reporting cadence at two minutes.
 */
using ElvaRia.LocalCache.ApiClient.Contracts;
using ElvaRia.LocalCache.Common.Application;
using ElvaRia.LocalCache.Sockets.Abstractions;
using ElvaRia.LocalCache.Statistics.Abstractions;
using Microsoft.Extensions.Logging;
using System;
using System.Threading.Tasks;

namespace ElvaRia.LocalCache
{
    public class StatisticsReporter : IStatisticsReporter
    {
        private readonly IServerMessageSender _serverMessageSender;
        private readonly IApplicationState _applicationState;
        private readonly ILogger<StatisticsReporter> _logger;

        public StatisticsReporter(IServerMessageSender serverMessageSender, IApplicationState applicationState, ILogger<StatisticsReporter> logger)
        {
            _serverMessageSender = serverMessageSender;
            _applicationState = applicationState;
            _logger = logger;
        }

        public Task<bool> ReportAsync(string json)
        {
            // A false result marks a skipped report; otherwise the caller gets the sender's own
            // result.
            if(!_applicationState.IsReady)
            {
                return Task.FromResult(false);
            }
            _logger.LogDebug("Sending stats...");
            return _serverMessageSender.SendStatistics(json);
        }

        public TimeSpan ReportInterval => TimeSpan.FromMinutes(2);
    }
}
