// Stand-in for the ScheduleTimer.dll library (namespace Schedule) that is not served: the members 001's
// ScheduleEventWrapper uses, on a real System.Threading.Timer. A job runs its method when its scheduled item's
// next run time comes; a single event runs once, a daily event every day at its time of day.
using System;
using System.Collections.Generic;
using System.Threading;

namespace Schedule
{
    public enum EventTimeBase { BySecond = 1, ByMinute, Hourly, Daily, Weekly, Monthly }

    /// <summary>A schedule: the first run time after (or at, when includeStartTime) the given time.</summary>
    public interface IScheduledItem
    {
        DateTime NextRunTime(DateTime time, bool includeStartTime);
    }

    /// <summary>Runs once at the given time.</summary>
    public class SingleEvent : IScheduledItem
    {
        private readonly DateTime eventTime;
        public SingleEvent(DateTime eventTime) { this.eventTime = eventTime; }

        public DateTime NextRunTime(DateTime time, bool includeStartTime)
        {
            bool due = includeStartTime ? eventTime >= time : eventTime > time;
            return due ? eventTime : DateTime.MaxValue;
        }
    }

    /// <summary>Runs at the offset within each period of the base (only Daily, BySecond, ByMinute and Hourly).</summary>
    public class ScheduledTime : IScheduledItem
    {
        private readonly EventTimeBase timeBase;
        private readonly TimeSpan offset;
        public ScheduledTime(EventTimeBase timeBase, TimeSpan offset) { this.timeBase = timeBase; this.offset = offset; }

        public DateTime NextRunTime(DateTime time, bool includeStartTime)
        {
            DateTime periodStart;
            TimeSpan period;
            switch (timeBase)
            {
                case EventTimeBase.BySecond: periodStart = time.Date.Add(new TimeSpan(time.Hour, time.Minute, time.Second)); period = TimeSpan.FromSeconds(1); break;
                case EventTimeBase.ByMinute: periodStart = time.Date.Add(new TimeSpan(time.Hour, time.Minute, 0)); period = TimeSpan.FromMinutes(1); break;
                case EventTimeBase.Hourly: periodStart = time.Date.AddHours(time.Hour); period = TimeSpan.FromHours(1); break;
                case EventTimeBase.Daily: periodStart = time.Date; period = TimeSpan.FromDays(1); break;
                default: throw new NotSupportedException("Unsupported event time base: " + timeBase);
            }
            DateTime next = periodStart.Add(offset);
            while (includeStartTime ? next < time : next <= time) next = next.Add(period);
            return next;
        }
    }

    /// <summary>A delegate and the arguments it is called with.</summary>
    public class DelegateMethodCall
    {
        private readonly Delegate method;
        private readonly object[] args;
        public DelegateMethodCall(Delegate method, params object[] args) { this.method = method; this.args = args; }
        public object Execute() { return method.DynamicInvoke(args); }
    }

    /// <summary>A schedule and the call made at each of its run times.</summary>
    public class TimerJob
    {
        public TimerJob(IScheduledItem schedule, DelegateMethodCall method) { Schedule = schedule; Method = method; }
        public IScheduledItem Schedule { get; }
        public DelegateMethodCall Method { get; }
        public bool Enabled { get; set; } = true;
        internal DateTime LastRun = DateTime.MinValue;
    }

    /// <summary>Runs its jobs at their schedules' times while started.</summary>
    public class ScheduleTimer : IDisposable
    {
        private readonly List<TimerJob> jobs = new List<TimerJob>();
        private readonly object sync = new object();
        private Timer timer;
        private bool started;

        public void AddJob(TimerJob job) { lock (sync) { jobs.Add(job); if (started) Reschedule(); } }
        public void ClearJobs() { lock (sync) { jobs.Clear(); if (started) Reschedule(); } }

        public void Start()
        {
            lock (sync)
            {
                started = true;
                DateTime now = DateTime.Now;
                foreach (var job in jobs) job.LastRun = now;
                Reschedule();
            }
        }

        public void Stop()
        {
            lock (sync)
            {
                started = false;
                timer?.Dispose();
                timer = null;
            }
        }

        public void Dispose() { Stop(); }

        private void Reschedule()
        {
            timer?.Dispose();
            timer = null;
            DateTime next = DateTime.MaxValue;
            foreach (var job in jobs)
            {
                if (!job.Enabled) continue;
                DateTime t = job.Schedule.NextRunTime(job.LastRun, true);
                if (t < next) next = t;
            }
            if (next == DateTime.MaxValue) return;
            double ms = Math.Max(0, (next - DateTime.Now).TotalMilliseconds);
            if (ms > int.MaxValue - 1) ms = int.MaxValue - 1;
            timer = new Timer(OnTimer, null, (long)ms, Timeout.Infinite);
        }

        private void OnTimer(object state)
        {
            var due = new List<TimerJob>();
            lock (sync)
            {
                if (!started) return;
                DateTime now = DateTime.Now;
                foreach (var job in jobs)
                {
                    if (!job.Enabled) continue;
                    DateTime t = job.Schedule.NextRunTime(job.LastRun, true);
                    if (t <= now)
                    {
                        due.Add(job);
                        job.LastRun = t.AddTicks(1);
                    }
                }
                Reschedule();
            }
            foreach (var job in due)
            {
                try { job.Method.Execute(); }
                catch (Exception ex) { System.Diagnostics.Trace.WriteLine("ScheduleTimer job failed: " + ex); }
            }
        }
    }
}
