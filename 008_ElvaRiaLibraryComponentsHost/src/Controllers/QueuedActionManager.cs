/*
 * Runs queued actions one at a time on thread-pool threads, taking from the High queue first, then
 * Normal, then Low. Each queue pairs a FIFO of string ids with a map from id to action, and a new
 * action is ignored while an action with the same id is still waiting in that queue. QueueAction
 * adds under the queue's lock and schedules PerformActions if the access token looks free.
 * PerformActions takes the token without waiting, runs actions until every queue is empty,
 * releases the token, and schedules itself again if anything arrived in the meantime.
 */
using System;
using System.Linq;
using System.Threading;
using System.ComponentModel.Design;
using System.Collections.Generic;
using ElvaRia.Upload.Components;

namespace ElvaRia.Library.Components.Host.Controllers {
  internal class QueuedActionManager : IDisposable, IServiceProvider {
    private bool disposed;
    private ServiceContainer services;

    private List<Priorities> priorities;
    private Dictionary<Priorities, QueueWithTag> queues;
    private int actionAccessToken;

    #region IDisposable Members
    public void Dispose() {
      this.Dispose(true);
      GC.SuppressFinalize(this);
    }

    protected virtual void Dispose(bool disposing) {
      if (!this.disposed) {

        try {
          this.services.Dispose();
        }
        catch {
        }

        this.disposed = true;
      }
    }
    #endregion

    #region IServiceProvider Members
    object IServiceProvider.GetService(Type serviceType) {
      if (this.services != null) {
        return this.services.GetService(serviceType);
      }

      return null;
    }
    #endregion

    public QueuedActionManager(IServiceProvider parentProvider) {
      this.services = new ServiceContainer(parentProvider);

      // PerformActions scans queues in this list's order, so precedence comes from the list and
      // not from the enum's numbers.
      this.priorities = new List<Priorities> { Priorities.High, Priorities.Normal, Priorities.Low };
      this.queues = new Dictionary<Priorities, QueueWithTag> { { Priorities.High, new QueueWithTag() }, { Priorities.Normal, new QueueWithTag() }, { Priorities.Low, new QueueWithTag() } };
      this.actionAccessToken = 0;
    }

    ~QueuedActionManager() {
      this.Dispose(false);
    }

    /// <summary>
    /// Queue the specified action silently.
    /// </summary>
    public void QueueAction(Action action) {
      QueuedActionManager.Priorities priority = QueuedActionManager.Priorities.Normal;
      // A fresh GUID id means this action is never treated as a duplicate.
      string id = Guid.NewGuid().ToString();

      this.QueueAction(action, priority, id);
    }

    /// <summary>
    /// Queue the specified action silently with priority.
    /// </summary>
    public void QueueAction(Action action, Priorities priority) {
      string id = Guid.NewGuid().ToString();

      this.QueueAction(action, priority, id);
    }

    /// <summary>
    /// Queue the specified action silently with priority and unique id.
    /// If the id is same as the previous queued action, the new action will be ignored.
    /// </summary>
    public void QueueAction(Action action, Priorities priority, string id) {
      // check unique id
      if (string.IsNullOrEmpty(id)) {
        throw new ArgumentException("ID cannot be null or empty.");
      }

      // check action
      if (action == null) {
        throw new ArgumentException("Action cannot be null.");
      }

      // add action to queue
      this.AddActionToQueueSafe(priority, action, id);

      // start actions performing
      if (this.actionAccessToken == 0) {
        // The token is read without synchronization; when a worker holds it, no new worker is
        // scheduled, and the running worker either picks the action up or reschedules itself after
        // its final check.
        ThreadPool.QueueUserWorkItem(this.PerformActions);
      }
    }

    private void AddActionToQueueSafe(Priorities priority, Action action, string id) {
      QueueWithTag queueWithTag = this.queues[priority];

      // Locking the queue object keeps this add from overlapping PerformActions dequeuing from the
      // same queue.
      lock (queueWithTag) {
        // Only ids still waiting are checked, so once the earlier action has been dequeued, the
        // same id can be queued again.
        if (queueWithTag.tags.Contains(id)) {
          return;
        }

        queueWithTag.tags.Enqueue(id);
        queueWithTag.actions.Add(id, action);
      }
    }

    private bool AreQueuesEmpty() {
      foreach (QueueWithTag queueWithTag in queues.Values) {
        if (queueWithTag.tags.Count > 0) {
          return false;
        }
      }

      return true;
    }

    private void PerformActions(object state) {
      // get execlusive access
      bool lockSuccessful = ThreadSafeAccessor.AcquireAccess(ref this.actionAccessToken, 0);
      if (!lockSuccessful) {
        return;
      }

      try {
        // perform actions
        while (true) {
          try {
            // get action
            Action performAction = null;
            foreach (Priorities priority in this.priorities) {
              QueueWithTag queueWithTag = this.queues[priority];
              lock (queueWithTag) {
                // Ids with no entry in the map are skipped, and the loop stops at the first that
                // has one, so each pass runs one action from the highest-priority non-empty queue.
                while (queueWithTag.tags.Count > 0) {
                  string id = queueWithTag.tags.Dequeue();
                  if (queueWithTag.actions.ContainsKey(id)) {
                    performAction = queueWithTag.actions[id];
                    queueWithTag.actions.Remove(id);
                    break;
                  }
                }
              }
              if (performAction != null) {
                break;
              }
            }

            // if action was not obtained, finish
            if (performAction != null) {
              // try perform action
              try {
                // Exceptions from an action are swallowed so the remaining actions still run.
                performAction();
              }
              catch {
              }
            }
            else {
              // No action found in any queue ends the loop.
              break;
            }
          }
          catch {
            // stop perform due to error
            break;
          }
        }
      }
      finally {
        ThreadSafeAccessor.ReturnAccess(ref actionAccessToken);
      }

      // start performing actions
      try {
        // Catches actions queued after the loop's last empty check but before the token was
        // released, when QueueAction saw the token taken and scheduled nothing.
        if (!this.AreQueuesEmpty()) {
          ThreadPool.QueueUserWorkItem(this.PerformActions);
        }
      }
      catch {
      }
    }

    private class QueueWithTag {
      public Queue<string> tags;
      public Dictionary<string, Action> actions;

      public QueueWithTag() {
        this.tags = new Queue<string>();
        this.actions = new Dictionary<string, Action>();
      }
    }

    /// <summary>
    /// The numbers do not match precedence: High is 2 yet runs first, because of the priorities
    /// list.
    /// </summary>
    public enum Priorities {
      Normal = 0,
      Low = 1,
      High = 2
    }
  }
}
