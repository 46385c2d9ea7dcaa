/*
 * Declares how callers submit jobs as expression-captured method calls on a type T, either to run
 * now or at a later time, in a named queue.
 */
using System;
using System.Linq.Expressions;
using System.Threading.Tasks;

namespace ElvaRia.LocalCache.JobProcessing
{
    public interface IJobService
    {
        void Enqueue<T>(Expression<Action<T>> method, string queue = Constants.DefaultQueueName);
        void Enqueue<T>(Expression<Func<T, Task>> method, string queue = Constants.DefaultQueueName);

        void Schedule<T>(Expression<Action<T>> method, DateTimeOffset runAt,
            string queue = Constants.DefaultQueueName);

        void Schedule<T>(Expression<Func<T, Task>> method, DateTimeOffset runAt,
            string queue = Constants.DefaultQueueName);

        /// <summary>
        /// runAfter is a delay; JobService turns it into the current UTC time plus that delay.
        /// </summary>
        void Schedule<T>(Expression<Action<T>> method, TimeSpan runAfter, string queue = Constants.DefaultQueueName);

        void Schedule<T>(Expression<Func<T, Task>> method, TimeSpan runAfter,
            string queue = Constants.DefaultQueueName);
    }
}
