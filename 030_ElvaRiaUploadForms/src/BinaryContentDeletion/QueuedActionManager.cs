/*
 * Runs queued actions one at a time on a thread-pool thread, in the order High, then Normal, then
 * Low, and first-in first-out within each priority. QueueAction stores each action under a string
 * id in that priority's QueueWithTag, then starts PerformActions if actionAccessToken reads 0.
 * PerformActions must get that token through ThreadSafeAccessor before it drains the queues. It
 * releases the token once nothing is left, then reschedules itself if work arrived in the
 * meantime.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using ElvaRia.Upload.Components;
using System.Threading;
using System.Collections;

namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
    internal class QueuedActionManager : IDisposable, IServiceProvider
    {
        private bool disposed;
        private ServiceContainer services;

        #region IDisposable Members

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Both Dispose() and the finalizer reach this, and disposing is never checked, so the
        /// container is released either way. An exception from it is swallowed, so the disposed
        /// flag is always set.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                try
                {
                    this.services.Dispose();
                }
                catch
                {
                }

                this.disposed = true;
            }
        }
        #endregion

        #region IServiceProvider Members

        object IServiceProvider.GetService(Type serviceType)
        {
            if (this.services != null)
            {
                return this.services.GetService(serviceType);
            }

            return null;
        }

        #endregion

        public QueuedActionManager(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);

            // pay attention: the order of enumerated items are hardcoded with the related operation.
            priorities = new List<Priorities>(new Priorities[] { Priorities.High, Priorities.Normal, Priorities.Low });

            // pay attention: the order of enumerated items are hardcoded with the related operation.
            queues = new Dictionary<Priorities, QueueWithTag>() { 
                { Priorities.High, new QueueWithTag() }, 
                { Priorities.Normal, new QueueWithTag() }, 
                { Priorities.Low, new QueueWithTag() }, 
            };

            // Zero means no PerformActions run holds the token, which is the value QueueAction
            // checks before starting a worker.
            this.actionAccessToken = 0;
        }

        #region Fields

        /// <summary>
        /// PerformActions scans this list front to back, so it alone sets precedence; the enum's
        /// declared order (Normal, Low, High) plays no part.
        /// </summary>
        private List<Priorities> priorities;
        private Dictionary<Priorities, QueueWithTag> queues;

        #endregion

        #region Nested Classes

        /// <summary>
        /// The queue keeps the ids in arrival order and the dictionary holds their actions. Each
        /// instance is also the lock guarding its own two collections.
        /// </summary>
        private class QueueWithTag
        {
            #region Fields

            public Queue<string> tags;
            public Dictionary<string, Action> actions;

            #endregion

            #region Contructors

            public QueueWithTag()
            {
                this.tags = new Queue<string>();
                this.actions = new Dictionary<string, Action>();
            }
            #endregion
        }
        #endregion

        #region Destructors

        ~QueuedActionManager()
        {
            this.Dispose(false);
        }

        #endregion

        #region Enums

        public enum Priorities
        {
            Normal,
            Low,
            High,
        }

        #endregion

        #region Actions

        /// <summary>
        /// A fresh GUID id is made on every call, so repeated calls never collide.
        /// </summary>
        public void QueueAction(Action action)
        {
            Priorities priority = Priorities.Normal;
            string id = Guid.NewGuid().ToString();

            QueueAction(action, priority, id);
        }

        public void QueueAction(Action action, Priorities priority)
        {
            string id = Guid.NewGuid().ToString();

            this.QueueAction(action, priority, id);
        }

        /// <summary>
        /// A second call with an id that is already waiting at the same priority is dropped without
        /// error, and the first action stays queued. Ids are only checked within one priority, so
        /// the same id can wait at High and at Low at once.
        /// </summary>
        public void QueueAction(Action action, Priorities priority, string id)
        {
            if (string.IsNullOrEmpty(id))
            {
                throw new ArgumentException("ID cannot be null or empty.");
            }
            else if (action == null)
            {
                throw new ArgumentException("Action cannot be null.");
            }

            this.AddActionToQueueSafe(priority, action, id);

            // If a run already holds the token, no worker is started: the active run picks up the
            // new item in its loop or in its final recheck.
            if (this.actionAccessToken == 0)
            {
                ThreadPool.QueueUserWorkItem(new WaitCallback(this.PerformActions));
            }
        }

        private void AddActionToQueueSafe(Priorities priority, Action action, string id)
        {
            QueueWithTag queue = this.queues[priority];

            lock (queue)
            {
                string tag = id;

                // ignore the tag if it has already existed
                if (queue.tags.Contains(tag))
                {
                    return;
                }

                queue.tags.Enqueue(tag);
                queue.actions.Add(tag, action);
            }
        }

        private bool AreQueuesEmpty()
        {
            foreach (var item in this.queues.Values)
            {
                if (item.tags.Count > 0)
                {
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Each pass restarts the scan at High, so work queued at High while another action runs is
        /// taken next. Example: Normal A is running when High B and Normal C are queued; they run
        /// as A, B, C.
        /// </summary>
        private void PerformActions(object state)
        {
            // If the token is not obtained, another run is already draining the queues, and this
            // call returns at once.
            if (ThreadSafeAccessor.AcquireAccess(ref this.actionAccessToken, 0) == false)
            {
                return;
            }

            try
            {
                while (true)
                {
                    Action action = null;

                    // seek out an action
                    foreach (var priority in this.priorities)
                    {
                        QueueWithTag queue = queues[priority];

                        lock (queue)
                        {
                            // An id with no entry in the actions dictionary is dequeued and
                            // skipped.
                            while (queue.tags.Count > 0)
                            {
                                string tag = queue.tags.Dequeue();

                                if (queue.actions.ContainsKey(tag))
                                {
                                    action = queue.actions[tag];
                                    queue.actions.Remove(tag);
                                    break;
                                }
                            }
                        }

                        if (action != null)
                        {
                            break;
                        }
                    }

                    if (action == null)
                    {
                        break;
                    }

                    // An exception from one action is swallowed so that the remaining items still
                    // run.
                    try
                    {
                        action.Invoke();
                    }
                    catch
                    {
                    }
                }
            }
            catch
            {
            }
            finally
            {
                // The token is released in finally, so a fault cannot leave it held and stop every
                // later QueueAction from starting a worker.
                ThreadSafeAccessor.ReturnAccess(ref this.actionAccessToken);
            }

            // check the queues again whether there are some new tasks shown up lately
            
            try
            {
                // This covers an item added after the loop found every queue empty but before the
                // token was released. Its QueueAction saw a nonzero token and started nothing, so
                // this rescheduling is what runs it.
                if (this.AreQueuesEmpty() == false)
                {
                    System.Threading.ThreadPool.QueueUserWorkItem(new WaitCallback(this.PerformActions));
                }
            }
            catch
            {
            }
        }

        // THREAD ALERT: can be read/write by multithreads
        private int actionAccessToken;

        #endregion
    }
}
