/*
 * Builds text commands for the local cache server and sends them through the shared communication
 * service in three ways. Plain sends just return the service's send flag. Request/response calls
 * register a pending response, send its request id, wait for the completion signal and then parse
 * the stored result. Status reports fall back to the persistent message queue when the send or
 * invoke fails. Each command is its name followed by its arguments, all joined with CRLF by
 * CommandFormatter.
 */
using System;
using System.Net;
using System.Threading.Tasks;
using ElvaRia.LocalCache.Common.Application;
using ElvaRia.LocalCache.Common.Auth;
using ElvaRia.LocalCache.Common.Device;
using ElvaRia.LocalCache.Common.Updater.Models;
using ElvaRia.LocalCache.Sockets.Abstractions;
using ElvaRia.LocalCache.Sockets.Models.Download;
using ElvaRia.LocalCache.Sockets.Models.Enums;
using ElvaRia.LocalCache.Sockets.Models.Responses;
using ElvaRia.LocalCache.Sockets.Utils;
using Microsoft.Extensions.Logging;
using Newtonsoft.Json;
using ElvaRia.LocalCache.Sockets.Abstractions.MessageQueue;

namespace ElvaRia.LocalCache.Sockets.Implementations
{
    /// <summary>
    /// A service to send message to the ElvaRia.LocalCache.Server 
    /// </summary>
    public class ServerMessageSender : IServerMessageSender
    {
        /// <summary>
        /// The socket service both transmits commands and supplies the pending responses that the
        /// request/response methods register and wait on.
        /// </summary>
        private readonly ICommunicationService _socketService;
        private readonly IDeviceStore _deviceStore;
        private readonly IAuthProvider _authProvider;
        private readonly IApplicationState _applicationState;
        private readonly ILogger<ServerMessageSender> _logger;
        private readonly IMessageQueueService _messageQueueService;

        public ServerMessageSender(ICommunicationService socketService, ILoggerFactory loggerFactory, IDeviceStore deviceStore, IAuthProvider authProvider, IApplicationState applicationState, IMessageQueueService messageQueueService)
        {
            _socketService = socketService;
            _deviceStore = deviceStore;
            _authProvider = authProvider;
            _applicationState = applicationState;
            _logger = loggerFactory.CreateLogger<ServerMessageSender>();
            _messageQueueService = messageQueueService;
        }

        public async Task<bool> SendAuth()
        {
            // Without a stored device there is no device token to send, so authentication is
            // skipped and reported as failed.
            if (!_deviceStore.HasDevice)
            {
                return false;
            }

            // The auth command carries two lines after its name: the device token, then the token
            // from the auth provider.
            var token = await _authProvider.GetToken().ConfigureAwait(false);
            var commandData = CommandFormatter.Format("auth", _deviceStore.GetDevice().DeviceToken, token);

            return await _socketService.SendData(commandData, true).ConfigureAwait(false);
        }

        public Task<bool> SendPing()
        {
            // There are no arguments, so the payload is "ping" followed by a single trailing CRLF.
            var commandData = CommandFormatter.Format("ping");

            return _socketService.SendData(commandData);
        }

        public Task<bool> SendStatistics(string jsonReport)
        {
            // Each statistics report is tagged with the application lifetime id, followed by the
            // raw JSON report as the last line.
            var commandData = CommandFormatter.Format("stats", _applicationState.ApplicationLifetimeId, jsonReport);

            return _socketService.SendData(commandData);
        }

        public Task<bool> SendDisconnection()
        {
            // A state of disconnecting, disconnect in progress or disconnected counts as success,
            // so repeated calls do not resend the command.
            var status = _socketService.GetCurrentStatus();
            if (status is SocketConnectionStatus.Disconnecting or
                SocketConnectionStatus.DisconnectInProgress or
                SocketConnectionStatus.Disconnected)
            {
                _logger.LogDebug("Disconnection command has been sent. Current socket status: {Status}", status);
                return Task.FromResult(true);
            }

            // The status is set before sending, so a call that arrives while the send is under way
            // takes the early return above.
            _socketService.SetCurrentStatus(SocketConnectionStatus.Disconnecting);
            var commandData = CommandFormatter.Format("disconnect");

            return _socketService.SendData(commandData, true);
        }

        public async Task<bool> SendLocalIp(IPAddress ip, ushort httpPort, ushort httpsPort)
        {
            // IPAddress.None is rejected like null, since neither is an address worth reporting.
            if (ip == null || Equals(ip, IPAddress.None))
            {
                _logger.LogWarning("Cannot send IP address. No IP address");
                return false;
            }

            // A pending response must exist before sending, because its request id travels as the
            // first argument of the command; a null here aborts without sending.
            var response = _socketService.AddNewResponse();
            if (response == null)
            {
                return false;
            }

            var commandData = CommandFormatter.Format("setip", response.RequestId, ip, httpPort, httpsPort);
            var sent = await _socketService.SendData(commandData).ConfigureAwait(false);
            if (!sent)
            {
                // When the send fails, the request id is passed back to TryGetResponse and its
                // result is discarded before returning false.
                _socketService.TryGetResponse(response.RequestId);
                return false;
            }

            // This waits with no timeout until the completion event is set; Result is read only
            // after that.
            await response.Completion.WaitAsync().ConfigureAwait(false);
            if (string.IsNullOrWhiteSpace(response.Result?.ToString()))
            {
                _logger.LogWarning("{SetIp} has empty value of parameter {ResponseResult} returned",
                    "SetIp", nameof(response.Result));
                return false;
            }

            // Parsing ignores case, so a reply of "ok" or "OK" gives SetIpResult.Ok and true. Any
            // other parsed value gives false, and an unparsable one is logged and also gives
            // false.
            if (Enum.TryParse<SetIpResult>(response.Result?.ToString(), true, out var result))
            {
                return result == SetIpResult.Ok;
            }

            _logger.LogDebug("Failed to get {SetIpResult} of the value {@Result}", nameof(SetIpResult), response.Result);
            return false;
        }

        public async Task<VersionBuild> GetBuild(string versionLabel)
        {
            // Whitespace-only labels are rejected too, by throwing instead of returning null.
            if (string.IsNullOrWhiteSpace(versionLabel))
            {
                throw new ArgumentNullException(nameof(versionLabel));
            }

            var response = _socketService.AddNewResponse();
            if (response == null)
            {
                return null;
            }

            var commandData = CommandFormatter.Format("getbuild", response.RequestId, versionLabel);
            var sent = await _socketService.SendData(commandData).ConfigureAwait(false);
            if (!sent)
            {
                _socketService.TryGetResponse(response.RequestId);
                return null;
            }

            await response.Completion.WaitAsync().ConfigureAwait(false);
            // A null result yields no build; a non-null result is turned into a string and read as
            // VersionBuild JSON.
            if (response.Result == null)
            {
                _logger.LogDebug("{GetBuild} has empty value of parameter {ResponseResult} returned",
                    nameof(GetBuild), nameof(response.Result));
                return null;
            }

            return JsonConvert.DeserializeObject<VersionBuild>(response.Result.ToString());
        }

        public Task<bool> SendDownloadStatus(ulong downloadId, DownloadStatus status, DateTimeOffset expireOn)
        {
            // This report and the two below go through SendOrQueueMessageInternal, so a failed
            // send is stored in the queue with expireOn.
            var data = CommandFormatter.Format("downloadstatus", downloadId, status);

            return SendOrQueueMessageInternal(data, expireOn);
        }

        public Task<bool> SendDownloadProgress(ulong downloadId, int progress, DateTimeOffset expireOn)
        {
            var data = CommandFormatter.Format("downloadprogress", downloadId, progress);

            return SendOrQueueMessageInternal(data, expireOn);
        }

        public Task<bool> SendInvalidateResult(string file, InvalidateResult result, DateTimeOffset expireOn)
        {
            var data = CommandFormatter.Format("invalidateresult", file, result);

            return SendOrQueueMessageInternal(data, expireOn);
        }
        
        public Task<DownloadUrlResponse> GetDownloadLinks(ulong downloadId)
        {
            // Unlike the device status report, a failure here is not queued; the invoke result or
            // its exception goes straight to the caller.
            var commandData = CommandFormatter.Format("GetDownloadUrls", downloadId);
            return _socketService.InvokeAsync<DownloadUrlResponse>(commandData);
        }

        /// <summary>
        /// Returns a completed task with a null result when no device is stored.
        /// </summary>
        public Task<DeviceUpdateStatusResultResponse> SendDeviceUpdateStatus(DeviceUpdateStatus updateStatus, DateTimeOffset expireOn)
        {
            if (!_deviceStore.HasDevice)
            {
                _logger.LogError("Unable to send device update status. Device is not found in the store.");
                return Task.FromResult<DeviceUpdateStatusResultResponse>(null);
            }

            // The device token is sent as the first argument, followed by the update status.
            var token = _deviceStore.GetDevice().DeviceToken;
            var data = CommandFormatter.Format("deviceupdatestatus", token, updateStatus);
            return InvokeOrQueueMessageInternal<DeviceUpdateStatusResultResponse>(data, expireOn);
        }

        /// <summary>
        /// Returns the send result even when the message was queued, so false means the message was
        /// queued rather than delivered.
        /// </summary>
        private async Task<bool> SendOrQueueMessageInternal(string data, DateTimeOffset expireOn)
        {
            var success = await _socketService
                .SendData(data)
                .ConfigureAwait(false);
            if (!success)
            {
                _messageQueueService.AddMessageToQueue(data, expireOn);
            }

            return success;
        }

        /// <summary>
        /// Invokes the command and returns its typed result; on any caught failure it returns
        /// default, which is null for reference types such as the response classes.
        /// </summary>
        private async Task<TResult> InvokeOrQueueMessageInternal<TResult>(string data, DateTimeOffset expireOn)
        {
            try
            {
                return await _socketService.InvokeAsync<TResult>(data)
                    .ConfigureAwait(false);
            }
            catch(ElvaRia.LocalCache.Sockets.Exceptions.InvalidCommandException exc)
            {
                // An invalid command is only logged and never queued. This more specific catch has
                // to come before the general one.
                _logger.LogError(exc, "An invalid command was encountered");
            }
            catch (Exception)
            {
                // Other failures are queued unless expireOn is DateTimeOffset.MinValue, which lets
                // a caller skip queuing.
                if (expireOn != DateTimeOffset.MinValue)
                {
                    _messageQueueService.AddMessageToQueue(data, expireOn);
                }
            }
          
            return default;
        }
    }
}
