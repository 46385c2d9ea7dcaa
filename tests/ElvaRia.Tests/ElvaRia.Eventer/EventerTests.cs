using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using ElvaRia.Eventer;
using ElvaRia.Eventer.DependencyInjection;
using ElvaRia.Eventer.Handler;
using Microsoft.Extensions.DependencyInjection;
using Xunit;

namespace ElvaRia.Tests.SharedLibraries
{
    public class EventerTests
    {
        public abstract class TestFileEvent : Event
        {
            protected TestFileEvent(EventId id) : base(id) { }
        }

        public class TestFileDeleted : TestFileEvent
        {
            public TestFileDeleted() : base(new EventId(201)) { }
        }

        public class TestOtherEvent : Event
        {
            public TestOtherEvent() : base(new EventId(999)) { }
        }

        public class Journal
        {
            public readonly List<string> Entries = new List<string>();
        }

        /// <summary>Found by scanning only; created with its constructor's services.</summary>
        public class FileEventLogger : IEventHandler<TestFileEvent>
        {
            readonly Journal _journal;
            public FileEventLogger(Journal journal) { _journal = journal; }
            public Task HandleEventAsync(TestFileEvent evt)
            {
                lock (_journal) _journal.Entries.Add("logger " + evt.EventId.Id);
                return Task.FromResult(0);
            }
        }

        /// <summary>Registered in the container too, as the host does with its singletons.</summary>
        public class DeleteHandler : IEventHandler<TestFileDeleted>
        {
            public int Calls;
            public Task HandleEventAsync(TestFileDeleted evt) { Calls++; return Task.FromResult(0); }
        }

        /// <summary>The host's EventService in small: raises events through the registry.</summary>
        class TestEventService
        {
            readonly IServiceProvider _services;
            public TestEventService(IServiceProvider services) { _services = services; }
            public Task RaiseEventAsync(Event evt) { return _services.GetRequiredService<EventHandlerRegistry>().PublishAsync(_services, evt); }
        }

        [Fact]
        public async Task ScannedHandlers_ReceiveTheirEvents()
        {
            var deleteHandler = new DeleteHandler();
            IServiceProvider services = new ServiceCollection()
                .AddEventer()
                .AddSingleton<Journal>()
                .AddSingleton<IEventHandler<TestFileDeleted>>(deleteHandler)
                .BuildServiceProvider();
            services.ScanForHandlers(typeof(EventerTests).Assembly);
            var registry = services.GetRequiredService<EventHandlerRegistry>();

            Assert.Contains(typeof(FileEventLogger), registry.GetHandlerTypes(typeof(TestFileDeleted)));
            Assert.Empty(registry.GetHandlerTypes(typeof(TestOtherEvent)));

            await new TestEventService(services).RaiseEventAsync(new TestFileDeleted());

            Assert.Equal(new[] { "logger 201" }, services.GetRequiredService<Journal>().Entries);
            Assert.Equal(1, deleteHandler.Calls);
        }

        [Fact]
        public void ScanForHandlers_NeedsAddEventer()
        {
            IServiceProvider services = new ServiceCollection().BuildServiceProvider();
            Assert.Throws<InvalidOperationException>(() => services.ScanForHandlers(typeof(EventerTests).Assembly));
        }
    }
}
