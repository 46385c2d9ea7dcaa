using System;

namespace ElvaRia.Library.Components
{
    public interface ILibraryScheduler
    {
        /// <summary>
        /// Add a schedule.
        /// </summary>
        /// <param name="action"></param>
        /// <param name="state"></param>
        /// <param name="dueTime"></param>
        /// <param name="period"></param>
        Guid Add(Action<object> action, object state, long dueTime, long period);

        /// <summary>
        /// Unlike Add, the caller picks the Guid, so the same id can be used with Change, GetTask
        /// and Remove without keeping a returned value.
        /// </summary>
        bool TryToAdd(Guid definedId, Action<object> action, object state, long dueTime, long period);

        /// <summary>
        /// Changes the start time and the interval between method invocations.
        /// </summary>
        /// <param name="id"></param>
        /// <param name="dueTime"></param>
        /// <param name="period"></param>
        void Change(Guid id, long dueTime, long period);

        /// <summary>
        /// Gets a task
        /// </summary>
        /// <param name="id"></param>
        /// <returns></returns>
        ScheduledTask GetTask(Guid id);

        /// <summary>
        /// Remove a schedule
        /// </summary>
        /// <param name="id"></param>
        void Remove(Guid id);
    }
}
