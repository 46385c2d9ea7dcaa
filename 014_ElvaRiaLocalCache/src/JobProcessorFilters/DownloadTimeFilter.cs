/*
 * Background-process filter that limits jobs to a daily download window, taken from the
 * DownloadStartTime and DownloadEndTime user settings. If either value is missing or fails to
 * parse, the limit is dropped and jobs run. Values use the TimeSpan "c" format, such as 22:00:00,
 * and are compared with local time using exclusive bounds.
 */
using System;
using System.Globalization;
using ElvaRia.LocalCache.Common.Config.User;
using ElvaRia.LocalCache.JobProcessing.Processes;
using Microsoft.Extensions.Logging;

namespace ElvaRia.LocalCache.JobProcessorFilters
{
    public class DownloadTimeFilter : IBackgroundProcessFilter
    {
        private readonly IUserConfiguration _userConfiguration;
        private readonly ILogger<DownloadTimeFilter> _logger;

        public DownloadTimeFilter(IUserConfiguration userConfiguration, ILogger<DownloadTimeFilter> logger)
        {
            _userConfiguration = userConfiguration;
            _logger = logger;
        }

        public bool ShouldRun()
        {
            if (!_userConfiguration.TryGet("DownloadStartTime", out string rawStart))
            {
                _logger.LogDebug("DownloadStartTime is not set");
                return true;
            }

            if (!_userConfiguration.TryGet("DownloadEndTime", out string rawEnd))
            {
                _logger.LogDebug("DownloadEndTime is not set");
                return true;
            }

            if (!TimeSpan.TryParseExact(rawStart, "c", CultureInfo.InvariantCulture, out var start))
            {
                _logger.LogWarning("Failed to parse DownloadStartTime");
                return true;
            }

            if (!TimeSpan.TryParseExact(rawEnd, "c", CultureInfo.InvariantCulture, out var stop))
            {
                _logger.LogWarning("Failed to parse DownloadEndTime");
                return true;
            }

            var now = DateTimeOffset.Now;
            var startTime = now.Date.Add(start);
            var stopTime = now.Date.Add(stop);

            // An end at or before the start means the window crosses midnight. With 22:00–06:00,
            // at 02:00 the start moves back to yesterday 22:00, so the check is true. At 23:00 the
            // end moves to tomorrow 06:00, also true. At 12:00 the window is today 22:00 to
            // tomorrow 06:00, so the check is false. Equal times give a 24-hour window.
            if (stop <= start)
            {
                if (now.TimeOfDay < stop)
                {
                    startTime = startTime.AddDays(-1d);
                }
                else
                {
                    stopTime = stopTime.AddDays(1d);
                }
            }

            return now > startTime && now < stopTime;
        }
    }
}
