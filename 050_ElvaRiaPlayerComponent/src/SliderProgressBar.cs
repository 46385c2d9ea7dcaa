/*
 * Shows the playback position on a MediaSlider next to a time label, and turns user drags on the
 * slider into seeks. Pressing the mouse on the slider sets intSeeking and asks the base class to
 * pause; releasing it clears the flag and asks the base class to resume. While intSeeking is set,
 * each slider value change is scaled to the model's Duration and passed to SeekTo.
 * UpdateProgressBarUi moves the slider the other way, from GetCurrentPercentage. Both paths take
 * intPositionUpdateLock first, so while one of them holds it the other skips its slider work.
 */
using System;
using System.Drawing;
using System.Threading;
using System.Windows.Forms;
namespace ElvaRia.PlayerComponent {
    [System.ComponentModel.DesignTimeVisibleAttribute(false)]
    public class SliderProgressBar : PlayerProgressBar {
        /// <summary>
        /// Number of decimal places the slider fraction is rounded to, so a seek lands on a 1% step
        /// of Duration.
        /// </summary>
        private const int DEFAULT_ACCURACY = 2;
        /// <summary>
        /// Slider range used at run time; it replaces the Maximum of 10 that InitializeComponent
        /// sets.
        /// </summary>
        private const int DEFAULT_MAX_PROGRESS = 5000;
        private const double SEEK_STEP = 0.1;
        /// <summary>
        /// 1 while a mouse button is held down on the slider, 0 otherwise; sldProgress_ValueChanged
        /// seeks only while it is 1.
        /// </summary>
        private int intSeeking;
        /// <summary>
        /// 0 when free, 1 while a seek or a programmatic slider update runs; it is taken with
        /// CompareExchange and released in finally blocks.
        /// </summary>
        private int intPositionUpdateLock;
        private System.ComponentModel.IContainer components;
        private MediaSlider sldProgress;
        private Label lblProgressInfo;
        /// <summary>
        /// InitializeComponent has to run first because it creates sldProgress and lblProgressInfo,
        /// which the next lines use; the UiColors values then replace the designer colors.
        /// </summary>
        public SliderProgressBar() {
            InitializeComponent();
            InitializeMediaSliderUi();
            this.BarInfoDisplayControl = lblProgressInfo;
            intSeeking = 0;
            intPositionUpdateLock = 0;
            sldProgress.Minimum = 0;
            sldProgress.Maximum = DEFAULT_MAX_PROGRESS;
        }
        private void InitializeMediaSliderUi() {
            sldProgress.ButtonAccentColor = UiColors.MediaSlider;
            sldProgress.ButtonBorderColor = UiColors.MediaSlider;
            sldProgress.ButtonColor = UiColors.MediaSliderActive;
            sldProgress.TrackFillColor = UiColors.MediaSliderProgress;
            sldProgress.TrackProgressColor = UiColors.MediaSliderProgress;
        }
        /// <summary>
        /// Marks the start of a user drag so that value changes turn into seeks, then asks the base
        /// class to pause playback.
        /// </summary>
        private void sldProgress_MouseDown(object sender, MouseEventArgs e) {
            try {
                System.Threading.Interlocked.Exchange(ref intSeeking, 1);
                TryToPausePlay();
            } catch (System.Threading.ThreadAbortException) {
            } catch (Exception ex) {
                System.Console.WriteLine(ex.ToString());
            }
        }
        /// <summary>
        /// Ends the drag, so later value changes (such as those from UpdateProgressBarUi) no longer
        /// seek, and asks the base class to resume.
        /// </summary>
        private void sldProgress_MouseUp(object sender, MouseEventArgs e) {
            try {
                System.Threading.Interlocked.Exchange(ref intSeeking, 0);
                TryToResumePlay();
            } catch (System.Threading.ThreadAbortException) {
            } catch (Exception ex) {
                System.Console.WriteLine(ex.ToString());
            }
        }
        private void sldProgress_ValueChanged(object sender, EventArgs e) {
            long newPosition = 0;
            double dblPositionViewPercent = 0;
            IVideoView lpThisVideoPlayer = this;
            try {
                // Leaves without seeking when there is no controller or model, when no drag is in
                // progress, or when another path already holds intPositionUpdateLock.
                if (lpThisVideoPlayer.DataController == null || lpThisVideoPlayer.DataController.DataModel == null ||
                    intSeeking <= 0 ||
                    System.Threading.Interlocked.CompareExchange(ref intPositionUpdateLock, 1, 0) != 0) {
                    return;
                }
                try {
                    // Multiplying by 1d forces a floating-point division. Example: Value 2537 with
                    // Maximum 5000 gives 0.5074, which rounds to 0.51; with Duration 200, SeekTo
                    // receives 102.
                    dblPositionViewPercent = sldProgress.Value * 1d / sldProgress.Maximum;
                    dblPositionViewPercent = Math.Round(dblPositionViewPercent, DEFAULT_ACCURACY);
                    newPosition = (long)Math.Round(lpThisVideoPlayer.DataController.DataModel.Duration * dblPositionViewPercent, 0);
                    lpThisVideoPlayer.DataController.SeekTo(newPosition);
                } finally {
                    // Released in finally, so an exception from SeekTo still frees the lock for
                    // the next update.
                    System.Threading.Interlocked.Exchange(ref intPositionUpdateLock, 0);
                }
            } catch (System.Threading.ThreadAbortException) {
            } catch (Exception ex) {
                System.Console.WriteLine(ex.ToString());
            }
        }
        protected override void UpdateProgressBarUi() {
            int newValue = 0;
            try {
                if (System.Threading.Interlocked.CompareExchange(ref intPositionUpdateLock, 1, 0) == 0) {
                    try {
                        // The fraction is rounded up: at 12.345% and Maximum 5000 the product is
                        // 617.25, which becomes 618. The clamp below keeps percentages outside
                        // 0..1 within the slider range.
                        newValue = (int)Math.Ceiling(sldProgress.Maximum * (float)GetCurrentPercentage());
                        if (newValue > sldProgress.Maximum) {
                            newValue = sldProgress.Maximum;
                        } else if (newValue < sldProgress.Minimum) {
                            newValue = sldProgress.Minimum;
                        }
                        UiUtil.UpdateValue(sldProgress, newValue);
                    } catch (System.Threading.ThreadAbortException abortEx) {
                        throw abortEx;
                    } catch (Exception ex) {
                        Console.WriteLine(ex.ToString());
                    } finally {
                        Interlocked.Exchange(ref intPositionUpdateLock, 0);
                    }
                }
            } catch (System.Threading.ThreadAbortException abortEx) {
                throw abortEx;
            } catch (Exception ex) {
                System.Console.WriteLine(ex.ToString());
            }
            // Runs whether or not the slider was moved, including when a seek held the lock.
            base.UpdateProgressBarUi();
        }
        protected override void Dispose(bool disposing) {
            if (disposing && (components != null)) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
        /// <summary>
        /// Designer layout. The Maximum and colors set here are overwritten by the constructor, and
        /// the three slider handlers are attached here.
        /// </summary>
        private void InitializeComponent() {
            this.sldProgress = new MediaSlider();
            this.lblProgressInfo = new Label();
            this.SuspendLayout();
            // sldProgress
            this.sldProgress.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            this.sldProgress.Animated = true;
            this.sldProgress.AnimationSize = 0.2F;
            this.sldProgress.AnimationSpeed = MediaSlider.AnimateSpeed.Slow;
            this.sldProgress.AutoScrollMargin = new Size(0, 0);
            this.sldProgress.AutoScrollMinSize = new Size(0, 0);
            this.sldProgress.BackColor = SystemColors.Control;
            this.sldProgress.BackgroundImage = null;
            this.sldProgress.ButtonAccentColor = Color.SkyBlue;
            this.sldProgress.ButtonBorderColor = Color.Azure;
            this.sldProgress.ButtonColor = Color.RoyalBlue;
            this.sldProgress.ButtonCornerRadius = 4u;
            this.sldProgress.ButtonSize = new Size(10, 16);
            this.sldProgress.ButtonStyle = MediaSlider.ButtonType.RoundedRectOverlap;
            this.sldProgress.ContextMenuStrip = null;
            this.sldProgress.LargeChange = 2;
            this.sldProgress.Location = new Point(0, 0);
            this.sldProgress.Margin = new Padding(0);
            this.sldProgress.Maximum = 10;
            this.sldProgress.Minimum = 0;
            this.sldProgress.Name = "sldProgress";
            this.sldProgress.Orientation = Orientation.Horizontal;
            this.sldProgress.ShowButtonOnHover = false;
            this.sldProgress.Size = new Size(306, 13);
            this.sldProgress.SliderFlyOut = MediaSlider.FlyOutStyle.None;
            this.sldProgress.SmallChange = 1;
            this.sldProgress.SmoothScrolling = true;
            this.sldProgress.TabIndex = 0;
            this.sldProgress.TickColor = Color.DarkGray;
            this.sldProgress.TickStyle = TickStyle.None;
            this.sldProgress.TickType = MediaSlider.TickMode.Standard;
            this.sldProgress.TrackBorderColor = Color.Transparent;
            this.sldProgress.TrackDepth = 4;
            this.sldProgress.TrackFillColor = Color.Transparent;
            this.sldProgress.TrackProgressColor = Color.Transparent;
            this.sldProgress.TrackShadow = false;
            this.sldProgress.TrackShadowColor = Color.Transparent;
            this.sldProgress.TrackStyle = MediaSlider.TrackType.Progress;
            this.sldProgress.Value = 0;
            this.sldProgress.ValueChanged += new MediaSlider.ValueChangedDelegate(this.sldProgress_ValueChanged);
            this.sldProgress.MouseDown += new MouseEventHandler(this.sldProgress_MouseDown);
            this.sldProgress.MouseUp += new MouseEventHandler(this.sldProgress_MouseUp);
            // lblProgressInfo
            this.lblProgressInfo.Anchor = AnchorStyles.Top | AnchorStyles.Right;
            this.lblProgressInfo.AutoSize = true;
            this.lblProgressInfo.Location = new Point(309, 0);
            this.lblProgressInfo.Name = "lblProgressInfo";
            this.lblProgressInfo.Size = new Size(102, 13);
            this.lblProgressInfo.TabIndex = 2;
            this.lblProgressInfo.Text = "00:00:00 / 00:00:00";
            // SliderProgressBar
            this.AutoScaleDimensions = new SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.Controls.Add(this.lblProgressInfo);
            this.Controls.Add(this.sldProgress);
            this.Name = "SliderProgressBar";
            this.Size = new Size(411, 13);
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
