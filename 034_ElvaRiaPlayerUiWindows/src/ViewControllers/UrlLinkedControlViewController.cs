/*
 * Makes controls act as links: each registered control keeps a URL, shows a hand cursor, and opens
 * its URL when clicked through an UrlAccessController. RegisterControl either attaches the mouse
 * handlers and stores the URL, or, for a control already registered, just replaces the URL. A
 * click looks up the sender's URL and passes it to Access. If Access throws, a warning is shown
 * and the URL goes to the clipboard. Mouse down and up switch the current cursor to a wait cursor
 * and back to a hand. Dispose releases the access controller and then the service container.
 */
namespace ElvaRia.Player.Ui.Windows.ViewControllers
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel.Design;
    using System.Windows.Forms;
    using ElvaRia.Player.Ui.Windows.Controller;

    /// <summary>
    /// Handles url linked GUI functionality. 
    /// </summary>
    /// <remarks>
    /// A web site icon would typically be an example -- clicking it would open a web site contained about the about dialog's page.
    /// </remarks>
    internal class UrlLinkedControlViewController : IDisposable, IServiceProvider
    {
        private bool disposed;
        private ServiceContainer services;
        /// <summary>
        /// Created in the constructor with this controller as its service provider. It is disposed
        /// before the container.
        /// </summary>
        private UrlAccessController urlAccessCtrl;

        /// <summary>
        /// Key is the control.
        /// </summary>
        private Dictionary<Control, ControlInfo> controls;

        #region Desctructor

        ~UrlLinkedControlViewController()
        {
            this.Dispose(false);
        }

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                try
                {
                    // Each disposal has its own try/catch, so a failure in the first one does not
                    // stop the container from being disposed.
                    this.urlAccessCtrl.Dispose();
                }
                catch { }

                try
                {
                    this.services.Dispose();
                }
                catch { }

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

        /// <summary>
        /// Holds contextual information for a specific Control.
        /// </summary>
        private class ControlInfo 
        {
            /// <summary>
            /// Gets or sets the url.
            /// </summary>
            public string Url { get; set; }
        }

        /// <summary>
        /// Initializes an instance of <see cref="UrlLinkedControlViewController"/>.
        /// </summary>
        /// <param name="parentProvider">Specifies the <see cref="IServiceProvider"/> to pass along to other controllers instantiated by this controller.</param>
        public UrlLinkedControlViewController(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
            
            this.controls = new Dictionary<Control, ControlInfo>();

            this.urlAccessCtrl = new UrlAccessController(this);
        }

        /// <summary>
        /// A control already in the dictionary only gets its URL replaced. It returns early, so
        /// handlers and the cursor are set only once.
        /// </summary>
        public void RegisterControl(Control control, string url)
        {
            ControlInfo info = null;
            if (this.controls.ContainsKey(control))
            {
                info = this.controls[control];
                info.Url = url;
                return;
            }

            control.MouseDown += new MouseEventHandler(this.control_MouseDown);
            control.MouseUp += new MouseEventHandler(this.control_MouseUp);
            control.MouseClick += new MouseEventHandler(this.control_MouseClick);
            control.Cursor = Cursors.Hand;

            info = new ControlInfo() { Url = url };

            this.controls.Add(control, info);
        }

        /// <summary>
        /// Unregisters tracking of the control being linked.
        /// </summary>
        public void UnregisterControl(Control control)
        {
            // Does nothing for controls that were never registered. Otherwise the entry is removed
            // and the handlers are detached with delegates equal to the ones that were added.
            if (!this.controls.ContainsKey(control)) return;
            this.controls.Remove(control);

            control.MouseDown -= new MouseEventHandler(this.control_MouseDown);
            control.MouseUp -= new MouseEventHandler(this.control_MouseUp);
            control.MouseClick -= new MouseEventHandler(this.control_MouseClick);
        }

        private void control_MouseClick(object sender, MouseEventArgs e)
        {
            Control control = (Control)sender;
            // Clicks that arrive after a control is unregistered are ignored.
            if (!this.controls.ContainsKey(control)) return;

            ControlInfo info = this.controls[control];
            string url = info.Url;
            try
            {
                this.urlAccessCtrl.Access(url);
            }
            catch (Exception exc)
            {
                // In the format string, {0} is a line break, {1} is the URL and {2} is the
                // exception message.
                MessageBox.Show(
                    string.Format(
                        "ElvaRia Player was not able to open the URL to site {1}.{0}{0}Error: {2}.{0}{0}URL has been copied to your clipboard.",
                        System.Environment.NewLine, 
                        url,
                        exc.Message),
                    "ElvaRia Player",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Warning
                    );
                // Runs only after the warning is closed, because MessageBox.Show blocks until
                // then.
                Clipboard.SetText(url);
            }
        }

        private void control_MouseUp(object sender, MouseEventArgs e)
        {
            // Puts the hand cursor back after the wait cursor set on mouse down.
            Cursor.Current = Cursors.Hand;
        }

        private void control_MouseDown(object sender, MouseEventArgs e)
        {
            Cursor.Current = Cursors.WaitCursor;
        }
    }
}
