/*
 * Draws a flat progress bar from two picture boxes: a background docked to fill the control and a
 * foreground whose left edge and width are set by code. In Blocks and Continuous styles, the
 * foreground width is the value's share of the range. In Marquee style, a timer moves a segment
 * across the background. The Style and Value setters hand their redraw to
 * UiInvokerExtension.Dispatch as an Action, while the range setters only validate and store.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using ElvaRia.Library.Components.Controls.utilities;

namespace ElvaRia.Player.Ui.Windows.Views
{
    public class SlimProgressBar : UserControl
    {
        #region Constants
        /// <summary>
        /// With the designer width of 561 pixels, the marquee segment grows to at most 214 pixels
        /// (561 × 0.382 = 214.3, truncated).
        /// </summary>
        private const double MARQUEE_WIDTH_SCALE = 0.382;   // Golden Ratio
        #endregion

        #region Variables

        private ProgressBarStyle style;

        private double maxValue;
        private double minValue;
        private double value;
        private int marqueeSpeed;   // in ms

        #endregion

        #region Properties

        // These properties are intented to be coded, and any wrong configuration leads to exception, and causes the whole process stop.
        // So, there is no error control on these property setters intentionally.

        public ProgressBarStyle Style
        {
            get
            {
                return style;
            }
            set
            {
                if (style != value)
                {
                    style = value;

                    // Switching to Marquee resets the segment and starts the timer; any other
                    // style stops the timer and redraws from the current value.
                    UiInvokerExtension.Dispatch(new Action(() => UpdateStyle(style)));
                }
            }
        }

        public double MaximumValue
        {
            get
            {
                return maxValue;
            }
            set
            {
                // Each range setter checks against the other bound's current value, so order
                // matters. To move from 0..100 to 200..300, set MaximumValue first, because
                // setting MinimumValue to 200 while the maximum is 100 throws.
                if (value < 0)
                    throw new ArgumentOutOfRangeException("MaximumValue cannot be negative.");

                if (value < minValue)
                    throw new ArgumentOutOfRangeException("MaximumValue cannot be smaller than MinimumValue.");

                // update maxValue only when it is different with new value
                if (maxValue != value)
                {
                    maxValue = value;

                    // keep value no change
                }
            }
        }

        public double MinimumValue
        {
            get
            {
                return minValue;
            }
            set
            {
                if (value < 0)
                    throw new ArgumentOutOfRangeException("MinimumValue cannot be negative.");

                if (value > maxValue)
                    throw new ArgumentOutOfRangeException("MinimumValue cannot be greater than MaximumValue.");

                // update minValue only when it is different with new value
                if (minValue != value)
                {
                    minValue = value;

                    // keep value no change
                }
            }
        }

        public double Value
        {
            get
            {
                return value;
            }
            set
            {
                // A value outside [minValue, maxValue] throws; a value equal to the stored one
                // skips the redraw.
                if (value > maxValue)
                    throw new ArgumentOutOfRangeException("Value cannot be greater than MaximumValue.");

                if (value < minValue)
                    throw new ArgumentOutOfRangeException("Value cannot be smaller than MinimumValue.");

                // update only when it is different with new value
                if (this.value != value)
                {
                    this.value = value;

                    // The lambda reads maxValue, minValue and this.value when it runs, not when it
                    // is created.
                    UiInvokerExtension.Dispatch(new Action(() => UpdateUiByPercentage(maxValue, minValue, this.value)));
                }


            }
        }

        public int MarqueeSpeed
        {
            get
            {
                return marqueeSpeed;
            }
            set
            {
                // Zero and negative intervals are ignored, keeping the last valid timer interval;
                // the designer default is 20.
                if (marqueeSpeed != value && value > 0)
                {
                    marqueeSpeed = value;
                    marqueeTimer.Interval = marqueeSpeed;
                }
            }
        }

        #endregion

        #region Control

        private IContainer components;
        private PictureBox picBackground;
        private PictureBox picForeground;
        private Timer marqueeTimer;

        #endregion

        #region Constructor
        public SlimProgressBar()
        {
            // UI Initialization
            InitializeComponent();

            // Program variables
            style = System.Windows.Forms.ProgressBarStyle.Blocks;

            maxValue = 100;
            minValue = 0;
            // Starting at -1 makes the later assignment Value = 0 a real change, so the setter
            // runs and dispatches the first redraw; this direct field write skips the range check.
            value = -1;     // for Blocks/Continuous styles

            marqueeSpeed = marqueeTimer.Interval;
            
            picForeground.BackColor = UiColors.Control;
            picBackground.BackColor = UiColors.ControlBackground;
            // The colors are set and the range is 0..100 by this point, so this dispatches
            // UpdateUiByPercentage(100, 0, 0) and the foreground starts at zero width.
            Value = 0;  // for Marquee style

            // Assgin Events
            marqueeTimer.Tick += new EventHandler(marqueeTimer_Tick);
        }
        #endregion

        #region Private Functions

        private void UpdateStyle(ProgressBarStyle style)
        {
            switch (style)
            {
                case ProgressBarStyle.Marquee:
                    InitializeMarqueeDimension();
                    marqueeTimer.Start();
                    break;

                case ProgressBarStyle.Blocks:
                case ProgressBarStyle.Continuous:
                default:
                    marqueeTimer.Stop();
                    UpdateUiByPercentage(maxValue, minValue, value);
                    break;
            }
        }

        /// <summary>
        /// Example: a range of 0..100, a value of 25 and a 561-pixel background give 0.25 × 561 =
        /// 140.25, cast to 140 pixels. The foreground is kept flush with the background's left
        /// edge, and properties are written only when they differ.
        /// </summary>
        private void UpdateUiByPercentage(double maxValue, double minValue, double value)
        {
            var percentage = (value - minValue) / (maxValue - minValue);
            var pictureWidth = (int)(picBackground.Width * percentage);
            var pictureLeft = picBackground.Left;

            if (picForeground.Left != pictureLeft)
            {
                picForeground.Left = pictureLeft;
            }

            if (picForeground.Width != pictureWidth)
            {
                picForeground.Width = pictureWidth;
            }
        }

        /// <summary>
        /// Collapses the foreground to zero width at the background's left edge so the marquee
        /// grows from there.
        /// </summary>
        private void InitializeMarqueeDimension()
        {
            var pictureLeft = picBackground.Left;

            if (picForeground.Left != pictureLeft)
            {
                picForeground.Left = pictureLeft;
            }

            int pictureWidth = 0;

            if (picForeground.Width != pictureWidth)
            {
                picForeground.Width = pictureWidth;
            }
        }

        /// <summary>
        /// Each tick moves the segment. With a left edge of 0, a width of 561 and a 214-pixel
        /// maximum, the segment first grows from the left edge, then slides right at full width.
        /// Once left + 214 + 3 passes 561, the left edge keeps advancing while the width shrinks to
        /// end at the right edge. After the left edge passes the right edge, the segment restarts
        /// at left 0 with width 0.
        /// </summary>
        private void UpdateUiByTime()
        {
            var allowedLeft = picBackground.Left;
            var allowedWidth = picBackground.Width;

            var maxWidth = (int)(allowedWidth * MARQUEE_WIDTH_SCALE);

            var currentLeft = picForeground.Left;
            var currentWidth = picForeground.Width;

            // At the default 20 ms interval, this 3-pixel step moves the segment about 150 pixels
            // per second.
            var delta = 3;

            if ((currentLeft + delta)> (allowedLeft + allowedWidth))
            {
                currentLeft = allowedLeft;
                currentWidth = 0;
            }

            if ((currentLeft + maxWidth + delta) > (allowedLeft + allowedWidth))
            {
                currentLeft += delta;
                currentWidth = (allowedLeft + allowedWidth) - currentLeft;
            }
            else
            {
                if (currentWidth < maxWidth)
                {
                    if ((currentWidth + delta) <= maxWidth)
                    {
                        currentWidth += delta;
                    }
                    else
                    {
                        // When the next growth step would overshoot, for example 213 + 3 = 216
                        // against a maximum of 214, the 2-pixel excess moves the left edge instead
                        // and the width is capped at 214.
                        currentLeft += (currentWidth + delta) - maxWidth;
                        currentWidth = maxWidth;
                    }
                }
                else
                {
                    currentLeft += delta;
                }
            }

            if (picForeground.Left != currentLeft)
            {
                picForeground.Left = currentLeft;
            }

            if (picForeground.Width != currentWidth)
            {
                picForeground.Width = currentWidth;
            }
        }

        private void marqueeTimer_Tick(object sender, EventArgs e)
        {
            UpdateUiByTime();
        }

        #endregion

        #region Windows Forms UI Functions

        /// <summary>
        /// The components container owns the marquee timer, so disposing it also disposes the
        /// timer.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// picForeground is anchored only to Top and Bottom, so its height follows the control
        /// while its left edge and width are left to code. It is added first and is therefore drawn
        /// over the docked background.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.picBackground = new System.Windows.Forms.PictureBox();
            this.picForeground = new System.Windows.Forms.PictureBox();
            this.marqueeTimer = new System.Windows.Forms.Timer(this.components);
            ((System.ComponentModel.ISupportInitialize)(this.picBackground)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picForeground)).BeginInit();
            this.SuspendLayout();
            // 
            // picBackground
            // 
            this.picBackground.BackColor = System.Drawing.Color.LightGray;
            this.picBackground.Dock = System.Windows.Forms.DockStyle.Fill;
            this.picBackground.Location = new System.Drawing.Point(0, 0);
            this.picBackground.Name = "picBackground";
            this.picBackground.Size = new System.Drawing.Size(561, 130);
            this.picBackground.TabIndex = 0;
            this.picBackground.TabStop = false;
            // 
            // picForeground
            // 
            this.picForeground.Anchor = (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom);
            this.picForeground.Location = new System.Drawing.Point(0, 0);
            this.picForeground.Name = "picForeground";
            this.picForeground.Size = new System.Drawing.Size(211, 130);
            this.picForeground.TabIndex = 1;
            this.picForeground.TabStop = false;
            // 
            // marqueeTimer
            // 
            this.marqueeTimer.Interval = 20;
            // 
            // SlimProgressBar
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.picForeground);
            this.Controls.Add(this.picBackground);
            this.Name = "SlimProgressBar";
            this.Size = new System.Drawing.Size(561, 130);
            ((System.ComponentModel.ISupportInitialize)(this.picBackground)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picForeground)).EndInit();
            this.ResumeLayout(false);

        }

        #endregion
    }
}
