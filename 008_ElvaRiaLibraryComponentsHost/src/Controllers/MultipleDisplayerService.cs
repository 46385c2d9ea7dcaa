/*
 * Passes messages to a set of registered IDisplayer instances from a timer thread, so the code
 * that sets messages never calls the displayers itself. Setting Message buffers only values that
 * differ from the current one. Every DisplayFrequency milliseconds (500 by default), the timer
 * callback empties the buffer in Id order and writes each message to every registered displayer.
 * Separate access tokens guard the current message, the buffer and the displayer list, and the
 * callback takes the list token before the buffer token. Dispose flushes pending messages once,
 * marks the service unavailable, stops the timer, and clears the buffer and the list.
 */
using System;
using System.Linq;
using System.Threading;
using System.ComponentModel.Design;
using ElvaRia.Upload.Components;

namespace ElvaRia.Library.Components.Host.Controllers {
  internal class MultipleDisplayerService : IDisposable, IServiceProvider, IDisplayerService, IDisplayer {
    private bool disposed;
    private ServiceContainer services;
    /// <summary>
    /// Cleared only by Dispose; Add, Remove, the Message setter and the timer callback all check it
    /// first.
    /// </summary>
    private bool serviceAvailable;

    private int messageAccessToken;
    private string message;

    private int messageBufferAccessToken;
    private MessageBuffer messageBuffer;

    private int displayersAccessToken;
    private System.Collections.Generic.List<IDisplayer> displayers;

    private Timer displayTimer;
    /// <summary>
    /// Timer period in milliseconds, also used as the callback's wait limit for the displayers
    /// token.
    /// </summary>
    private int displayFrequency;

    #region IDisplayerService Members
    void IDisplayerService.Add(IDisplayer displayer) {
      if (!this.serviceAvailable) {
        throw new Exception("service is not available.");
      }

      // The flag is checked again once the token is held because Dispose may have run meanwhile;
      // adding a displayer that is already registered leaves a single entry.
      ThreadSafeAccessor.AcquireAccess(ref this.displayersAccessToken);
      try {
        if (!this.serviceAvailable) {
          throw new Exception("service is not available.");
        }

        if (!this.displayers.Contains(displayer)) {
          this.displayers.Add(displayer);
        }
      }
      catch {
      }
      finally {
        ThreadSafeAccessor.ReturnAccess(ref this.displayersAccessToken);
      }
    }

    void IDisplayerService.Remove(IDisplayer displayer) {
      if (!this.serviceAvailable) {
        throw new Exception("service is not available.");
      }

      ThreadSafeAccessor.AcquireAccess(ref this.displayersAccessToken);
      try {
        if (!this.serviceAvailable) {
          throw new Exception("service is not available.");
        }

        // Removing a displayer that is not registered does nothing.
        if (this.displayers.Contains(displayer)) {
          this.displayers.Remove(displayer);
        }
      }
      catch {
      }
      finally {
        ThreadSafeAccessor.ReturnAccess(ref this.displayersAccessToken);
      }
    }
    #endregion

    #region IDisplayer Members
    string IDisplayer.Message {
      get { return this.message; }
      set {
        if (!this.serviceAvailable) {
          throw new Exception("service is not available.");
        }

        // Stays null when the value equals the current message, so setting "A" twice in a row
        // buffers one message; a null value is stored but never buffered.
        string updatedMessage = null;
        ThreadSafeAccessor.AcquireAccess(ref this.messageAccessToken);
        try {
          if (this.message != value) {
            this.message = value;
            updatedMessage = value;
          }
        }
        finally {
          ThreadSafeAccessor.ReturnAccess(ref this.messageAccessToken);
        }

        if (updatedMessage != null) {
          // Each Message takes the next Id from a shared counter when constructed, and the
          // callback later uses it to restore the order of set calls.
          Message msg = new Message {
            Content = value
          };

          ThreadSafeAccessor.AcquireAccess(ref this.messageBufferAccessToken);
          try {
            this.messageBuffer.Messages.Add(msg);
            // Lets the callback return early on ticks when nothing is queued.
            this.messageBuffer.MessageAvailable = true;
          }
          finally {
            ThreadSafeAccessor.ReturnAccess(ref this.messageBufferAccessToken);
          }
        }
      }
    }
    #endregion

    #region IDisposable Members
    public void Dispose() {
      this.Dispose(true);
      GC.SuppressFinalize(this);
    }

    protected virtual void Dispose(bool disposing) {
      if (!this.disposed) {
        // Sends anything still buffered to the displayers before the service is shut off.
        this.DisplayMessageCallback(this.messageBuffer);
        this.serviceAvailable = false;
        // With serviceAvailable now false, this stops and disposes the timer so no further ticks
        // deliver messages.
        this.StopTimerIfServiceNotAvailable();

        ThreadSafeAccessor.AcquireAccess(ref this.messageBufferAccessToken);
        try {
          try {
            this.messageBuffer.Messages.Clear();
          }
          catch {
          }
        }
        finally {
          ThreadSafeAccessor.ReturnAccess(ref this.messageBufferAccessToken);
        }

        ThreadSafeAccessor.AcquireAccess(ref this.displayersAccessToken);
        try {
          try {
            this.displayers.Clear();
          }
          catch {
          }
        }
        finally {
          ThreadSafeAccessor.ReturnAccess(ref this.displayersAccessToken);
        }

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

    public int DisplayFrequency {
      get { return this.displayFrequency; }
      set {
        if (this.displayFrequency != value) {
          this.displayFrequency = value;
          // The new value becomes both due time and period; setting 1000 makes the next tick one
          // second away and later ticks one second apart.
          displayTimer.Change(displayFrequency, displayFrequency);
        }
      }
    }

    public MultipleDisplayerService(IServiceProvider parentProvider) {
      this.services = new ServiceContainer(parentProvider);

      this.serviceAvailable = true;

      this.messageAccessToken = 0;
      this.message = null;

      this.messageBufferAccessToken = 0;
      this.messageBuffer = new MessageBuffer();

      this.displayersAccessToken = 0;
      this.displayers = new System.Collections.Generic.List<IDisplayer>();

      this.displayFrequency = 500;
      this.displayTimer = new Timer(new TimerCallback(this.DisplayMessageCallback), this.messageBuffer, this.displayFrequency, this.displayFrequency);
    }

    ~MultipleDisplayerService() {
      this.Dispose(false);
    }

    private void DisplayMessageCallback(object state) {
      // check if timer is still available
      if (this.StopTimerIfServiceNotAvailable()) {
        return;
      }

      // check if any buffered message
      if (!this.messageBuffer.MessageAvailable) {
        // The flag is read without the buffer token; a message added just after this check is
        // picked up on a later tick.
        return;
      }

      // while aquire dispplays, try aquire the lock of messages
      bool areDisplaysLocked = ThreadSafeAccessor.AcquireAccess(ref this.displayersAccessToken, this.displayFrequency);
      if (!areDisplaysLocked) {
        return;
      }

      try {
        // check if timer is still available
        if (this.StopTimerIfServiceNotAvailable()) {
          return;
        }

        // extract buffered messages
        System.Collections.Generic.List<string> extractedMessages = null;
        ThreadSafeAccessor.AcquireAccess(ref this.messageBufferAccessToken);
        try {
          if (this.messageBuffer.Messages.Count > 0) {
            // Ids are assigned before the buffer token is taken, so list order can differ from Id
            // order; for example, ids 7, 5, 6 are delivered as 5, 6, 7.
            extractedMessages = (from @message in this.messageBuffer.Messages
                                 orderby @message.Id
                                 select @message.Content).ToList();
            // Clearing under the token hands the batch to this tick alone, so each message is
            // extracted once.
            this.messageBuffer.Messages.Clear();
            this.messageBuffer.MessageAvailable = false;
          }
        }
        finally {
          ThreadSafeAccessor.ReturnAccess(ref this.messageBufferAccessToken);
        }

        // all displaying messages
        if (extractedMessages != null && extractedMessages.Count > 0) {
          // Runs after the buffer token is released, so writers can keep buffering; the displayers
          // token is still held, so Add and Remove wait until delivery ends.
          foreach (string msg in extractedMessages) {
            foreach (IDisplayer displayer in this.displayers) {
              displayer.Message = msg;
            }
          }
        }
      }
      catch (Exception ex) {
        // An exception from a displayer ends delivery of the rest of this batch, and the extracted
        // messages are not buffered again.
        Console.WriteLine(ex.ToString());
      }
      finally {
        ThreadSafeAccessor.ReturnAccess(ref this.displayersAccessToken);
      }
    }

    private bool StopTimerIfServiceNotAvailable() {
      if (!serviceAvailable && this.displayTimer != null) {
        Timer tmpTmr = this.displayTimer;
        if (tmpTmr != null) {
          tmpTmr.Change(-1, -1);
          tmpTmr.Dispose();
        }
        this.displayTimer = null;

        return true;
      }

      return false;
    }

    private class Message {
      /// <summary>
      /// Shared by all instances and incremented atomically, so Ids are unique and increasing
      /// within the process.
      /// </summary>
      private static long lastId = 0;
      private long id;

      public long Id {
        get { return this.id; }
      }

      public string Content {
        get;
        set;
      }

      static Message() {
        lastId = 0;
      }

      public Message() {
        this.id = Interlocked.Increment(ref lastId);
      }
    }

    /// <summary>
    /// Holds messages between ticks; MessageAvailable is set on each add and cleared when the
    /// buffer is emptied.
    /// </summary>
    private class MessageBuffer {
      public bool MessageAvailable {
        get;
        set;
      }

      public System.Collections.Generic.List<Message> Messages {
        get;
        set;
      }

      public MessageBuffer() {
        this.Messages = new System.Collections.Generic.List<Message>();
      }
    }
  }
}
