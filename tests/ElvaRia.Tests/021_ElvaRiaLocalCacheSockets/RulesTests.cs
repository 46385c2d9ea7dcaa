using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using CommandRouter;
using CommandRouter.Routing;
using ElvaRia.LocalCache.Common.Config.Application;
using ElvaRia.LocalCache.Sockets.Abstractions.MessageQueue;
using ElvaRia.LocalCache.Sockets.Implementations.Commands;
using ElvaRia.LocalCache.Sockets.Models.Enums;
using ElvaRia.LocalCache.Sockets.Utils;
using Microsoft.Extensions.DependencyInjection;
using Xunit;

namespace ElvaRia.Tests.LocalCacheSockets
{
    public class RulesTests
    {
        [Fact]
        public void CommandsAreFormattedAndSplitByLines()
        {
            Assert.Equal("setip\r\nr1\r\n10.0.0.1\r\n80", CommandFormatter.Format("setip", "r1", "10.0.0.1", 80));
            Assert.Equal(new[] { "ping" }, CommandFormatter.Extract(" ping\r\n"));
            Assert.Null(CommandFormatter.Extract(null));

            using (var host = new SocketsHost())
            {
                var table = host.Services.GetRequiredService<ICommandTable>();
                var selector = host.Services.GetRequiredService<ICommandSelector>();
                var method = selector.SelectCommand("setipresult\r\nr1\r\nOk\r\n", table, out var extra);
                Assert.Equal("SetIpResult", method.Method.Name);
                Assert.Equal(new object[] { "r1", "Ok" }, extra);
                Assert.Null(selector.SelectCommand("setipresult r1 Ok", table, out extra));
                Assert.Null(extra);
                Assert.Null(selector.SelectCommand("unknown\r\nx", table, out _));
            }
        }

        [Fact]
        public async Task AnUnknownOrEmptyAuthResultFailsAuthentication()
        {
            using (var host = new SocketsHost())
            {
                var runner = host.Services.GetRequiredService<ICommandRunner>();
                foreach (var result in new[] { "authresult\r\nBogus", "authresult", "authresult\r\nTokenNotFound" })
                {
                    host.Channel.SetCurrentStatus(SocketConnectionStatus.Authenticating);
                    Assert.True(await runner.RunAsync(result));
                    Assert.Equal(SocketConnectionStatus.AuthenticationFailed, host.Channel.GetCurrentStatus());
                }

                Assert.Equal(AuthResult.TokenNotFound, host.Channel.AuthError);
            }
        }

        [Fact]
        public async Task QueuedMessagesWaitForReadyAndExpire()
        {
            using (var host = new SocketsHost())
            {
                var queue = host.Services.GetRequiredService<IMessageQueueService>();
                var repository = host.Services.GetRequiredService<IMessageQueueRepository>();
                queue.AddMessageToQueue("downloadprogress\r\n1\r\n50", DateTimeOffset.UtcNow.AddHours(1));
                queue.AddMessageToQueue("downloadprogress\r\n2\r\n60", DateTimeOffset.UtcNow.AddMilliseconds(-1));
                queue.AddMessageToQueue(" ", DateTimeOffset.UtcNow.AddHours(1));

                // Not ready: the live message stays queued, the expired one is dropped.
                await queue.ProcessQueuedMessages();
                Assert.Equal("downloadprogress\r\n1\r\n50", repository.GetAllMessages().Single().Data);

                await host.ConnectAsync(SocketConnectionMethod.TcpSocket);
                await SocketsHost.WaitFor(() => host.HubReceived("downloadprogress\r\n1\r\n50"));
                Assert.Empty(repository.GetAllMessages());
                Assert.DoesNotContain("downloadprogress\r\n2\r\n60", host.Cloud.HubMessages);
            }
        }

        [Fact]
        public async Task DisconnectIsSentOnce()
        {
            using (var host = new SocketsHost())
            {
                await host.ConnectAsync(SocketConnectionMethod.TcpSocket);
                Assert.True(await host.Sender.SendDisconnection());
                Assert.True(await host.Sender.SendDisconnection());
                await host.Channel.ShutdownGracefully();
                await SocketsHost.WaitFor(() => host.HubReceived("disconnect"));
                await Task.Delay(300);
                Assert.Single(host.Cloud.HubMessages, "disconnect");
            }
        }
    }
}
