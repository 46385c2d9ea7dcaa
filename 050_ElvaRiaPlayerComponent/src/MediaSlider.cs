using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace ElvaRia.PlayerComponent
{
    /// <summary>
    /// A slider drawn as a track with a progress fill and a button. Pressing or dragging on it moves
    /// the value to the pointer (MouseDown is raised before the value moves); the arrow keys move it
    /// by SmallChange and Page Up/Down by LargeChange. ValueChanged is raised for every change of
    /// Value, whether set in code or by the user.
    /// </summary>
    [DesignTimeVisible(false)]
    public class MediaSlider : UserControl
    {
        public enum AnimateSpeed { Fast = 1, Normal = 5, Slow = 20 }
        public enum ButtonType { Round, RoundedRectInline, RoundedRectOverlap, PointerUpRight, PointerDownLeft, Hybrid, GlassInline, GlassOverlap }
        public enum FlyOutStyle { None, OnFocus, Persistant }
        public enum TickMode { Standard, Composite, Precision, LargeStepped }
        public enum TrackType { Progress, Value }
        public delegate void ValueChangedDelegate(object sender, EventArgs e);

        public event ValueChangedDelegate ValueChanged;

        private int minimum = 0;
        private int maximum = 10;
        private int value = 0;

        public MediaSlider()
        {
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw | ControlStyles.UserPaint | ControlStyles.Selectable, true);
            ButtonSize = new Size(10, 16);
            TrackDepth = 4;
            SmallChange = 1;
            LargeChange = 2;
            Orientation = Orientation.Horizontal;
        }

        public bool Animated { get; set; }
        public float AnimationSize { get; set; }
        public AnimateSpeed AnimationSpeed { get; set; }
        public Color ButtonAccentColor { get; set; }
        public Color ButtonBorderColor { get; set; }
        public Color ButtonColor { get; set; }
        public uint ButtonCornerRadius { get; set; }
        public Size ButtonSize { get; set; }
        public ButtonType ButtonStyle { get; set; }
        public int LargeChange { get; set; }
        public int SmallChange { get; set; }
        public Orientation Orientation { get; set; }
        public bool ShowButtonOnHover { get; set; }
        public FlyOutStyle SliderFlyOut { get; set; }
        public bool SmoothScrolling { get; set; }
        public Color TickColor { get; set; }
        public TickStyle TickStyle { get; set; }
        public TickMode TickType { get; set; }
        public Color TrackBorderColor { get; set; }
        public int TrackDepth { get; set; }
        public Color TrackFillColor { get; set; }
        public Color TrackProgressColor { get; set; }
        public bool TrackShadow { get; set; }
        public Color TrackShadowColor { get; set; }
        public TrackType TrackStyle { get; set; }

        public int Minimum
        {
            get { return minimum; }
            set
            {
                minimum = value;
                if (maximum < minimum) maximum = minimum;
                Value = this.value;
                Invalidate();
            }
        }

        public int Maximum
        {
            get { return maximum; }
            set
            {
                maximum = Math.Max(value, minimum);
                Value = this.value;
                Invalidate();
            }
        }

        /// <summary>Kept within Minimum..Maximum.</summary>
        public int Value
        {
            get { return this.value; }
            set
            {
                int newValue = Math.Max(minimum, Math.Min(maximum, value));
                if (newValue != this.value)
                {
                    this.value = newValue;
                    Invalidate();
                    OnValueChanged(EventArgs.Empty);
                }
            }
        }

        protected virtual void OnValueChanged(EventArgs e)
        {
            ValueChangedDelegate handler = ValueChanged;
            if (handler != null)
                handler(this, e);
        }

        private int TrackLength
        {
            get { return Math.Max(1, (Orientation == Orientation.Horizontal ? Width - ButtonSize.Width : Height - ButtonSize.Height)); }
        }

        /// <summary>The value under a point of the control.</summary>
        private int ValueAt(Point location)
        {
            int offset = Orientation == Orientation.Horizontal ? location.X - ButtonSize.Width / 2 : Height - location.Y - ButtonSize.Height / 2;
            offset = Math.Max(0, Math.Min(TrackLength, offset));
            return minimum + (int)Math.Round((maximum - minimum) * (double)offset / TrackLength);
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            if (e.Button == MouseButtons.Left)
            {
                Focus();
                Value = ValueAt(e.Location);
            }
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            if (e.Button == MouseButtons.Left)
                Value = ValueAt(e.Location);
        }

        protected override bool IsInputKey(Keys keyData)
        {
            switch (keyData & Keys.KeyCode)
            {
                case Keys.Left: case Keys.Right: case Keys.Up: case Keys.Down:
                    return true;
            }
            return base.IsInputKey(keyData);
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);
            switch (e.KeyCode)
            {
                case Keys.Left: case Keys.Down: Value -= SmallChange; break;
                case Keys.Right: case Keys.Up: Value += SmallChange; break;
                case Keys.PageDown: Value -= LargeChange; break;
                case Keys.PageUp: Value += LargeChange; break;
                case Keys.Home: Value = minimum; break;
                case Keys.End: Value = maximum; break;
            }
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            bool horizontal = Orientation == Orientation.Horizontal;
            int done = (int)Math.Round(TrackLength * (maximum == minimum ? 0 : (value - minimum) / (double)(maximum - minimum)));
            Rectangle track = horizontal
                ? new Rectangle(ButtonSize.Width / 2, (Height - TrackDepth) / 2, TrackLength, TrackDepth)
                : new Rectangle((Width - TrackDepth) / 2, ButtonSize.Height / 2, TrackDepth, TrackLength);
            Rectangle progress = horizontal
                ? new Rectangle(track.X, track.Y, done, track.Height)
                : new Rectangle(track.X, track.Bottom - done, track.Width, done);
            Rectangle button = horizontal
                ? new Rectangle(done, (Height - ButtonSize.Height) / 2, ButtonSize.Width, ButtonSize.Height)
                : new Rectangle((Width - ButtonSize.Width) / 2, Height - ButtonSize.Height - done, ButtonSize.Width, ButtonSize.Height);
            using (Brush fill = new SolidBrush(TrackFillColor))
                e.Graphics.FillRectangle(fill, track);
            using (Brush fill = new SolidBrush(TrackProgressColor))
                e.Graphics.FillRectangle(fill, progress);
            if (TrackBorderColor.A > 0)
                using (Pen pen = new Pen(TrackBorderColor))
                    e.Graphics.DrawRectangle(pen, track);
            using (Brush fill = new SolidBrush(Enabled ? ButtonColor : SystemColors.ControlDark))
                e.Graphics.FillRectangle(fill, button);
            using (Pen pen = new Pen(ButtonBorderColor))
                e.Graphics.DrawRectangle(pen, button.X, button.Y, button.Width - 1, button.Height - 1);
        }
    }
}
