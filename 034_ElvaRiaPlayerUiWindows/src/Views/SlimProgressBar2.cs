using System;
using System.ComponentModel;
using System.Drawing;
using System.Runtime.InteropServices;
using ElvaRia.Library.Components.Controls.utilities;
using System.Threading;
using System.Windows.Forms;

namespace ElvaRia.Player.Ui.Windows.Views
{
    /// <summary>
    /// Houses a ProgressBar with progress bar representation that does not obstruct
    /// the use of operations with the mouse.
    /// </summary>
    public class SlimProgressBar2 : UserControl
    {


        #region members

        /// <summary>
        /// The marquee block is this share of the control width. A 200-pixel control gives
        /// (int)(200 * 0.382) = 76.
        /// </summary>
        const double MARQUEE_WIDTH_SCALE = 0.382;

        ProgressBarStyle style;
        double maxValue;
        double minValue;
        double value;
        int marqueeSpeed;
        bool disposed;

        Color progressForegroundColor;
        Color progressBackgroundColor;
        Brush progressForegroundBrush;
        Brush progressBackgroundBrush;
        int lastMarqueePositionX;
        int marqueeWidth;
        int marqueeSteps;
        int marqueeAccessToken;

        IContainer components;

        #endregion


        #region properties

        /// <summary>
        /// Markups the way the progress bar is going to be drawn
        /// </summary>
        public ProgressBarStyle Style
        {
            set 
            {
                if (style != value)
                {
                    style = value;
                    switch (style)
                    {
                        case ProgressBarStyle.Continuous:
                        case ProgressBarStyle.Blocks:
                            break;

                        case ProgressBarStyle.Marquee:
                            // Restarts the block fully hidden at the left edge. No repaint is
                            // requested here, so the marquee loop starts with the next Paint.
                            lastMarqueePositionX = -marqueeWidth;
                            break;
                    }
                }
            }
            get { return style; }
        }


        /// <summary>
        /// Gets or sets the maximum value set on the UserControl
        /// </summary>
        /// <exception cref="ArgumentOutOfRangeException">
        /// Thrown if the set value is smaller then MinimumValue
        /// </exception>
        public double MaximumValue
        {
            set
            {
                // Bounds may not be negative. Value is not re-checked against a new bound.
                if (value < 0)
                {
                    throw new ArgumentOutOfRangeException(
                        "MaximumValue cannot be negative.");
                }

                if (value < minValue)
                {
                    throw new ArgumentOutOfRangeException(
                        "MaximumValue cannot be smaller than MinimumValue.");
                }

                if (maxValue != value)
                {
                    maxValue = value;
                }
            }
            get { return maxValue; }
        }


        /// <summary>
        /// Gets or sets the minimum value set on the UserControl
        /// </summary>
        /// <exception cref="ArgumentOutOfRangeException">
        /// Thrown if the set value is greater then MaximumValue
        /// </exception>
        public double MinimumValue
        {
            set
            {
                if (value < 0)
                {
                    throw new ArgumentOutOfRangeException(
                        "MinimumValue cannot be negative.");
                }

                if (value > maxValue)
                {
                    throw new ArgumentOutOfRangeException(
                        "MinimumValue cannot be greater than MaximumValue.");
                }

                if (minValue != value)
                {
                    minValue = value;
                }
            }
            get { return minValue; }
        }


        /// <summary>
        /// Gets or sets the value of the UserControl
        /// </summary>
        /// <exception cref="ArgumentOutOfRangeException">
        /// Thrown if the set value is greater then MaximumValue
        /// Thrown if the set value is smaller then MinimumValue
        /// </exception>
        public double Value
        {
            set
            {
                if (value > maxValue)
                {
                    throw new ArgumentOutOfRangeException(
                        "Value cannot be greater than MaximumValue.");
                }

                if (value < minValue)
                {
                    throw new ArgumentOutOfRangeException(
                        "Value cannot be smaller than MinimumValue.");
                }

                if (this.value != value)
                {
                    this.value = value;
                    // Only a real change repaints, and the repaint is synchronous.
                    this.Refresh();
                }
            }
            get { return value; }
        }


        /// <summary>
        /// Gets or sets the marquee speed set on the UserControl
        /// </summary>
        public int MarqueeSpeed
        {
            set
            {
                // Zero, negative and unchanged values are ignored without an error.
                if (marqueeSpeed != value && value > 0)
                {
                    marqueeSpeed = value;
                }
            }
            get { return marqueeSpeed; }
        }


        #endregion


        #region constructors

        /// <summary>
        /// Constructor for the class that sets default values
        /// and defines the colors and brushes.
        /// </summary>
        public SlimProgressBar2()
        {
            InitializeComponent();

            style = ProgressBarStyle.Blocks;
            maxValue = 100;
            minValue = 0;
            // This value differs from 0, so the Value = 0 below passes the change check and
            // refreshes. Otherwise the setter would skip an equal value.
            value = -1;
            marqueeSpeed = 1;
            // Computed after InitializeComponent, from the current Width. SizeChanged recomputes
            // it whenever the control is resized.
            marqueeWidth = GetMarqueeWidth();
            lastMarqueePositionX = -marqueeWidth;
            marqueeSteps = 1;
            marqueeAccessToken = 0;

            //default
            Value = 0;

            //define colors and brushes
            progressBackgroundColor = UiColors.ControlBackground;
            progressBackgroundBrush = new SolidBrush(progressBackgroundColor);

            progressForegroundColor = UiColors.Control;
            progressForegroundBrush = new SolidBrush(progressForegroundColor);
        }

        #endregion

        #region methods

        private int GetMarqueeWidth()
        {
            return (int)(this.Width * MARQUEE_WIDTH_SCALE);
        }


        private void PaintPercentageProgress(Rectangle area, Graphics graphics, double percentage)
        {
            int clientWidth = area.Width;
            int clientHeight = area.Height;
            Brush backgroundBrush = progressBackgroundBrush;
            Brush foregroundBrush = progressForegroundBrush;

            //draws the foreground over the background brush  
            int progressWidth = (int)(clientWidth * percentage);
            graphics.FillRectangle(foregroundBrush, 0, 0, progressWidth, clientHeight);

            //draws the remaining background by filling (client area) - (progress bar actual value)
            int backgroundX = progressWidth;
            int backgroundWidth = clientWidth - progressWidth;
            graphics.FillRectangle(backgroundBrush, backgroundX, 0, backgroundWidth, clientHeight);
        }

        private void PaintMarqueeProgress(Rectangle area, Graphics graphics, int startPositionX)
        {
            int clientWidth = area.Width;
            int clientHeight = area.Height;
            int progressWidth = marqueeWidth;
            Brush backgroundBrush = progressBackgroundBrush;
            Brush foregroundBrush = progressForegroundBrush;
            int firstX = -progressWidth;

            //if we're starting later then the starting point
            //we need to paint the remaining background
            int backgroundL = startPositionX - firstX;
            if (backgroundL > progressWidth)
            {
                graphics.FillRectangle(backgroundBrush, 0, 0, backgroundL - progressWidth, clientHeight);
            }

            //paint the left or the right foreground
            if (startPositionX >= 0)
            {
                graphics.FillRectangle(foregroundBrush, startPositionX, 0, progressWidth, clientHeight);
            }
            else
            {
                // The block is partly off the left edge, so only its visible part is drawn. With
                // width 76 and start -30, 46 pixels are filled.
                int visibleWidth = progressWidth - (-startPositionX);
                graphics.FillRectangle(foregroundBrush, 0, 0, visibleWidth, clientHeight);
            }

            //paint the remaining background until its the end
            int foregroundEnd = startPositionX + progressWidth;
            if (foregroundEnd < clientWidth)
            {
                graphics.FillRectangle(backgroundBrush, foregroundEnd, 0, clientWidth - (foregroundEnd), clientHeight);
            }
        }

        private int GetNextMarqueePosition(int lastMarqueePositionX)
        {
            int nextMarqueePositionX = lastMarqueePositionX + marqueeSteps;

            // Once the left edge reaches the right border, the block restarts fully hidden left of
            // the control. With Width 200 and block width 76, positions run from -76 to 199 and
            // then wrap to -76.
            if (nextMarqueePositionX >= Width)
            {
                nextMarqueePositionX = -marqueeWidth;
            }

            return nextMarqueePositionX;
        }

        private void QueueNextMarqueeUpdate()
        {
            ThreadPool.QueueUserWorkItem(delegate(object state)
            {
                // The delay runs on a pool thread so the UI thread is not blocked. MarqueeSpeed is
                // the pause in milliseconds between frames, so a larger value gives a slower
                // slide.
                Thread.Sleep(marqueeSpeed);
                try
                {
                    // The flag is set in Dispose. The catch below covers the control going away
                    // between this check and the dispatch.
                    if (!disposed)
                    {
                        UiInvokerExtension.Dispatch(() => this.Invalidate());
                    }
                }
                catch 
                {
                    //don't crash the thread if the window is gone
                }
            });
        }


        #endregion


        #region events Overrides

        private void SlimProgressBar2_Paint(object sender, PaintEventArgs e)
        {
            ProgressBarStyle pStyle = style;
            Rectangle clip = this.ClientRectangle;
            Graphics graphics = e.Graphics;

            double percentage = 0;

            switch (pStyle)
            {
                case ProgressBarStyle.Blocks:
                case ProgressBarStyle.Continuous:
                    // Value is kept between MinimumValue and MaximumValue, so this maps it to
                    // 0..1. For example, 30 in 0..120 gives 0.25.
                    percentage = (value - minValue) / (maxValue - minValue);
                    PaintPercentageProgress(clip, graphics, percentage);
                    break;

               case ProgressBarStyle.Marquee:

                    //lock marquee operations
                    bool accessed = (Interlocked.CompareExchange(ref marqueeAccessToken, 1, 0) == 0);
                    if (!accessed) return; //skips if is already painting.

                    try
                    {
                        int startPositionX = lastMarqueePositionX;
                        PaintMarqueeProgress(clip, graphics, startPositionX);

                        int nextMarqueePositionX = GetNextMarqueePosition(startPositionX);

                        lastMarqueePositionX = nextMarqueePositionX;
                    }
                    finally 
                    {
                        Interlocked.Exchange(ref marqueeAccessToken, 0);
                    }
                    
                    // Each marquee paint queues the next invalidation, so the animation keeps
                    // itself running for as long as the style stays Marquee and the control is not
                    // disposed. Switching to another style ends it after the next paint.
                    QueueNextMarqueeUpdate();

                    break;
            }
        }

        private void SlimProgressBar2_SizeChanged(object sender, EventArgs e)
        {
            // The block width follows the new size, and the slide restarts from the hidden left
            // position so the old offset cannot fall outside the new width.
            marqueeWidth = GetMarqueeWidth();
            lastMarqueePositionX = -marqueeWidth;
            this.Invalidate();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            // The marquee worker reads this flag to stop queuing invalidations.
            disposed = true;
            base.Dispose(disposing);
        }


        #endregion


        #region component designer generated code

        private void InitializeComponent()
        {
            this.SuspendLayout();
            // 
            // SlimProgressBar2
            // 
            this.AutoScaleDimensions = new SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.Name = "SlimProgressBar2";
            this.SizeChanged += new EventHandler(this.SlimProgressBar2_SizeChanged);
            this.Paint += new PaintEventHandler(this.SlimProgressBar2_Paint);
            this.ResumeLayout(false);
        }

        #endregion

    }


    /// <summary>
    /// The field order, types and the fixed 32-entry tab array must match the native
    /// paragraph-format layout for marshalling, and cbSize has to hold the marshalled size.
    /// </summary>
    internal struct PARAFORMAT
    {
        public int cbSize;
        public uint dwMask;
        public short wNumbering;
        public short wReserved;
        public int dxStartIndent;
        public int dxRightIndent;
        public int dxOffset;
        public short wAlignment;
        public short cTabCount;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)]
        public int[] rgxTabs;
        public int dySpaceBefore;
        public int dySpaceAfter;
        public int dyLineSpacing;
        public short sStyle;
        public byte bLineSpacingRule;
        public byte bOutlineLevel;
        public short wShadingWeight;
        public short wShadingStyle;
        public short wNumberingStart;
        public short wNumberingStyle;
        public short wNumberingTab;
        public short wBorderSpace;
        public short wBorderWidth;
        public short wBorders;
    }

    /// <summary>
    /// Lists the the alignments allowed to be set to a RichTextBox.
    /// </summary>
   public enum TextAlign
    {
        /// <summary>
        /// Aligns on left
        /// </summary>
        Left = 1,

        /// <summary>
        /// Aligns on right
        /// </summary>
        Right = 2,

        /// <summary>
        /// Aligns on center
        /// </summary>
        Center = 3,

        /// <summary>
        /// Aligns on both left and right
        /// </summary>
        Justify = 4
    }


}
