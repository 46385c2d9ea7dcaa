/*
 * Paces callers to at most MaxBytesPerSecond. It adds each request's bytes to a running total
 * since the last reset and returns a delay equal to how far that total is ahead of the elapsed
 * time. Delays above 30 seconds are capped and logged. A limit of zero or less disables
 * throttling. Changing the limit restarts both the byte count and the stopwatch.
 */
using System;
using System.Diagnostics;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.Extensions.Logging;

namespace ElvaRia.LocalCache.Caching.Utils
{
    public class Throttler : IThrottler
    {
        private readonly TimeSpan _maxSleepTime = TimeSpan.FromSeconds(30);
        private readonly ILogger<Throttler> _logger;

        public long MaxBytesPerSecond { get; private set; }

        public Throttler(long maxBytesPerSecond, ILogger<Throttler> logger)
        {
            _logger = logger;
            // MaxBytesPerSecond starts at 0, so a limit of 0 returns early and never starts the
            // stopwatch. Enabled stays false, so ThrottleAsync never reads it.
            SetLimit(maxBytesPerSecond);
        }
        
        private long _processed = 0;
        private Stopwatch _stopwatch;
        private readonly object _resetLock = new object();

        public Task ThrottleAsync(int bytes, CancellationToken cancellationToken)
        {
            if (!Enabled)
            {
                return Task.CompletedTask;
            }

            // overflow prevention
            if (long.MaxValue - _processed < bytes)
            {
                // Resets when adding bytes would push the total past long.MaxValue.
                Reset();
            }
            
            var total = Interlocked.Add(ref _processed, bytes);
            var elapsed = _stopwatch.Elapsed;
            // The time the total should have taken, minus the time actually elapsed: at 1,000,000
            // B/s, 3,000,000 bytes after 2 seconds gives a 1-second sleep.
            var sleepTime = TimeSpan.FromSeconds(total / (double)MaxBytesPerSecond) - elapsed;

            if (sleepTime <= TimeSpan.Zero)
            {
                return Task.CompletedTask;
            }

            if (sleepTime <= _maxSleepTime)
            {
                return Task.Delay(sleepTime, cancellationToken);
            }

            _logger.LogWarning("Sleeping too long {Time}. Using max sleep time {MaxSleepTime}", sleepTime, _maxSleepTime);
            return Task.Delay(_maxSleepTime, cancellationToken);
        }

        public bool Enabled => MaxBytesPerSecond > 0;

        public void SetLimit(long maxBytesPerSecond)
        {
            // An unchanged limit keeps the current count and timing.
            if (maxBytesPerSecond == MaxBytesPerSecond)
            {
                return;
            }
            
            _logger.LogInformation("Setting throttler to {BytesPerSecond}B/s", maxBytesPerSecond);
            MaxBytesPerSecond = maxBytesPerSecond;
            Reset();
        }

        public void Reset()
        {
            lock (_resetLock)
            {
                _logger.LogDebug("Resetting throttler");
                _processed = 0;
                _stopwatch = Stopwatch.StartNew();
            }
        }
    }
}
