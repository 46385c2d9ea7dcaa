/*
 * Keeps outgoing socket commands in a persistent queue and replays them later. AddMessageToQueue
 * stores non-blank command text with an expiry. ProcessQueuedMessages loads every stored message,
 * sends the unexpired ones oldest first, re-adds each failure as a new entry, then deletes all the
 * originally loaded entries. Counters track additions and successful sends.
 */
using System;
using System.Linq;
using System.Threading.Tasks;

using ElvaRia.LocalCache.Sockets.Abstractions;
using ElvaRia.LocalCache.Sockets.Abstractions.MessageQueue;
using ElvaRia.LocalCache.Sockets.Models.Enums;
using ElvaRia.LocalCache.Sockets.Models.MessageQueue;
using ElvaRia.LocalCache.Sockets.Models.Responses;
using ElvaRia.LocalCache.Sockets.Utils;
using ElvaRia.LocalCache.Statistics;
using ElvaRia.LocalCache.Statistics.Abstractions;
using ElvaRia.LocalCache.Statistics.Abstractions.Metrics;

using Microsoft.Extensions.Logging;

namespace ElvaRia.LocalCache.Sockets.Implementations.MessageQueue
{
    public class MessageQueueService : IMessageQueueService
    {
        readonly IMessageQueueRepository _messageQueueRepository;
        readonly ICommunicationService _socketService;
        readonly ILogger<MessageQueueService> _logger;
        readonly ICounter _messagesAdded;
        readonly ICounter _messagesSent;

        public MessageQueueService(IMessageQueueRepository messageQueueRepository, ICommunicationService socketService, ILogger<MessageQueueService> logger, IStatisticsLogger statisticsLogger)
        {
            _messageQueueRepository = messageQueueRepository;
            _socketService = socketService;
            _logger = logger;

            IStatisticsLoggerContext loggerContext = statisticsLogger.CreateContext("MessageQueue");
            // The gauge gets a callback rather than a value, so each reading loads the whole
            // collection just to count it.
            loggerContext.CreateGauge("Messages Queued", Unit.Count).Set(() => GetMessageCount());
            _messagesAdded = loggerContext.CreateCounter("Messages Added", Unit.Count);
            _messagesSent = loggerContext.CreateCounter("Messages Sent", Unit.Count);
        }
        public async Task ProcessQueuedMessages()
        {
            var savedMessages = _messageQueueRepository.GetAllMessages();
            _logger.LogInformation("{MessageCount} saved messages in the queue.", savedMessages.Count);
            if (!savedMessages.Any())
            {
                return;
            }

            DateTimeOffset now = DateTimeOffset.UtcNow;

            // A message whose ExpireOn equals now counts as expired; expired messages are never
            // sent but are still deleted at the end.
            int expiredMessageCount = savedMessages.Count(m => m.ExpireOn <= now);
            if (expiredMessageCount > 0)
            {
                _logger.LogInformation("{ExpiredMessageCount} messages are expired.", expiredMessageCount);
            }

            // A message created earlier is sent before one created later, whatever order the
            // repository returns them in.
            foreach (Message msg in savedMessages.Where(m => m.ExpireOn > now).OrderBy(m => m.DateCreated))
            {
                if (await ProcessMessage(msg))
                {
                    _messagesSent.Increment();
                }
                else
                {
                    try
                    {
                        // The failed message is re-queued under a new Id but keeps its original
                        // DateCreated and ExpireOn, so it holds its place in the order and still
                        // expires on time.
                        AddMessageToQueue(msg.Data, msg.ExpireOn, msg.DateCreated);
                    }
                    catch (Exception exception)
                    {
                        _logger.LogError(exception, "Failed to add a message to queue.");
                    }
                }
            }

            // Only the Ids loaded at the start are deleted, so copies re-added during the loop
            // remain for the next run.
            _messageQueueRepository.DeleteMessages(savedMessages.Select(m => m.Id));
            _logger.LogInformation("Saved messages are processed and removed from the queue.");
        }

        public void AddMessageToQueue(string commandData, DateTimeOffset expireOn, DateTimeOffset? dateCreated = null)
        {
            // Null, empty or whitespace-only command text is rejected with a warning; nothing is
            // stored or counted.
            if (string.IsNullOrWhiteSpace(commandData))
            {
                _logger.LogWarning("Empty command cannot be queued.");
                return;
            }

            var item = new Message
            {
                Id = Guid.NewGuid(),
                Data = commandData,
                DateCreated = dateCreated ?? DateTimeOffset.UtcNow,
                ExpireOn = expireOn
            };

            _messageQueueRepository.Add(item);
            _messagesAdded.Increment();
            // Only the first extracted value, the command name, is logged, or null when extraction
            // returns null.
            _logger.LogDebug("Command {Command} is added to the queue. Id: {MessageId}", CommandFormatter.Extract(commandData)?.FirstOrDefault(), item.Id);
        }

        private int GetMessageCount() => _messageQueueRepository.GetAllMessages().Count;

        private async Task<bool> ProcessMessage(Message message)
        {
            string? command = null;
            try
            {
                string[]? values = CommandFormatter.Extract(message.Data);
                // A null extraction is turned into an exception so the catch below logs it and the
                // message counts as failed.
                if (values is null)
                {
                    throw new ArgumentNullException(nameof(values));
                }

                command = values[0];
                
                // deviceupdatestatus needs a typed reply and succeeds only when its Result is Ok;
                // every other command succeeds when SendData returns true.
                switch (command)
                {
                    case "deviceupdatestatus":
                        var deviceUpdateStatusResponse = await _socketService.InvokeAsync<DeviceUpdateStatusResultResponse>(message.Data);
                        return deviceUpdateStatusResponse.Result == DeviceUpdateStatusResult.Ok;
                    default:
                        return await _socketService.SendData(message.Data, false);
                }
            }
            catch (Exception exception)
            {
                _logger.LogError(exception, "Failed to process enqueued command {Command}", command);
            }

            // Any exception, including an empty extraction array failing at values[0], ends here
            // as false, so the caller re-queues the message.
            return false;
        }
    }
}
