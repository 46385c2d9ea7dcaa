/*
 * Static lifecycle hooks that the engine and its callers run around the web host: before start,
 * after start, on stop, and when the application state is enabled, disabled or ready. After start,
 * the ports the server actually bound are copied into INetworkingService, and then enabling the
 * application state is attempted. Enabling opens the server connection and reports the version in
 * the background. Disabling and stopping block until their messages are sent. The ready step sends
 * the IP address and ports, then any auto-update result.
 */
using System;
using System.Threading.Tasks;
using ElvaRia.LocalCache.ApiClient.Contracts;
using ElvaRia.LocalCache.Common.Application;
using ElvaRia.LocalCache.Common.Config.Application;
using ElvaRia.LocalCache.Common.Config.Internal;
using ElvaRia.LocalCache.Common.Networking;
using ElvaRia.LocalCache.Common.Updater;
using ElvaRia.LocalCache.Sockets.Abstractions;
using ElvaRia.LocalCache.Sockets.Models.Enums;
using Microsoft.AspNetCore.Hosting.Server.Features;
using Microsoft.AspNetCore.Http.Features;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;

namespace ElvaRia.LocalCache
{
    public static class ApplicationLifetime
    {
        /// <summary>
        /// Resolving the service makes the container create or fetch it before the web host starts;
        /// nothing else is done with it here.
        /// </summary>
        public static void OnStarting(IServiceProvider services, IFeatureCollection serverFeatures)
        {
            // ReSharper disable once UnusedVariable
            var networkingService = services.GetRequiredService<INetworkingService>();
        }

        public static void OnStarted(IServiceProvider services, IFeatureCollection serverFeatures)
        {
            // Ports are recorded before enabling, so later sends that read networkingService.Port
            // and SecurePort, such as SendIpAddress, get the bound values.
            SetNetworkPorts(services, serverFeatures.Get<IServerAddressesFeature>());

            var applicationState = services.GetRequiredService<IApplicationState>();

            applicationState.TryEnable();
        }

        public static void OnStopping(IServiceProvider services)
        {
            var communication = services.GetRequiredService<ICommunicationService>();

            // Wait blocks the stopping thread until shutdown finishes; a failure surfaces here
            // wrapped in an AggregateException.
            communication.ShutdownGracefully().Wait();
        }

        // ReSharper disable once UnusedParameter.Global
        public static void OnStopped(IServiceProvider services)
        {
        }

        /// <summary>
        /// A TcpSocket connection method always targets the Netty host and port; every other method uses
        /// the SignalR hub URL and passes the method through.
        /// </summary>
        public static void OnEnable(IServiceProvider services, ApplicationStateEventArgs e)
        {
            var communication = services.GetRequiredService<ICommunicationService>();
            var config = services.GetRequiredService<InternalConfiguration>();
            var appConfig = services.GetRequiredService<IApplicationConfiguration>();

            if (appConfig.ConnectionMethod == SocketConnectionMethod.TcpSocket)
            {
                communication.Connect(new Uri($"net.tcp://{config.Netty.Host}:{config.Netty.Port}"), SocketConnectionMethod.TcpSocket);
            }
            else
            {
                communication.Connect(new Uri(config.Urls.SignalR), appConfig.ConnectionMethod);
            }

            var apiClient = services.GetRequiredService<ILocalCacheApiClient>();
            // Started without being awaited, so OnEnable returns right after connecting; a failed
            // version report is only logged and never reaches the caller.
            Task.Run(async () =>
            {
                try
                {
                    await apiClient.ReportCurrentVersion(e.Device, Program.Information.Version).ConfigureAwait(false);
                }
                catch (Exception ex)
                {
                    var logger = services.GetService<ILoggerFactory>().CreateLogger(nameof(ApplicationLifetime));
                    logger.LogError(ex, "Failed to report current version to server.");
                }
            });
        }

        public static void OnDisable(IServiceProvider services)
        {
            var serverMessageSender = services.GetRequiredService<IServerMessageSender>();
            // Blocks until the disconnection message has been sent, so callers can rely on it
            // having gone out once this returns.
            serverMessageSender.SendDisconnection().Wait();
        }

        public static Task OnReadyAsync(IServiceProvider services)
        {
            return NotifyViaSocket(services);
        }

        /* Send our current IP address over the socket. */
        private static async Task NotifyViaSocket(IServiceProvider services)
        {
            // The IP is sent first; if it throws, the exception propagates and the update status
            // is not sent.
            await SendIpAddress(services);
            await SendAutoUpdateStatus(services);
        }

        private static void SetNetworkPorts(IServiceProvider services, IServerAddressesFeature addressesFeature)
        {
            var logger = CreateLogger(services);
            var networkingService = services.GetRequiredService<INetworkingService>();

            foreach (var address in addressesFeature.Addresses)
            {
                logger.LogInformation("Binding to {Address}", address);

                var uri = new Uri(address);
                switch (uri.Scheme)
                {
                    case "http":
                        {
                            networkingService.Port = (ushort)uri.Port;
                            break;
                        }

                    case "https":
                        {
                            networkingService.SecurePort = (ushort)uri.Port;
                            break;
                        }
                }
            }
        }

        private static async Task SendIpAddress(IServiceProvider services)
        {
            var networkingService = services.GetRequiredService<INetworkingService>();
            var serverCommunicationService = services.GetRequiredService<IServerMessageSender>();

            var logger = CreateLogger(services);

            var ipAddress = networkingService.CurrentIpAddress;
            try
            {
                // A false result is only logged as a warning. An exception is logged and then
                // rethrown to the caller.
                var success = await serverCommunicationService.SendLocalIp(ipAddress, networkingService.Port, networkingService.SecurePort).ConfigureAwait(false);
                if (success)
                {
                    logger.LogDebug("Sent IP Address");
                }
                else
                {
                    logger.LogWarning("Failed to send IP Address");
                }
            }
            catch (Exception e)
            {
                logger.LogError(e, "Failed to send IP address");
                throw;
            }
        }

        private static ILogger CreateLogger(IServiceProvider services)
        {
            var loggerFactory = services.GetRequiredService<ILoggerFactory>();
            return loggerFactory.CreateLogger(nameof(ApplicationLifetime));
        }

        private static async Task SendAutoUpdateStatus(IServiceProvider services)
        {
            var serverCommunicationService = services.GetRequiredService<IServerMessageSender>();
            var loggerFactory = services.GetRequiredService<ILoggerFactory>();
            var logger = loggerFactory.CreateLogger(nameof(ApplicationLifetime));

            try
            {
                // A null AutoUpdateSucceed means there is no update result, so nothing is sent.
                // True maps to COMPLETED and false maps to ERROR.
                if (UpdaterTaskFactory.AutoUpdateSucceed == null)
                {
                    return;
                }

                var result = DeviceUpdateStatus.COMPLETED;
                if (!UpdaterTaskFactory.AutoUpdateSucceed.Value)
                {
                    result = DeviceUpdateStatus.ERROR;
                }

                var response =
                    await serverCommunicationService.SendDeviceUpdateStatus(
                        result, DateTimeOffset.UtcNow + TimeSpan.FromDays(30)).ConfigureAwait(false);

                // A null response or any result other than Ok is only logged; only exceptions are
                // rethrown.
                if (response == null || response.Result != Sockets.Models.Enums.DeviceUpdateStatusResult.Ok)
                {
                    logger.LogError("Failed to send device update status at startup");
                }
            }
            catch (Exception e)
            {
                logger.LogError(e, "Failed to send device update status");
                throw;
            }
        }
    }
}
