/*
 * A user control that serves as a video view: it attaches to a controller, follows whichever data
 * model that controller currently exposes, and rewrites a text display as "position / duration"
 * when the model reports a position or duration change. Setting DataController unhooks the old
 * model and controller, then hooks the new controller and its model; when the controller raises
 * DataModelChanged, the model handlers move to the new model. Integer flags changed with
 * Interlocked drop a refresh that arrives while one of the same kind is still running. A
 * pause/resume pair records whether playback was running so that a later call can restart it.
 */
namespace ElvaRia.PlayerComponent
{
    using System;
    using System.ComponentModel;
    using System.Threading;
    using System.Windows.Forms;

    [DesignTimeVisible(false)]
    public class PlayerProgressBar : UserControl, IVideoView
    {
        /// <summary>
        /// Null means the view is detached; every method that uses it checks for null first and
        /// falls back to doing nothing, an empty string, 0 or false.
        /// </summary>
        private IVideoController videoController;
        /// <summary>
        /// The model the handlers were added to; they are removed from it even after the controller
        /// has moved on to another model.
        /// </summary>
        private Model.VideoModel hookedVideoModel;

        // UI update can be too frequent, lock is not enough.
        private int intDurationUpdateLock;
        /// <summary>
        /// Each flag is 0 or 1. Position and duration have separate flags, so a position update in
        /// progress does not suppress a duration update, and the reverse.
        /// </summary>
        private int intPositionUpdateLock;
        /// <summary>
        /// Raised to 1 only while the Pause or Play call runs inside TryToPausePlay and
        /// TryToResumePlay.
        /// </summary>
        private int intStateUpdateLock;
        /// <summary>
        /// Set to 1 by TryToPausePlay when it pauses a playing model, and cleared by
        /// TryToResumePlay after it calls Play.
        /// </summary>
        private int intResumePlayback;


        /// <summary>
        /// An explicit interface implementation, so it is reached only through an IVideoView
        /// reference.
        /// </summary>
        IVideoController IVideoView.DataController
        {
            get
            {
                return videoController;
            }
            set
            {
                // Model handlers are removed before the controller is replaced, through
                // hookedVideoModel rather than the controller. Registration then runs in the
                // reverse order: controller first, then its current model. Assigning null only
                // unhooks.
                UnregisterVideoModelEvent();
                UnregisterVideoControllerEvent();

                videoController = value;

                RegisterVideoControllerEvent();
                RegisterVideoModelEvent();
            }
        }


        /// <summary>
        /// Handles data controller changes. The data model may change after video controller is changed.
        /// </summary>
        private void RegisterVideoControllerEvent()
        {
            try
            {
                if (videoController == null)
                {
                    return;
                }

                // Removal elsewhere builds a new delegate for the same method and target; delegate
                // equality compares those, so the -= calls remove this handler.
                videoController.DataModelChanged += new EventHandler(videoController_VideoModelChanged);
            }
            catch (ThreadAbortException)
            {
                // Supress the exception.
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
            }
        }

        /// <summary>
        /// Handles data controller changes. The data model may change after video controller is changed.
        /// </summary>
        private void UnregisterVideoControllerEvent()
        {
            try
            {
                if (videoController == null)
                {
                    return;
                }

                videoController.DataModelChanged -= new EventHandler(videoController_VideoModelChanged);
            }
            catch (ThreadAbortException)
            {
                // Supress the exception.
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
            }
        }



        /// <summary>
        /// The controller may switch to a new data model, so the handlers are moved to whatever
        /// DataModel now returns. Unregistering reaches the model that was replaced.
        /// </summary>
        private void videoController_VideoModelChanged(object sender, EventArgs e)
        {
            UnregisterVideoModelEvent();
            RegisterVideoModelEvent();
        }

        private void RegisterVideoModelEvent()
        {
            try
            {
                // With no model, nothing is hooked and hookedVideoModel keeps whatever it held
                // before.
                if (videoController == null || videoController.DataModel == null)
                {
                    return;
                }

                // Stored before the handlers are added, so that a later unregister reaches this
                // exact instance even if DataModel has changed by then.
                hookedVideoModel = videoController.DataModel;
                videoController.DataModel.PlayerPositionChanged += new EventHandler<PlayerPositionChangedEventArgs>(DataModel_PlayerPositionChanged);
                videoController.DataModel.PlayerStateChanged += new EventHandler<PlayerStateChangedEventArgs>(DataModel_PlayerStateChanged);
                videoController.DataModel.VideoDurationChanged += new EventHandler<VideoDurationChangedEventArgs>(DataModel_VideoDurationChanged);
            }
            catch (ThreadAbortException)
            {
                // Supress the exception.
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
            }
        }

        private void UnregisterVideoModelEvent()
        {
            try
            {
                if (hookedVideoModel == null)
                {
                    return;
                }

                hookedVideoModel.PlayerPositionChanged -= new EventHandler<PlayerPositionChangedEventArgs>(DataModel_PlayerPositionChanged);
                hookedVideoModel.PlayerStateChanged -= new EventHandler<PlayerStateChangedEventArgs>(DataModel_PlayerStateChanged);
                hookedVideoModel.VideoDurationChanged -= new EventHandler<VideoDurationChangedEventArgs>(DataModel_VideoDurationChanged);
            }
            catch (ThreadAbortException)
            {
                // Supress the exception.
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
            }
        }

        /// <summary>
        /// Updates the progress bar UI bases on new player position.
        /// </summary>
        /// <param name="sender">The sender object.</param>
        /// <param name="e">The event argument.</param>
        protected virtual void DataModel_PlayerPositionChanged(object sender, PlayerPositionChangedEventArgs e)
        {
            // CompareExchange sets the flag to 1 and returns its previous value, so only a call
            // that found 0 goes on. A call that arrives while the flag is 1, from another thread
            // or through reentrancy, returns without updating; it is dropped, not queued.
            if (Interlocked.CompareExchange(ref intPositionUpdateLock, 1, 0) == 0)
            {
                try
                {
                    UpdateProgressBarUi();
                }
                catch (ThreadAbortException)
                {
                    // Supress the exception.
                }
                catch (Exception ex)
                {
                    Console.WriteLine(ex.ToString());
                }
                finally
                {
                    // Runs even when the update throws, so one failed refresh does not block every
                    // later position update.
                    Interlocked.Exchange(ref intPositionUpdateLock, 0);
                }
            }
        }

        /// <summary>
        /// Updates the player state UI.
        /// </summary>
        /// <param name="sender">The sender object.</param>
        /// <param name="e">The events arguments.</param>
        protected virtual void DataModel_PlayerStateChanged(object sender, PlayerStateChangedEventArgs e)
        {
            // Usually no need to update anything about the progress bar when the state has changed.
        }

        /// <summary>
        /// Refreshes the progress bar if the duration has changed.
        /// </summary>
        /// <param name="sender">The sender object.</param>
        /// <param name="e">The events arguments.</param>
        protected virtual void DataModel_VideoDurationChanged(object sender, VideoDurationChangedEventArgs e)
        {
            // Same drop-if-busy pattern as the position handler, using the duration flag. Both
            // handlers end in the same UpdateProgressBarUi call.
            if (Interlocked.CompareExchange(ref intDurationUpdateLock, 1, 0) == 0)
            {
                try
                {
                    UpdateProgressBarUi();
                }
                catch (ThreadAbortException)
                {
                    // Supress the exception.
                }
                catch (Exception ex)
                {
                    Console.WriteLine(ex.ToString());
                }
                finally
                {
                    Interlocked.Exchange(ref intDurationUpdateLock, 0);
                }
            }
        }




        /// <summary>
        /// Set by derived classes to the control whose text shows the time info. While it is null,
        /// refreshes do nothing.
        /// </summary>
        protected Control BarInfoDisplayControl
        {
            get;
            set;
        }



        public PlayerProgressBar()
        {
            this.intDurationUpdateLock = 0;
            this.intPositionUpdateLock = 0;
            this.intStateUpdateLock = 0;
            this.intResumePlayback = 0;
        }

        protected override void Dispose(bool disposing)
        {
            // Removes the model handlers before base disposal, so that model events no longer
            // reach this control.
            UnregisterVideoModelEvent();
            base.Dispose(disposing);
        }

        /// <summary>
        /// Virtual hook for derived classes. The base version only refreshes the text. It is called
        /// by both model handlers and by ResetStatus.
        /// </summary>
        protected virtual void UpdateProgressBarUi()
        {
            UpdateProgressBarInfoUi();
        }


        protected virtual string GetProgressBarInfo()
        {
            try
            {
                if (videoController == null || videoController.DataModel == null)
                {
                    return string.Empty;
                }
                // Duration is cast to long to match GetTimeString, and Position is passed as is. A
                // formatting failure returns null, which string.Format writes as an empty field.
                return string.Format("{0} / {1}", GetTimeString(videoController.DataModel.Position), GetTimeString((long)videoController.DataModel.Duration));
            }
            catch (ThreadAbortException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
                return string.Empty;
            }
        }

        private void UpdateProgressBarInfoUi()
        {
            try
            {
                if (BarInfoDisplayControl != null)
                {
                    // The text is computed on each call from the model's current values, not from
                    // the event arguments.
                    UiUtil.UpdateText(BarInfoDisplayControl, GetProgressBarInfo());
                }
            }
            catch (ThreadAbortException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
            }
        }



        /// <summary>
        /// Turns a tick count into text by dividing by 10,000,000 with integer division, which
        /// truncates fractions to whole seconds. For example, 37,250,000,000 ticks gives 3725
        /// seconds, then 1 hour, 125 seconds left, 2 minutes, 5 seconds, so "01:02:05".
        /// </summary>
        private string GetTimeString(long lngTimeTick)
        {
            int intHr = 0;
            int intMin = 0;
            int intSec = 0;
            long lngTemp = 0;
            string strTimeString = null;

            try
            {
                lngTemp = lngTimeTick / 1000 / 1000 / 10;
                intHr = (int)(lngTemp / 60 / 60);
                // Subtracting whole hours and then whole minutes leaves the remainders. In the
                // example, 3725 − 3600 = 125, then 125 − 120 = 5.
                lngTemp -= intHr * 60 * 60;

                intMin = (int)(lngTemp / 60);
                lngTemp -= intMin * 60;

                intSec = (int)(lngTemp);

                // Below one hour the hour field is the literal "00", so the output always has
                // three fields. For example, 905,000,000 ticks gives 90 seconds and "00:01:30".
                // PadLeft never shortens a value, so 100 hours or more prints three hour digits.
                if (intHr > 0)
                {
                    strTimeString = string.Format("{0}:{1}:{2}", intHr.ToString().PadLeft(2, '0'), intMin.ToString().PadLeft(2, '0'), intSec.ToString().PadLeft(2, '0'));
                }
                else
                {
                    strTimeString = string.Format("00:{0}:{1}", intMin.ToString().PadLeft(2, '0'), intSec.ToString().PadLeft(2, '0'));
                }
                return strTimeString;
            }
            catch (ThreadAbortException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
                return null;
            }
        }

        /// <summary>
        /// Returns a fraction from 0 to 1, not a value out of 100. For example, Position 30 with
        /// Duration 120 gives 0.25. A position past the duration is clamped to 1, a negative ratio
        /// to 0, and a missing model or an error gives 0.
        /// </summary>
        protected double GetCurrentPercentage()
        {
            double dblCurrentPercentage = 0;
            try
            {
                if (videoController == null || videoController.DataModel == null)
                {
                    return 0;
                }

                // When Duration is 0 the result stays 0, and a division by zero is never
                // attempted.
                if (videoController.DataModel.Duration != 0)
                {
                    dblCurrentPercentage = Convert.ToDouble(videoController.DataModel.Position) / Convert.ToDouble(videoController.DataModel.Duration);
                }

                if (dblCurrentPercentage < 0)
                {
                    dblCurrentPercentage = 0;
                }
                else if (dblCurrentPercentage > 1)
                {
                    dblCurrentPercentage = 1;
                }

                return dblCurrentPercentage;
            }
            catch (ThreadAbortException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
                return 0;
            }
        }

        /// <summary>
        /// Seeks to 0 and sets the duration to 0 through the controller, then refreshes. Without a
        /// controller it only refreshes, and GetProgressBarInfo then returns an empty string, which
        /// clears the display.
        /// </summary>
        public virtual void ResetStatus()
        {
            try
            {
                if (videoController != null)
                {
                    videoController.SeekTo(0);
                    videoController.ChangeDuration(0);
                }
                UpdateProgressBarUi();
            }
            catch (ThreadAbortException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
            }
        }



        /// <summary>
        /// Returns true only when the model reported Playing and Pause was called. The resume flag
        /// is set before Pause, so it stays 1 even if Pause throws.
        /// </summary>
        protected bool TryToPausePlay()
        {
            try
            {
                if (videoController != null && videoController.DataModel != null)
                {
                    if (videoController.DataModel.PlayerState == PlayerWrappedState.Playing)
                    {
                        // Mark as need to resume playback.
                        Interlocked.Exchange(ref intResumePlayback, 1);

                        Interlocked.Exchange(ref intStateUpdateLock, 1);
                        videoController.Pause();
                        Interlocked.Exchange(ref intStateUpdateLock, 0);

                        return true;
                    }
                }
                return false;
            }
            catch (ThreadAbortException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
                return false;
            }

        }


        /// <summary>
        /// Calls Play whenever an earlier pause was recorded, without checking the current state.
        /// The resume flag is cleared only after Play returns, so if Play throws, the flag stays 1
        /// and a later call tries again.
        /// </summary>
        protected bool TryToResumePlay()
        {
            try
            {
                if (videoController == null)
                {
                    return false;
                }

                if (intResumePlayback > 0)
                {
                    Interlocked.Exchange(ref intStateUpdateLock, 1);
                    videoController.Play();
                    Interlocked.Exchange(ref intStateUpdateLock, 0);

                    Interlocked.Exchange(ref intResumePlayback, 0);

                    return true;
                }
                return false;
            }
            catch (ThreadAbortException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
                return false;
            }

        }

        /// <summary>
        /// Sets Name between SuspendLayout and ResumeLayout(false); passing false applies no
        /// pending layout at that point.
        /// </summary>
        private void InitializeComponent()
        {
            this.SuspendLayout();
            this.Name = "PlayerProgressBar";
            this.ResumeLayout(false);
        }

    }
}
