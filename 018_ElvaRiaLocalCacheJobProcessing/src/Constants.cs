/*
 * Holds the queue name used whenever callers don't choose a queue.
 */
namespace ElvaRia.LocalCache.JobProcessing
{
    class Constants
    {
        internal const string DefaultQueueName = "default";
    }
}
