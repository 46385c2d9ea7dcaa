using System;
using System.ComponentModel.Design;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using ElvaRia.Library.Components;
using ElvaRia.Library.Components.Host;
using ElvaRia.Library.Components.Host.Controllers;
using ElvaRia.Upload.Components;
using Xunit;

namespace ElvaRia.Tests.LibraryHost
{
    /// <summary>A displayer that keeps every message it is given.</summary>
    internal class Messages : IDisplayer
    {
        public readonly System.Collections.Concurrent.ConcurrentQueue<string> All = new System.Collections.Concurrent.ConcurrentQueue<string>();
        public string Message { get { return All.LastOrDefault(); } set { All.Enqueue(value); } }
    }

    /// <summary>The host's scheduler and echo monitor.</summary>
    public class ServicesTests
    {
        private static bool WaitFor(Func<bool> condition)
        {
            for (int i = 0; i < 100 && !condition(); i++)
                Thread.Sleep(50);
            return condition();
        }

        [Fact]
        public void Scheduler_runs_tasks_on_time_until_changed_or_removed()
        {
            ILibraryScheduler scheduler = new LibraryTaskScheduler(null);
            int runs = 0;
            Guid id = scheduler.Add(state => { Interlocked.Increment(ref runs); throw new InvalidOperationException("bad " + state); }, "x", 0, 50);
            Assert.True(WaitFor(() => scheduler.GetTask(id).TotalRunCount >= 2));
            Assert.Equal("bad x", scheduler.GetTask(id).LastRunError);
            Assert.False(scheduler.TryToAdd(id, state => { }, null, 0, 50));

            scheduler.Change(id, Timeout.Infinite, Timeout.Infinite);
            Thread.Sleep(100);
            int stopped = runs;
            Thread.Sleep(200);
            Assert.Equal(stopped, runs);

            Guid later = Guid.NewGuid();
            Assert.True(scheduler.TryToAdd(later, state => Interlocked.Increment(ref runs), null, 60000, 0));
            Assert.Equal(0, scheduler.GetTask(later).TotalRunCount);
            scheduler.Remove(later);
            Assert.Null(scheduler.GetTask(later));
            Assert.Throws<Exception>(() => scheduler.Change(later, 0, 0));
        }

        [Fact]
        public void Echo_monitor_connects_at_each_interval_and_reports_unreachable_endpoints()
        {
            var messages = new Messages();
            var services = new ServiceContainer();
            services.AddService(typeof(IDisplayer), messages);
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            IEchoService echo = EchoServiceFactory.CreateSocketEchoService(services);
            Guid id = echo.Register(listener.LocalEndpoint, TimeSpan.FromMilliseconds(50));
            Assert.True(WaitFor(() => messages.All.Count(m => m.StartsWith("Echo to 127.0.0.1")) >= 2));
            echo.Unregister(id);
            Thread.Sleep(100);
            int count = messages.All.Count;
            Thread.Sleep(200);
            Assert.Equal(count, messages.All.Count);

            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            echo.Register(new IPEndPoint(IPAddress.Loopback, port), TimeSpan.FromMilliseconds(50));
            Assert.True(WaitFor(() => messages.All.Any(m => m.Contains("Unable connect to end point 127.0.0.1:" + port))));
            ((IDisposable)echo).Dispose();
        }
    }

    /// <summary>The host's log output as HostServiceProvider joins it (its one text log per process).</summary>
    [Collection(HostCollection.Name)]
    public class HostLogTests
    {
        private readonly HostFixture host;

        public HostLogTests(HostFixture host)
        {
            this.host = host;
        }

        [Fact]
        public void Log_messages_reach_every_displayer_and_the_text_log_file()
        {
            var service = (IDisplayerService)host.Services.GetService(typeof(IDisplayerService));
            var messages = new Messages();
            service.Add(messages);
            string text = "log " + Guid.NewGuid();
            ((IDisplayer)host.Services.GetService(typeof(IDisplayer))).Message = text;
            for (int i = 0; i < 100 && !messages.All.Contains(text); i++)
                Thread.Sleep(50);
            service.Remove(messages);

            string log = Path.Combine(ElvaRia.Upload.Components.Data.FilePathFinder.GetEntryDirPath(), "Logs", "ElvaRia.Library.Components.Host");
            Assert.Contains(Directory.GetFiles(log, "*.txt"), f => File.ReadAllText(f).Contains(text));
        }
    }
}
