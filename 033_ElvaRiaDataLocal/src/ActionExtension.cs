namespace ElvaRia.Data.Local
{
    using System;
    using System.Threading;

    /// <summary>
    /// Retry helpers for Action. By default they wait 5000 ms between tries and stop retrying after
    /// 60000 ms.
    /// </summary>
    internal static class ActionExtension
    {
        private static int defaultTryInterval;
        private static int defaultTryTimeout;

        static ActionExtension()
        {
            defaultTryInterval = 5000;
            defaultTryTimeout = 60000;
        }

        /// <summary>
        /// Action with hidden retry logic.
        /// </summary>
        /// <param name="action">The action that would be executed.</param>
        /// <param name="timeoutInMillisecond">The endig time for retry, if time is coming after one fail and current time is bigger than 
        /// ending time, system would not retry again and exit.</param>
        /// <param name="tryIntervalInMillisecond">The interval between each trying, invoker provided in milli-second.</param>
        public static void TryToDo(this Action action, int timeoutInMillisecond, int tryIntervalInMillisecond)
        {
            // The deadline is fixed once before the first try, so time spent inside the action
            // also counts against the timeout.
            var endTime = System.DateTime.UtcNow.AddMilliseconds(timeoutInMillisecond);
            while (true)
            {
                try
                {
                    action();
                    // Only a normal return leaves the loop. Every exception leads to either a
                    // retry or a rethrow.
                    break;
                }
                catch
                {
                    // The check happens after each failure, so one more sleep and try can start
                    // just before the deadline. For example, with a 60000 ms timeout and 5000 ms
                    // interval, a failure at 59 s still retries at about 64 s. Once a failure
                    // lands past the deadline, the original exception is rethrown with its stack
                    // intact.
                    if (DateTime.UtcNow <= endTime)
                        Thread.Sleep(tryIntervalInMillisecond);
                    else
                        throw;
                }
            }
        }

        /// <summary>
        /// Action with hidden retry logic.
        /// </summary>
        /// <param name="action">The action that would be executed.</param>
        /// <param name="timeoutInMillisecond">The endig time for retry, if time is coming after one fail and current time is bigger than 
        /// ending time, system would not retry again and exit.</param>
        /// <remarks>
        /// This version of action provided with a default interval time, which is 5000ms.
        /// </remarks>
        public static void TryToDo(this Action action, int timeoutInMillisecond)
        {
            TryToDo(action, timeoutInMillisecond, defaultTryInterval);
        }

        /// <summary>
        /// Action with hidden retry logic.
        /// </summary>
        /// <param name="action">The action that would be executed.</param>
        /// <remarks>
        /// This version of action provided with a default interval time and timeout, which is 5000ms.
        /// and 60000ms.
        /// </remarks>
        public static void TryToDo(this Action action)
        {
            TryToDo(action, defaultTryTimeout, defaultTryInterval);
        }
    }
}
