/*
 * Swaps the Image and BackgroundImage of WinForms buttons as the mouse enters, leaves, presses and
 * releases them, using a separate set of images for each button. Register stores a button's
 * ButtonImage in a dictionary and hooks the four mouse events once per button. The handlers look
 * up the sender in that dictionary and apply the matching image pair, while Unregister removes the
 * entry and unhooks them. The class also wraps a ServiceContainer chained to the provider given to
 * the constructor, answers GetService through it and disposes it on Dispose or finalization.
 */
namespace ElvaRia.PlayerComponent {
    using System;
    using System.Windows.Forms;
    using System.Drawing;
    using System.ComponentModel.Design;
    using System.Collections.Generic;

    public class ButtonStateImageManager : IDisposable, IServiceProvider
    {
        /// <summary>
        /// Holds up, hover and down images for one button; any of them may be null, and a null
        /// entry leaves the button's current image in place for that state.
        /// </summary>
        public class ButtonImage
        {
            public System.Drawing.Image DownImage { get; set; }
            public System.Drawing.Image DownBackgroundImage { get; set; }
            public System.Drawing.Image HoverImage { get; set; }
            public System.Drawing.Image HoverBackgroundImage { get; set; }
            public System.Drawing.Image UpImage { get; set; }
            public System.Drawing.Image UpBackgroundImage { get; set; }
        }

        #region Private fields
        /// <summary>
        /// Set after the first Dispose call, so repeated calls, explicit or from the finalizer, do
        /// nothing more.
        /// </summary>
        private bool disposed = false;
        private ServiceContainer services = null;
        /// <summary>
        /// Maps each registered button to its images, and is also the lock object for Register and
        /// Unregister.
        /// </summary>
        private Dictionary<Button, ButtonImage> buttonImages = null;
        #endregion Private fields

        #region IDisposable methods
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        /// <summary>
        /// disposing is not consulted: both the explicit path and the finalizer path dispose the
        /// service container, and any exception it throws is ignored.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                try
                {
                    services.Dispose();
                }
                catch
                { }
                disposed = true;
            }
        }
        #endregion IDisposable methods

        #region IServiceProvider methods
        /// <summary>
        /// Implemented explicitly, so callers must cast the manager to IServiceProvider; lookups go
        /// to the container, which falls back to the parent provider passed to the constructor.
        /// </summary>
        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
            {
                return services.GetService(serviceType);
            }
            return null;
        }
        #endregion IServiceProvider methods

        #region Constructor/Destructor 
        public ButtonStateImageManager(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);
            buttonImages = new Dictionary<Button, ButtonImage>();
        }

        ~ButtonStateImageManager()
        {
            Dispose(false);
        }
        #endregion Constructor/Destructor 

        #region Public register and unregister methods for button to manage on
        /// <summary>
        /// Registering a button that is already known only replaces its images, so its mouse events
        /// are never hooked twice. Either way the button takes its up look straight away, so a
        /// button registered while the cursor is over it shows UpImage until the next MouseEnter.
        /// </summary>
        public void Register(Button button, ButtonImage buttonImage)
        {
            lock (buttonImages)
            {
                if (buttonImages.ContainsKey(button))
                {
                    buttonImages[button] = buttonImage; 
                }
                else
                {
                    button.MouseUp += new MouseEventHandler(button_MouseUp);
                    button.MouseDown += new MouseEventHandler(button_MouseDown);
                    button.MouseEnter += new EventHandler(button_MouseEnter);
                    button.MouseLeave += new EventHandler(button_MouseLeave);
                    buttonImages.Add(button, buttonImage);
                }
                // Null up images keep whatever the button already shows.
                if (buttonImage.UpBackgroundImage != null)
                {
                    button.BackgroundImage = buttonImage.UpBackgroundImage;
                }
                if (buttonImage.UpImage != null)
                {
                    button.Image = buttonImage.UpImage;
                }
            }
        }

        /// <summary>
        /// Unsubscribing with new delegate instances works because delegates compare equal when
        /// they point at the same method on the same instance; a button that was never registered
        /// is left untouched, and whatever images it shows at that moment stay.
        /// </summary>
        public void Unregister(Button button)
        {
            lock (buttonImages)
            {
                if (buttonImages.ContainsKey(button))
                {
                    buttonImages.Remove(button);
                    button.MouseUp -= new MouseEventHandler(button_MouseUp);
                    button.MouseDown -= new MouseEventHandler(button_MouseDown);
                    button.MouseEnter -= new EventHandler(button_MouseEnter);
                    button.MouseLeave -= new EventHandler(button_MouseLeave);
                }
            }
        }
        #endregion Public register and unregister method s for button to manage on

        #region Private result methods to change button appearance
        private void button_MouseDown(object sender, MouseEventArgs e)
        {
            // Senders that are not Buttons, or are no longer in the map, are ignored.
            Button button = sender as Button;
            if (button == null)
            {
                return;
            }
            Dictionary<Button, ButtonImage> buttonImages = this.buttonImages;
            if (!buttonImages.ContainsKey(button))
            {
                return;
            }
            ButtonImage buttonImage = buttonImages[button];
            if (buttonImage.DownBackgroundImage != null)
            {
                button.BackgroundImage = buttonImage.DownBackgroundImage;
            }
            if (buttonImage.DownImage != null)
            {
                button.Image = buttonImage.DownImage;
            }
        }

        /// <summary>
        /// Restores the up images on release even while the cursor is still over the button, so the
        /// hover look returns only on the next MouseEnter.
        /// </summary>
        private void button_MouseUp(object sender, MouseEventArgs e)
        {
            Button button = sender as Button;
            if(button == null)
            {
                return;
            }
            Dictionary<Button, ButtonImage> buttonImages = this.buttonImages;
            if(!buttonImages.ContainsKey(button))
            {
                return;
            }
            ButtonImage buttonImage = buttonImages[button];
            if (buttonImage.UpBackgroundImage != null)
            {
                button.BackgroundImage = buttonImage.UpBackgroundImage;
            }
            if (buttonImage.UpImage != null)
            {
                button.Image = buttonImage.UpImage;
            }
        }

        private void button_MouseEnter(object sender, EventArgs e)
        {
            Button button = sender as Button;
            if(button == null)
            {
                return ;
            }
            Dictionary<Button, ButtonImage> buttonImages = this.buttonImages;
            if(!buttonImages.ContainsKey(button))
            {
                return;
            }
            ButtonImage buttonImage = buttonImages[button];
            if (buttonImage.HoverBackgroundImage != null)
            {
                button.BackgroundImage = buttonImage.HoverBackgroundImage;
            }
            if (buttonImage.HoverImage != null)
            {
                button.Image = buttonImage.HoverImage;
            }
        }

        /// <summary>
        /// Only reverts what hover changed: if HoverImage is null the enter handler left Image
        /// alone, so Image is not touched here either. With only HoverBackgroundImage and
        /// UpBackgroundImage set, the background swaps back and Image stays as is. A down image
        /// shown while pressing therefore stays when the pointer leaves, if no matching hover image
        /// is set.
        /// </summary>
        private void button_MouseLeave(object sender, EventArgs e)
        {
            Button button = sender as Button;
            if(button == null)
            {
                return;
            }
            Dictionary<Button, ButtonImage> buttonImages = this.buttonImages;
            if(!buttonImages.ContainsKey(button))
            {
                return;
            }
            ButtonImage buttonImage = buttonImages[button];
            if (buttonImage.HoverBackgroundImage != null && buttonImage.UpBackgroundImage != null)
            {
                button.BackgroundImage = buttonImage.UpBackgroundImage;
            }
            if (buttonImage.HoverImage != null && buttonImage.UpImage != null)
            {
                button.Image = buttonImage.UpImage;
            }
        }
        #endregion Private result methods to change button appearance
    }
}
