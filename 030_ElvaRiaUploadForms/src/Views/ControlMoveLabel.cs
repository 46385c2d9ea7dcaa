/*
 * Label that drags its parent control. A left-button press records the pointer position inside the
 * label, and while that point is held, each mouse move shifts the parent by the pointer's offset
 * from it. Releasing the button or leaving the label ends the drag.
 */
using System;
using System.Windows.Forms;

namespace ElvaRia.Upload.Forms.Views
{
	public class ControlMoveLabel : System.Windows.Forms.Label
    {
        #region Fields
        private System.Drawing.Point? mouseDownPoint = null;
        #endregion

        #region Methods

        public ControlMoveLabel()
            : base()
        { }


        protected override void OnMouseDown(System.Windows.Forms.MouseEventArgs e)
        {
            if (e.Button == System.Windows.Forms.MouseButtons.Left)
            {
                this.mouseDownPoint = new System.Drawing.Point(e.X, e.Y);
            }

            base.OnMouseDown(e);
        }

        protected override void OnMouseLeave(EventArgs e)
        {
            this.mouseDownPoint = null;
            base.OnMouseLeave(e);
        }

        protected override void OnMouseMove(System.Windows.Forms.MouseEventArgs e)
        {
            if (this.mouseDownPoint != null && this.Parent != null)
            {
                System.Windows.Forms.Control bgControl = this.Parent;
                System.Drawing.Point mousePt = this.mouseDownPoint.Value;

                // Pressed at (10,5), a move to (14,8) shifts the parent 4 right and 3 down. The
                // label moves with it, so the pressed point stays under the pointer.
                System.Drawing.Point newPoint = new System.Drawing.Point()
                {
                    X = bgControl.Left + (e.X - mousePt.X),
                    Y = bgControl.Top + (e.Y - mousePt.Y)
                };

                bgControl.Location = newPoint;
            }

            base.OnMouseMove(e);
        }

        protected override void OnMouseUp(System.Windows.Forms.MouseEventArgs e)
        {
            this.mouseDownPoint = null;
            base.OnMouseUp(e);
        }

        #endregion

    }
}
