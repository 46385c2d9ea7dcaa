/*
 * Shows text on registered message view models and hides it again after a fixed delay.
 * DisplayMessage makes the message visible, stamps it with a per-view-model counter, and queues a
 * thread-pool item. That item sleeps for the delay and hides the message only if no newer message
 * arrived meanwhile. A view model must be passed to Register first; unregistered ones are ignored.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using ElvaRia.LocalCache.Manager.ViewModels;
using System.Windows;
using System.Threading;

using Object = System.Object;

namespace ElvaRia.LocalCache.Manager.ViewModelControllers
{
  internal class MessageViewModelDisplayer : IDisposable, IServiceProvider
  {
    #region Constructors

    public MessageViewModelDisplayer(IServiceProvider parentProvider)
    {
      services = new ServiceContainer(parentProvider);
      // In milliseconds, as passed to Thread.Sleep, so messages stay for 8 seconds.
      _messageDisplayDuration = 8000;
      _messageTracks = new Dictionary<MessageViewModel, MessageTrack>();
    }

    #endregion

    #region Destructors

    ~MessageViewModelDisplayer()
    {
      Dispose(false);
    }

    #endregion
    #region IDisposable Members

    public void Dispose()
    {
      Dispose(true);
      GC.SuppressFinalize(this);
    }

    #endregion

    #region Protected Methods

    protected virtual void Dispose(bool disposing)
    {
      if (!disposed)
      {
        try
        {
          services.Dispose();
        }
        catch { }

        disposed = true;
      }
    }

    #endregion
    #region IServiceProvider Members

    object IServiceProvider.GetService(Type serviceType)
    {
      if (services != null)
      {
        return services.GetService(serviceType);
      }

      return null;
    }

    #endregion

    #region Private/Protected/Internal Fields

    private bool disposed = false;
    private ServiceContainer services = null;

    private int _messageDisplayDuration = 0;
    private Dictionary<MessageViewModel, MessageTrack> _messageTracks = null;

    #endregion

    #region Public Methods

    public void Register(MessageViewModel viewModel)
    {
      // Registering the same view model again keeps its existing track.
      if (!_messageTracks.ContainsKey(viewModel))
      {
        MessageTrack track = new MessageTrack()
        {
        };

        _messageTracks.Add(viewModel, track);
      }
    }

    public void DisplayMessage(MessageViewModel viewModel, string message)
    {
      if (!_messageTracks.ContainsKey(viewModel)) { return; }
      // Null or empty text, or text equal to what the view model already shows, is ignored and
      // does not restart the hide timer.
      if ((viewModel.Message == message && viewModel.MessageVisibility == Visibility.Visible) || string.IsNullOrEmpty(message)) { return; }

      MessageTrack track = _messageTracks[viewModel];

      // Gives each display call on this track a unique, increasing id. For example, calls 3 s
      // apart get ids 1 and 2. The first timer wakes at 8 s, sees last id 2 and leaves the text
      // shown; the second hides it at 11 s.
      long messageId = Interlocked.Increment(ref track.lastMessageId);

      lock (track)
      {
        viewModel.MessageVisibility = Visibility.Visible;
        viewModel.Message = message;
      }
      // The hide runs on a thread-pool thread, not the caller's thread.
      ThreadPool.QueueUserWorkItem(new WaitCallback(state =>
        {
          Thread.Sleep(_messageDisplayDuration);
          if (messageId == track.lastMessageId)
          {
            lock (track)
            {
              // Checked again under the lock, so a message shown between the first check and
              // taking the lock is not hidden.
              if (messageId == track.lastMessageId)
              {
                viewModel.MessageVisibility = Visibility.Collapsed;
              }
            }
          }
        }));
    }

    #endregion

    #region Private/Protected Methods
    #endregion

    #region Nested Classes

    private class MessageTrack
    {
      /// <summary>
      /// A public field so it can be passed by ref to Interlocked.Increment.
      /// </summary>
      public long lastMessageId = 0;

      public MessageTrack() { }
    }

    #endregion
  }
}
