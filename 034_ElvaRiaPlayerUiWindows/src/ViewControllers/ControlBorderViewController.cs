namespace ElvaRia.Player.Ui.Windows.ViewControllers
{
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Windows.Forms;

    /// <summary>
    /// Draws a one-pixel border of a given colour along the edge of each registered control, and
    /// redraws it when the control is resized.
    /// </summary>
    internal class ControlBorderViewController : IDisposable
    {
        private bool disposed;
        private Control owner;

        /// <summary>
        /// Key is the control, value the colour of its border.
        /// </summary>
        private Dictionary<Control, Color> controls = new Dictionary<Control, Color>();

        public ControlBorderViewController(Control owner)
        {
            this.owner = owner;
        }

        ~ControlBorderViewController()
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
                if (disposing)
                {
                    foreach (Control control in new List<Control>(this.controls.Keys))
                    {
                        this.UnregisterControl(control);
                    }
                }

                this.disposed = true;
            }
        }

        /// <summary>
        /// Registering again only changes the colour.
        /// </summary>
        public void RegisterControl(Control control, Color color)
        {
            if (!this.controls.ContainsKey(control))
            {
                control.Paint += new PaintEventHandler(this.control_Paint);
                control.Resize += new EventHandler(this.control_Resize);
            }

            this.controls[control] = color;
            control.Invalidate();
        }

        public void UnregisterControl(Control control)
        {
            if (!this.controls.Remove(control)) return;

            control.Paint -= new PaintEventHandler(this.control_Paint);
            control.Resize -= new EventHandler(this.control_Resize);
            control.Invalidate();
        }

        private void control_Resize(object sender, EventArgs e)
        {
            ((Control)sender).Invalidate();
        }

        private void control_Paint(object sender, PaintEventArgs e)
        {
            Control control = (Control)sender;
            Color color;
            if (!this.controls.TryGetValue(control, out color)) return;

            using (Pen pen = new Pen(color))
            {
                e.Graphics.DrawRectangle(pen, 0, 0, control.ClientSize.Width - 1, control.ClientSize.Height - 1);
            }
        }
    }
}
