/*
 * Runs actions on System.Threading.Timer callbacks and keeps each one in a dictionary keyed by
 * Guid. Add, TryToAdd, Change, GetTask and Remove each take scheduledTaskAccessToken with
 * DEFAULT_ACCESS_WAIT_TIME and throw if they cannot acquire it. They then call a private helper
 * that works on the dictionary. Each entry pairs the caller's action and state with its timer and
 * a ScheduledTask record. ScheduledActionCallback receives the entry as timer state, runs the
 * action and writes timing, error and run-count data into that record. Disposing stops every timer
 * and clears the dictionary before releasing the service container.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Threading;

using ElvaRia.Upload.Components;

namespace ElvaRia.Library.Components.Host.Controllers
{
    internal class LibraryTaskScheduler : IDisposable, IServiceProvider, ILibraryScheduler
    {
        #region Classes

        /// <summary>
        /// One scheduled entry; its timer field becomes null once the timer has been disposed.
        /// </summary>
        private class TaskItem
        {
            /// <summary>
            /// Per-entry token that ScheduledActionCallback takes with a wait of 0, so a tick that
            /// finds it held returns without running the action.
            /// </summary>
            public Int32 accessToken;
            public Guid id;
            public Timer timer;
            public Action<Object> action;
            public Object state;
            public ScheduledTask task;
        }

        #endregion Classes

        #region Constants

        /// <summary>
        /// Wait passed with every acquisition of scheduledTaskAccessToken.
        /// </summary>
        private Int32 DEFAULT_ACCESS_WAIT_TIME = 10000;

        #endregion Constants

        #region Members

        private bool disposed;
        private ServiceContainer services;

        private Int32 scheduledTaskAccessToken;
        /// <summary>
        /// Keys equal the ScheduleId stored in each entry's ScheduledTask.
        /// </summary>
        private Dictionary<Guid, TaskItem> scheduledTasks;

        #endregion Members

        #region IServiceProvider members

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Stops and disposes each entry's timer under the dictionary token, then drops the
        /// dictionary reference and disposes the container. Exceptions from either step are
        /// swallowed, and the flag prevents a second run.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                ThreadSafeAccessor.AcquireAccess(ref this.scheduledTaskAccessToken, DEFAULT_ACCESS_WAIT_TIME);
                try
                {
                    try
                    {
                        Dictionary<Guid, TaskItem> scheduledTasks = this.scheduledTasks;
                        if (scheduledTasks != null)
                        {
                            DisposeAllTaskItems(scheduledTasks);
                        }
                    }
                    catch
                    { }
                }
                finally
                {
                    this.scheduledTasks = null;
                }

                try
                {
                    // Dispose the nested services.
                    ((IDisposable)services).Dispose();
                }
                catch
                { }

                disposed = true;
            }
        }

        Object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
            {
                return services.GetService(serviceType);
            }

            return null;
        }

        /// <summary>
        /// Returns a freshly generated Guid for the new entry. Passing Timeout.Infinite as period
        /// gives a single run after dueTime.
        /// </summary>
        Guid ILibraryScheduler.Add(Action<Object> action, Object state, Int64 dueTime, Int64 period)
        {
            Boolean acquiredAccess = ThreadSafeAccessor.AcquireAccess(ref this.scheduledTaskAccessToken, DEFAULT_ACCESS_WAIT_TIME);
            if (!acquiredAccess)
            {
                throw new Exception("Unable to add new schedule due to timeout.");
            }

            try
            {
                Dictionary<Guid, TaskItem> scheduledTasks = this.scheduledTasks;
                return AddNewTaskItem(action, state, dueTime, period, scheduledTasks);
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref this.scheduledTaskAccessToken);
            }
        }

        /// <summary>
        /// Returns false without touching the existing entry when definedId is already scheduled,
        /// so a fixed ID can be registered repeatedly without creating duplicates.
        /// </summary>
        Boolean ILibraryScheduler.TryToAdd(Guid definedId, Action<Object> action, Object state, Int64 dueTime, Int64 period)
        {
            Boolean acquiredAccess = ThreadSafeAccessor.AcquireAccess(ref this.scheduledTaskAccessToken, DEFAULT_ACCESS_WAIT_TIME);
            if (!acquiredAccess)
            {
                throw new Exception("Unable to try to add new schedule due to timeout.");
            }

            try
            {
                Dictionary<Guid, TaskItem> scheduledTasks = this.scheduledTasks;
                TaskItem scheduledItem = GetTaskItem(scheduledTasks, definedId);
                if (scheduledItem != null)
                {
                    return false;
                }

                AddTaskItem(definedId, action, state, dueTime, period, scheduledTasks);
                return true;
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref this.scheduledTaskAccessToken);
            }
        }

        /// <summary>
        /// Throws when the ID is unknown. Otherwise the timer is rescheduled in place, because the
        /// null action and state sent to ChangeTaskItem select its Timer.Change branch.
        /// </summary>
        void ILibraryScheduler.Change(Guid id, Int64 dueTime, Int64 period)
        {
            Boolean acquiredAccess = ThreadSafeAccessor.AcquireAccess(ref this.scheduledTaskAccessToken, DEFAULT_ACCESS_WAIT_TIME);
            if (!acquiredAccess)
            {
                throw new Exception("Unable to change schedule due to timeout.");
            }

            try
            {
                Dictionary<Guid, TaskItem> scheduledTasks = this.scheduledTasks;
                TaskItem scheduledItem = GetTaskItem(scheduledTasks, id);
                if (scheduledItem == null)
                {
                    throw new Exception("Schedule doesn't exists.");
                }

                Action<Object> action = null;
                Object state = null;

                ChangeTaskItem(id, action, state, dueTime, period, scheduledTasks);
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref this.scheduledTaskAccessToken);
            }
        }

        /// <summary>
        /// Returns the same record the callback keeps updating, or null for an unknown ID.
        /// </summary>
        ScheduledTask ILibraryScheduler.GetTask(Guid id)
        {
            Boolean acquiredAccess = ThreadSafeAccessor.AcquireAccess(ref this.scheduledTaskAccessToken, DEFAULT_ACCESS_WAIT_TIME);
            if (!acquiredAccess)
            {
                throw new Exception("Unable to get schedule due to timeout.");
            }

            try
            {
                Dictionary<Guid, TaskItem> scheduledTasks = this.scheduledTasks;
                TaskItem scheduledItem = GetTaskItem(scheduledTasks, id);
                if (scheduledItem != null)
                {
                    return scheduledItem.task;
                }

                return null;
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref this.scheduledTaskAccessToken);
            }
        }

        /// <summary>
        /// An unknown ID is ignored without error.
        /// </summary>
        void ILibraryScheduler.Remove(System.Guid scheduleId)
        {
            Boolean acquiredAccess = ThreadSafeAccessor.AcquireAccess(ref this.scheduledTaskAccessToken, DEFAULT_ACCESS_WAIT_TIME);
            if (!acquiredAccess)
            {
                throw new Exception("Unable to remove schedule due to timeout.");
            }

            try
            {
                Dictionary<Guid, TaskItem> scheduledTasks = this.scheduledTasks;
                RemoveTaskItem(scheduledTasks, scheduleId);
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref this.scheduledTaskAccessToken);
            }
        }
        #endregion IServiceProvider members

        #region Constructor/Destructor

        public LibraryTaskScheduler(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);

            this.scheduledTaskAccessToken = 0;
            this.scheduledTasks = new Dictionary<Guid, TaskItem>();
        }

        ~LibraryTaskScheduler()
        {
            Dispose(false);
        }

        #endregion Constructor/Destructor

        #region Methods/Functions

        /// <summary>
        /// Each timer is disposed in its own try, so one failure does not stop the rest; the
        /// dictionary is emptied afterwards.
        /// </summary>
        private void DisposeAllTaskItems(Dictionary<Guid, TaskItem> scheduledTasks)
        {
            foreach (TaskItem item in scheduledTasks.Values)
            {
                try
                {
                    DisposeTaskItem(item);
                }
                catch
                { }
            }

            scheduledTasks.Clear();
        }

        private Guid AddNewTaskItem(Action<Object> action, Object state, Int64 dueTime, Int64 period,
            Dictionary<Guid, TaskItem> scheduledTasks)
        {
            Guid id = Guid.NewGuid();
            AddTaskItem(id, action, state, dueTime, period, scheduledTasks);
            return id;
        }
        /// <summary>
        /// The action, state and task record are set on the entry before the Timer is created and
        /// handed the entry as its state. CreationTime holds DateTime.Now ticks.
        /// </summary>
        private void AddTaskItem(Guid id, Action<Object> action, Object state, Int64 dueTime, Int64 period,
            Dictionary<Guid, TaskItem> scheduledTasks)
        {
            DateTime created = DateTime.Now;

            ScheduledTask task = new ScheduledTask();
            task.CreationTime = created.Ticks;
            task.DueTime = dueTime;
            task.Period = period;
            task.ScheduleId=id;

            TaskItem taskItem = new TaskItem();
            taskItem.action = action;
            taskItem.id = id;
            taskItem.state = state;
            taskItem.task = task;


            // The timer starts counting when it is constructed; with a dueTime of 0 the callback
            // can run at once, possibly before the entry is added to the dictionary below.
            Timer timer = new Timer(this.ScheduledActionCallback, taskItem, dueTime, period);
            taskItem.timer = timer;

            scheduledTasks.Add(id, taskItem);
        }

        /// <summary>
        /// Writes the new dueTime and period to the task record first. When both action and state
        /// are non-null, the old timer is disposed and a new one created for the same entry;
        /// otherwise the existing timer is rescheduled with Timer.Change.
        /// </summary>
        private void ChangeTaskItem(Guid id, Action<Object> action, Object state, Int64 dueTime, Int64 period,
            Dictionary<Guid, TaskItem> scheduledTasks)
        {
            TaskItem scheduledItem = scheduledTasks[id];
            ScheduledTask task = scheduledItem.task;
            task.DueTime = dueTime;
            task.Period = period;

            Timer timer = scheduledItem.timer;
            if (action != null && state != null)
            {
                try
                {
                    try
                    {
                        if (timer != null)
                        {
                            DisposeTimer(timer);
                        }
                    }
                    catch
                    { }
                }
                finally
                {
                    // Cleared in finally so the entry never keeps a disposed timer, even if
                    // disposing it threw.
                    scheduledItem.timer = null;
                }

                scheduledItem.action = action;
                scheduledItem.state = state;

                timer = new Timer(this.ScheduledActionCallback, scheduledItem, dueTime, period);
                scheduledItem.timer = timer;
            }
            else
            {
                timer.Change(dueTime, period);
            }
        }

        /// <summary>
        /// Returns null instead of throwing when the key is absent.
        /// </summary>
        private TaskItem GetTaskItem(Dictionary<Guid, TaskItem> scheduledTasks, Guid id)
        {
            if (scheduledTasks.ContainsKey(id))
            {
                return scheduledTasks[id];
            }

            return null;
        }

        private void RemoveTaskItem(Dictionary<Guid, TaskItem> scheduledTasks, Guid id)
        {
            TaskItem task = GetTaskItem(scheduledTasks, id);
            if (task != null)
            {
                // The entry leaves the dictionary before its timer is stopped, so GetTask for this
                // ID returns null from here on.
                this.scheduledTasks.Remove(id);

                try
                {
                    DisposeTaskItem(task);
                }
                catch
                { }
            }
        }

        /// <summary>
        /// Runs on a thread-pool thread at each timer tick. LastRunStopTime is zeroed before the
        /// action, so a reader can tell a run is in progress. Any exception is caught and its
        /// message stored in LastRunError, which successful runs leave untouched. The stop time and
        /// TotalRunCount are updated in finally, so failed runs are counted too.
        /// </summary>
        private void ScheduledActionCallback(Object state)
        {
            TaskItem scheduledItem = (TaskItem)state;

            Boolean acquiredAccess = ThreadSafeAccessor.AcquireAccess(ref scheduledItem.accessToken, 0);
            if (!acquiredAccess)
            {
                return;
            }

            ScheduledTask task = scheduledItem.task;
            try
            {
                task.LastRunStopTime = 0;
                task.LastRunStartTime = DateTime.Now.Ticks;

                scheduledItem.action.Invoke(scheduledItem.state);
            }
            catch (Exception ex)
            {
                scheduledItem.task.LastRunError = ex.Message;
            }
            finally
            {
                task.LastRunStopTime = DateTime.Now.Ticks;
                task.TotalRunCount += 1;

                ThreadSafeAccessor.ReturnAccess(ref scheduledItem.accessToken);
            }
        }

        /// <summary>
        /// Setting both times to Timeout.Infinite stops further ticks before Dispose; a callback
        /// that is already running may still complete.
        /// </summary>
        private void DisposeTimer(Timer timer)
        {
            timer.Change(Timeout.Infinite, Timeout.Infinite);
            timer.Dispose();
        }

        /// <summary>
        /// Nulls the entry's timer even when disposing it throws.
        /// </summary>
        private void DisposeTaskItem(TaskItem item)
        {
            Timer timer = item.timer;
            try
            {
                try
                {
                    if (timer != null)
                    {
                        DisposeTimer(timer);
                    }
                }
                catch
                { }
            }
            finally
            {
                item.timer = null;
            }
        }

        #endregion Methods/Functions
    }
}
