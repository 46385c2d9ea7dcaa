/*
 * Handles connection-level commands from the server: authentication ("verify" and "authresult"),
 * keep-alive replies, user configuration sync, and replies to requests this client sent earlier.
 * The "authresult" handler moves the communication service to Ready or AuthenticationFailed and,
 * on success, processes queued messages. Reply handlers look up the pending SocketResponse by
 * request id, store the result and then signal its Completion.
 */
using ElvaRia.LocalCache.Common.Config.User;
using ElvaRia.LocalCache.Sockets.Abstractions;
using ElvaRia.LocalCache.Sockets.Abstractions.MessageQueue;
using ElvaRia.LocalCache.Sockets.Exceptions;
using ElvaRia.LocalCache.Sockets.Implementations.Commands.Primitives;
using ElvaRia.LocalCache.Sockets.Models.Enums;
using CommandRouter.Attributes;
using Microsoft.Extensions.Logging;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace ElvaRia.LocalCache.Sockets.Implementations.Commands
{
    public class SystemCommand : BaseCommand
    {
        private readonly ICommunicationService _socketService;
        private readonly IServerMessageSender _serverMsgSender;
        private readonly IUserConfiguration _userConfiguration;
        private readonly ILogger<SystemCommand> _logger;
        private readonly IMessageQueueService _messageQueueService;

        public SystemCommand(
            ICommunicationService socketService,
            IServerMessageSender serverMsgSender,
            ILoggerFactory loggerFactory,
            IUserConfiguration userConfiguration,
            IMessageQueueService messageQueueService)
        {
            _socketService = socketService;
            _serverMsgSender = serverMsgSender;
            _userConfiguration = userConfiguration;
            _logger = loggerFactory.CreateLogger<SystemCommand>();
            _messageQueueService = messageQueueService;
        }

        [Command("verify")]
        public async Task Authenticate()
        {
            var result = await _serverMsgSender.SendAuth();
            // A false result from SendAuth becomes an AuthenticationException, thrown out of this
            // handler.
            if (!result)
            {
                throw new AuthenticationException();
            }
        }

        [Command("authresult")]
        public async Task AuthenticationResult(string result)
        {
            // Empty or unparseable results mark the connection AuthenticationFailed and leave
            // AuthError unchanged.
            if (string.IsNullOrWhiteSpace(result))
            {
                _logger.LogError("Empty authentication result.");
                _socketService.SetCurrentStatus(SocketConnectionStatus.AuthenticationFailed);
                return;
            }

            // Parsing ignores case, and Enum.TryParse also accepts numeric text, so a digit string
            // passes this check.
            if (!Enum.TryParse(result, true, out AuthResult authResult))
            {
                _logger.LogError("Unknown authentication result received. Result: {Result}", result);
                _socketService.SetCurrentStatus(SocketConnectionStatus.AuthenticationFailed);
                return;
            }

            // AuthError stores every parsed result, Ok included, before the status is chosen.
            _socketService.AuthError = authResult;

            if (authResult == AuthResult.Ok)
            {
                _logger.LogDebug("Auth OK");
                // The status becomes Ready before the queued messages are processed, and the
                // handler awaits that processing.
                _socketService.SetCurrentStatus(SocketConnectionStatus.Ready);

                await _messageQueueService.ProcessQueuedMessages().ConfigureAwait(false);
            }
            else
            {
                _logger.LogError("Failed to authentication. Reason: {@AuthResult}", authResult);
                _socketService.SetCurrentStatus(SocketConnectionStatus.AuthenticationFailed);
            }
        }

        [Command("pong")]
        public void Pong()
        {
            _logger.LogDebug("Pong received.");
        }

        [Command("setipresult")]
        public void SetIpResult(string requestId, string result)
        {
            GetResultInternal("SetIp", requestId, result);
        }

        [Command("getbuildresult")]
        public void GetBuildResult(string requestId)
        {
            const string commandName = nameof(GetBuildResult);
            if (string.IsNullOrWhiteSpace(requestId))
            {
                _logger.LogError("Empty request Id while getting build result.");
                return;
            }

            // An unknown or already removed request id returns null, and the reply is dropped
            // after logging.
            var param = _socketService.TryGetResponse(requestId);
            if (param == null)
            {
                _logger.LogError("Invalid {GetBuildResult} response. Request Id: {RequestId}", commandName, requestId);
                return;
            }

            // Unlike the other reply handlers, the build result comes from the message payload,
            // not a string argument; Result is set before Completion is signalled so that whoever
            // waits on Completion can read it.
            param.Result = GetData();
            param.Completion.Set();
        }

        [Command("configuration")]
        public void Configuration()
        {
            _logger.LogDebug("Syncing user configuration...");

            var data = GetData();
            if (data == null)
            {
                _logger.LogError("Failed to set configuration. Data is null");
                return;
            }

            // The payload is read as a flat string-to-string map and passed whole to the user
            // configuration.
            var configuration = JsonConvert.DeserializeObject<Dictionary<string, string>>(data.ToString());
            _userConfiguration.Set(configuration);

            _logger.LogInformation("User configuration synced");
        }

        [Command("deviceupdatestatusresult")]
        public void DeviceUpdateStatusResult(string requestId, string result)
        {
            GetResultInternal("DeviceUpdateStatus", requestId, result);
        }

        /// <summary>
        /// Shared by the set-IP and device-update-status replies: an empty or unknown request id is
        /// logged and the reply dropped; otherwise the reply string becomes Result before
        /// Completion is set.
        /// </summary>
        private void GetResultInternal(string commandName, string requestId, string result)
        {
            if (string.IsNullOrWhiteSpace(requestId))
            {
                _logger.LogError("Empty request Id while getting '{Command}' command result.", commandName);
                return;
            }

            var param = _socketService.TryGetResponse(requestId);
            if (param == null)
            {
                _logger.LogError("Invalid response of the command '{Command}'. Request Id: {RequestId}", commandName, requestId);
                return;
            }

            param.Result = result;
            param.Completion.Set();
        }
    }
}
