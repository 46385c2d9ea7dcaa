/*
 * Shows text on a registered message view model and collapses the view again after a fixed delay.
 * Each view model has a counter that every new message increases. DisplayMessage makes the view
 * visible with the new text and queues a thread-pool item that sleeps for the delay, then
 * collapses the view only if no later message has increased the counter in the meantime. Register
 * must be called first, because view models that were never registered are ignored.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModels;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModelControllers
{
    internal class MessageViewViewModelDisplayer : IDisposable, IServiceProvider
    {
        #region Fields (4)

        private bool disposed = false;
        private System.ComponentModel.Design.ServiceContainer services;
        private int messageDisplayDuration;
        private Dictionary<MessageViewViewModel, MessageTrack> messageTracks;

        #endregion Fields

        #region Constructors (2)

        public MessageViewViewModelDisplayer(IServiceProvider parentProvider)
        {
            services = new System.ComponentModel.Design.ServiceContainer(parentProvider);
            // The display time in milliseconds: each message stays visible for 8000 ms, eight
            // seconds, unless a newer message replaces it.
            messageDisplayDuration = 8000;
            messageTracks = new Dictionary<MessageViewViewModel, MessageTrack>();
        }

        ~MessageViewViewModelDisplayer()
        {
            Dispose(false);
        }

        #endregion Constructors

        #region Classes (1)

        private class MessageTrack
        {
            #region Fields (1)

            /// <summary>
            /// This is a field and not a property so that Interlocked.Increment can take it by ref.
            /// </summary>
            public long lastMessageId;

            #endregion Fields
        }

        #endregion Classes

        #region Methods (5)

        // Public Methods (4)

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        public void DisplayMessage(MessageViewViewModel viewModel, string message)
        {
            if (!messageTracks.ContainsKey(viewModel))
            {
                return;
            }
            // Repeating the current text while it is visible, or passing null or empty, leaves the
            // message and its pending timer untouched.
            if ((viewModel.Message == message && viewModel.MessageVisibility == Visibility.Visible) || string.IsNullOrEmpty(message))
            {
                return;
            }
            MessageTrack messageTrack = messageTracks[viewModel];
            // Example: message A gets id 1, and message B three seconds later gets id 2. A's timer
            // wakes at 8 s, sees lastMessageId 2 and leaves B visible. B's timer wakes at 11 s,
            // still sees 2, and collapses the view.
            long messageId = System.Threading.Interlocked.Increment(ref messageTrack.lastMessageId);
            lock (messageTrack)
            {
                viewModel.MessageVisibility = Visibility.Visible;
                viewModel.Message = message;

            }
            System.Threading.ThreadPool.QueueUserWorkItem((object state) =>
            {
                System.Threading.Thread.Sleep(messageDisplayDuration);
                if (messageId == messageTrack.lastMessageId)
                {
                    lock (messageTrack)
                    {
                        // The id is checked again under the same lock that sets Visible and
                        // Message. This keeps the collapse from running between a newer message's
                        // id increment and its Visible assignment.
                        if (messageId == messageTrack.lastMessageId)
                        {
                            viewModel.MessageVisibility = Visibility.Collapsed;
                        }
                    }
                }
            });
        }

        object System.IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
            {
                return services.GetService(serviceType);
            }
            return null;
        }

        public void Register(MessageViewViewModel viewModel)
        {
            // Registering a view model again is ignored, so each view model keeps one track and
            // its counter.
            if (!messageTracks.ContainsKey(viewModel))
            {
                MessageTrack messageTrack = new MessageTrack();
                messageTracks.Add(viewModel, messageTrack);
            }
        }

        // Protected Methods (1)

        protected virtual void Dispose(bool disposing)
        {
            // A second Dispose does nothing. An exception from disposing the container is
            // swallowed, so disposed is still set to true.
            if (!disposed)
            {
                try
                {
                    services.Dispose();
                }
                catch
                {
                }
                disposed = true;
            }
        }

        #endregion Methods
    }
}
