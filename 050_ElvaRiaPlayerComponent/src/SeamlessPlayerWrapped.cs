/*
 * Wraps a SeamlessPlayer that draws into a WinForms control and keeps it in step with a video
 * controller's model and an audio controller's model. Model events flow inward: a new data
 * provider rebuilds the player, a selected clip loads that clip, and state, position, volume and
 * mute changes are applied to the player. A thread-pool timer flows the other way, pushing the
 * player's duration, position and end-of-clip stops back to the video controller. Integer flags
 * switched with Interlocked act as re-entry guards, so an update this class pushes to a model is
 * not echoed back into the player. The player exists only while a render control and a non-empty
 * data list are both present, and every rebuild goes through DisposePlayer first.
 */
using System;
using System.IO;
using System.Windows.Forms;
using System.ComponentModel;
using System.Threading;

using CaptureAndConvert.Utilities;
using ElvaRia.Player;

namespace ElvaRia.PlayerComponent
{
    /// <summary>
    /// Implements both view interfaces, so one instance can be handed to a video controller and to
    /// an audio controller; assigning each DataController property attaches it to that controller's
    /// current and later models.
    /// </summary>
    [DesignTimeVisible(true)]
    public class SeamlessPlayerWrapped : Component, IVideoView, IAudioView
    {
        #region private defined constants

        /// <summary>
        /// Default period of the progress monitor timer; System.Threading.Timer takes it in
        /// milliseconds.
        /// </summary>
        private const int DEFAULT_PLAYER_MONITOR_INTERVAL = 100;

        #endregion

        #region private fields

        /// <summary>
        /// Mute flag as last applied to the player; DisposePlayer resets it to false.
        /// </summary>
        private bool blMute;
        /// <summary>
        /// Requested volume as a fraction from 0 to 1, kept while muted so unmuting can restore it.
        /// </summary>
        private double dblCntVolume;
        /// <summary>
        /// Index of the clip the player is positioned on, or -1 when there is none or a switch is
        /// in progress.
        /// </summary>
        private int clipIndex;
        /// <summary>
        /// Set to 1 while a monitor tick runs, so a tick that overlaps the previous one skips its
        /// work.
        /// </summary>
        private int monitorProcessing;
        /// <summary>
        /// Period of the monitor timer; a change only takes effect when the timer is recreated.
        /// </summary>
        private int intPrgMonitorInterval;
        /// <summary>
        /// Position sent on the last monitor tick; -1 means none, so the first tick after a reset
        /// always reports, even a position of 0.
        /// </summary>
        private long lngLastPosition;
        private Object objTimerState;
        private System.Threading.Timer hdlPlayerMonitorTimer;
        private Control hdlCtrlRender;
        /// <summary>
        /// Null whenever no clip data or no render control is available; every operation checks for
        /// that first.
        /// </summary>
        private SeamlessPlayer hdlPlayer;
        private IVideoController videoController;
        private IAudioController audioController;
        /// <summary>
        /// The models the handlers were added to; they are removed from them even after a controller
        /// has moved on to another model.
        /// </summary>
        private Model.VideoModel hookedVideoModel;
        private Model.AudioModel hookedAudioModel;
        /// <summary>
        /// True once the current clip's positive duration has been sent to the video controller, so
        /// it is sent once per clip.
        /// </summary>
        private bool blDurationUpdated;
        /// <summary>
        /// Re-entry flags: 0 means free and 1 means held; each handler takes its flag with
        /// CompareExchange and drops the event if the flag is already held.
        /// </summary>
        private int intDataProviderUpdateLock;
        private int intSelectedClipChangedLock;
        private int intDurationUpdateLock;
        private int intPositionUpdateLock;
        private int intStateUpdateLock;
        private int intMuteUpdateLock;
        private int intVolumeUpdateLock;
        /// <summary>
        /// Data source the current player was built from; it is reused when the render panel is
        /// replaced.
        /// </summary>
        private IDataSourceProvider dataProvider;

        #endregion

        #region private properties

        /// <summary>
        /// Reduces the player's detailed state to three values: buffering and seeking count as
        /// Playing, and failed, unknown or unreadable states count as Stopped.
        /// </summary>
        private PlayerWrappedState PlayerState
        {
            get
            {
                try
                {
                    if (null == hdlPlayer)
                        return PlayerWrappedState.Stopped;

                    if (hdlPlayer.GetState() == CVPlayerState.Playing)
                        return PlayerWrappedState.Playing;
                    else if (hdlPlayer.GetState() == CVPlayerState.Paused)
                        return PlayerWrappedState.Paused;
                    else if (hdlPlayer.GetState() == CVPlayerState.Buffering)
                        return PlayerWrappedState.Playing;
                    else if (hdlPlayer.GetState() == CVPlayerState.Seeking)
                        return PlayerWrappedState.Playing;
                    else if (hdlPlayer.GetState() == CVPlayerState.Failed)
                        return PlayerWrappedState.Stopped;
                    else return PlayerWrappedState.Stopped;
                }
                catch (ThreadAbortException e){ throw e;}
                catch (Exception e) 
                { 
                    Console.WriteLine(e.ToString());
                    return PlayerWrappedState.Stopped;
                }
            }
        }

        /// <summary>
        /// Zero whenever there is no player, no clip index, the clip at clipIndex is not loaded, or
        /// the player has failed; otherwise the current clip's length.
        /// </summary>
        private double Duration
        {
            get
            {
                try
                {
                    if (null == hdlPlayer)
                        return 0;
                    if (clipIndex < 0)
                        return 0;
                    if(false == hdlPlayer.IsClipLoaded(clipIndex))
                        return 0;
                    if (hdlPlayer.GetState() == CVPlayerState.Failed)
                        return 0;

                    return hdlPlayer.GetCurrentClip().Duration;
                }
                catch (ThreadAbortException e){ throw e;}
                catch (Exception e) 
                { 
                    Console.WriteLine(e.ToString());
                    return 0;
                }
            }
        }

        /// <summary>
        /// return the position of playback in milisecond
        /// </summary>
        private long Position
        {
            get
            {
                try
                {
                    if (null == hdlPlayer)
                        return 0;
                    if (hdlPlayer.GetState() == CVPlayerState.Failed)
                        return 0;

                    // Position within the current segment; like Duration, it reads 0 on a failed
                    // player or on any error.
                    return hdlPlayer.SegmentPosition;
                }
                catch (ThreadAbortException e){ throw e;}
                catch (Exception e) 
                { 
                    Console.WriteLine(e.ToString());
                    return 0;
                }
            }
            // Ignored with no player, no current clip, a negative value, or a clip that is not
            // loaded; otherwise seeks inside the clip at clipIndex.
            set
            {
                try
                {
                    if (null == hdlPlayer)
                        return;
                    if (clipIndex < 0)
                        return;
                    if (value < 0)
                        return;
                    if (clipIndex >= 0 && hdlPlayer.IsClipLoaded(clipIndex))
                        hdlPlayer.GoToCurrentPositionWithinClip(clipIndex, value);
                }
                catch(ThreadAbortException)
                { }
                catch (Exception e) 
                { 
                    Console.WriteLine(e.ToString());
                }
            }
        }

        private bool Mute
        {
            get
            {
                return blMute;
            }
            // Acts only on a change of value; muting sends the volume floor returned for 0, and
            // unmuting re-sends the stored dblCntVolume.
            set
            {
                try
                {
                    if (value != blMute)
                    {
                        blMute = value;
                        if (blMute)
                            hdlPlayer.SetAudioVolume(GetVolumeValue(0));
                        else
                            hdlPlayer.SetAudioVolume(GetVolumeValue(dblCntVolume));
                    }
                }
                catch (ThreadAbortException)
                { }
                catch (Exception e) 
                {
                    Console.WriteLine(e.ToString());
                }
            }
        }

        private double Volume
        {
            get
            {
                return dblCntVolume;
            }
            // Needs a player and a video model with a selected clip; otherwise the request is
            // dropped without storing the value.
            set
            {
                if (null == hdlPlayer)
                    return;
                if (null == videoController || null == videoController.DataModel)
                    return;
                if (videoController.DataModel.SelectedClipIndex < 0)
                    return;

                // Clamps into 0..1, so 1.4 becomes 1 and -0.2 becomes 0; while muted the value is
                // only stored and is applied on unmute.
                if (value < 0)
                    value = 0;
                if (value > 1)
                    value = 1;

                if (value != dblCntVolume)
                {
                    try
                    {
                        dblCntVolume = value;
                        if (false == blMute)
                        {
                            hdlPlayer.SetAudioVolume(GetVolumeValue(dblCntVolume));
                        }
                    }
                    catch (ThreadAbortException)
                    { }
                    catch (Exception e)
                    {
                        Console.WriteLine(e.ToString());
                    }
                }
            }
        }

        /// <summary>
        /// A non-positive period is ignored; a positive one recreates the timer so the new period
        /// is used.
        /// </summary>
        private int ProgressMonitorInterval
        {
            get
            {
                return intPrgMonitorInterval;
            }
            set
            {
                if (value > 0)
                {
                    intPrgMonitorInterval = value;
                    InitializePlayerProgressMonitor();
                }
            }
        }

        #endregion

        #region public properties

        public Control RenderPanel
        {
            get
            {
                return hdlCtrlRender;
            }
            // The old player is disposed before the field changes because DisposePlayer unhooks
            // its handlers from hdlCtrlRender; it then rebuilds from the last data provider, and a
            // null control is ignored.
            set
            {
                if (null != value)
                {
                    DisposePlayer();
                    hdlCtrlRender = value;
                    InitializePlayer(dataProvider);
                }
            }
        }

        #endregion

        #region constructors

        /// <summary>
        /// Creates no player; one is built only when a data provider with clips arrives and a
        /// render control is set.
        /// </summary>
        public SeamlessPlayerWrapped()
        {
            intDataProviderUpdateLock = 0;
            intSelectedClipChangedLock = 0;
            intDurationUpdateLock = 0;
            intPositionUpdateLock = 0;
            intStateUpdateLock = 0;
            intMuteUpdateLock = 0;
            intVolumeUpdateLock = 0;
            monitorProcessing = 0;
            intPrgMonitorInterval = DEFAULT_PLAYER_MONITOR_INTERVAL;
            clipIndex = -1;
            blDurationUpdated = false;
            lngLastPosition = -1;
            dblCntVolume = 0;
            blMute = false;
            objTimerState = new Object();
            hdlCtrlRender = null;
            hdlPlayer = null;
            videoController = null;
            audioController = null;
            dataProvider = null;
        }

        /// <summary>
        /// Stores the render control without building a player; a null control is rejected with
        /// NullReferenceException.
        /// </summary>
        public SeamlessPlayerWrapped(Control lpHdlRenderControl)
            : this()
        {
            if (null == lpHdlRenderControl)
                throw new NullReferenceException("Player render panel cannot be null.");
            hdlCtrlRender = lpHdlRenderControl;
        }

        /// <summary>
        /// Tears down the player and timer first, then detaches from the video and audio models, so
        /// no model event reaches a half-released player.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            DisposePlayer();
            UnregisterVideoModelEvent();
            UnregisterAudioModelEvent();
            base.Dispose(disposing);
        }

        #endregion

        #region player method

        /// <summary>
        /// initialize object of SeamlessPlayer
        /// </summary>
        private void InitializePlayer(IDataSourceProvider newDataProvider)
        {
            // Always disposes the existing player first; with a null or empty data list or no
            // render control it returns with no player, and dataProvider keeps its old value
            // because it is assigned only after a successful build.
            try
            {
                DisposePlayer();
                if (null == newDataProvider ||
                    null == newDataProvider.DataList ||
                    0 == newDataProvider.DataList.Count)
                    return;
                if (null == hdlCtrlRender)
                    return;

                // The player renders into the control's window handle and is sized for one slot
                // per data list entry.
                hdlPlayer = new SeamlessPlayer(hdlCtrlRender.Handle.ToInt32(), newDataProvider.DataList.Count, AppSource.CvWebPlayer);

                hdlPlayer.DShowEventCallback = new DShowEvent(OnDShowEvent);
                hdlPlayer.OnDebugMsgEvent += new DebugMsgEventHandler(OnDebugMsgEvent);
                hdlPlayer.OnFailureEvent += new FailureEventHandler(OnFailureEvent);
                // Render control events trigger repaints of the video surface; these handlers read
                // the hdlPlayer field, so they also reach a player rebuilt later on clip change.
                hdlCtrlRender.LocationChanged += new EventHandler(OnRenderControlLocationChanged);
                hdlCtrlRender.Invalidated += new InvalidateEventHandler(OnRenderControlInvalidated);
                hdlCtrlRender.Paint += new PaintEventHandler(OnRenderControlPaint);
                hdlCtrlRender.Resize += new EventHandler(OnRenderControlResized);
                hdlCtrlRender.Validated += new EventHandler(OnRenderControlValidated);
                
                // The top-level ancestor's LocationChanged is hooked as well, so moving the whole
                // window also repaints the video.
                Control ctrlParent = GetGrandParent(hdlCtrlRender);
                ctrlParent.LocationChanged += new EventHandler(OnRenderControlLocationChanged);

                // The playback window starts at the control's current size; later resizes go
                // through OnRenderControlResized.
                hdlPlayer.SetPlaybackWindowSize(hdlCtrlRender.Width, hdlCtrlRender.Height);

                // The timer starts only after the player is ready; errors are logged and rethrown
                // to the caller.
                dataProvider = newDataProvider;
                InitializePlayerProgressMonitor();
            }
            catch (Exception e) 
            { 
                Console.WriteLine(e.ToString());
                throw e;
            }
        }

        private void OnDShowEvent(int eventCode, int param1, int param2)
        {
            // Routes the player's DirectShow event codes to three handlers; any other code is
            // ignored.
            switch (eventCode)
            {
                case 32780:
                    OnClipBoundaryInSeekingEvent();
                    break;
                case 1:
                    OnEndOfVideoEvent();
                    break;
                case 32779:
                    OnStartOfVideoInSeekingEvent();
                    break;
            }
        }

        private void DisposePlayer()
        {
            // Safe to call repeatedly: the timer is disposed first so no new ticks start, and the
            // player block is skipped when hdlPlayer is already null.
            try
            {
                //
                // dispose the resources of progress monitor
                // 
                DisposePlayerProgressMonitor();

                // 
                // dispose the resources of player
                //
                if (null != hdlPlayer)
                {
                    // Unsubscribing with new delegate instances works because delegates with the
                    // same target and method compare equal.
                    hdlPlayer.DShowEventCallback = null;
                    hdlPlayer.OnFailureEvent -= new FailureEventHandler(OnFailureEvent);

                    // The render control must still be the one the handlers were added to, which
                    // is why callers dispose before replacing hdlCtrlRender.
                    hdlCtrlRender.LocationChanged -= new EventHandler(OnRenderControlLocationChanged);
                    hdlCtrlRender.Invalidated -= new InvalidateEventHandler(OnRenderControlInvalidated);
                    hdlCtrlRender.Paint -= new PaintEventHandler(OnRenderControlPaint);
                    hdlCtrlRender.Resize -= new EventHandler(OnRenderControlResized);
                    hdlCtrlRender.Validated -= new EventHandler(OnRenderControlValidated);

                    Control ctrlParent = GetGrandParent(hdlCtrlRender);
                    ctrlParent.LocationChanged -= new EventHandler(OnRenderControlLocationChanged);

                    hdlPlayer.Dispose();
                    hdlPlayer = null;

                    // Resets all per-player state, so the next player starts with no clip, no
                    // reported duration, an unreported position, volume 0 and unmuted.
                    clipIndex = -1;
                    blDurationUpdated = false;
                    lngLastPosition = -1;
                    dblCntVolume = 0;
                    blMute = false;
                    System.GC.Collect();
                }
            }
            catch (Exception e) 
            { 
                Console.WriteLine(e.ToString());
                throw e;
            };
        }

        #endregion

        #region player progress monitor

        private void InitializePlayerProgressMonitor()
        {
            try
            {
                DisposePlayerProgressMonitor();
                // Due time 0 fires the first tick at once, then every intPrgMonitorInterval
                // milliseconds on a thread-pool thread.
                hdlPlayerMonitorTimer = new System.Threading.Timer(PlayerMonitorTimerCallback, objTimerState, 0, intPrgMonitorInterval);
            }
            catch (ThreadAbortException e) { throw e; }
            catch (Exception e)
            {
                Console.WriteLine(e.ToString());
            }
        }

        private void DisposePlayerProgressMonitor()
        {
            try
            {
                // Leaves the field null in every case, so InitializePlayerProgressMonitor can
                // always recreate the timer.
                if (null != hdlPlayerMonitorTimer)
                    hdlPlayerMonitorTimer.Dispose();
                hdlPlayerMonitorTimer = null;
            }
            catch (ThreadAbortException e) { throw e; }
            catch (Exception e)
            {
                Console.WriteLine(e.ToString());
            }
        }

        #endregion

        #region player operation

        private void Play()
        {
            try
            {
                if (null == hdlPlayer)
                    return;

                // Already Playing, including buffering or seeking, is left alone; otherwise
                // playback starts asynchronously and the surface is repainted.
                if ((PlayerState & PlayerWrappedState.Playing) == PlayerWrappedState.Playing)
                { }
                else
                {
                    hdlPlayer.ASyncPlay();
                    hdlPlayer.Repaint();
                }
            }
            catch (Exception e) 
            { 
                Console.WriteLine(e.ToString());
            }
        }

        private void Pause()
        {
            try
            {
                if (null == hdlPlayer)
                    return;

                // Pauses only while the wrapped state reads Playing, which also covers buffering
                // and seeking.
                if((int)(PlayerState & PlayerWrappedState.Playing) > 0)
                    hdlPlayer.Pause();
            }
            catch (Exception e) 
            { 
                Console.WriteLine(e.ToString());
            }
        }

        private void Stop()
        {
            try
            {
                if (null == hdlPlayer)
                    return;

                // A player reported Stopped, which includes Failed, gets no Stop call.
                if ((PlayerState & PlayerWrappedState.Stopped) == PlayerWrappedState.Stopped)
                { }
                else
                {
                    hdlPlayer.Stop();
                }
            }
            catch (Exception e) 
            { 
                Console.WriteLine(e.ToString());
            }
        }

        /// <summary>
        /// Converts a 0..1 fraction to the player's logarithmic volume scale: 3000 units per factor
        /// of ten.
        /// </summary>
        private int GetVolumeValue(double dblPercentage)
        {
            // Math.Log of 0 is negative infinity, so zero and below map to a fixed floor instead.
            if(dblPercentage <= 0)
                return -10000;
            // For example 1 gives 0, 0.5 gives log10(0.5) × 3000 ≈ -903.09, rounded to -903, and
            // 0.1 gives -3000.
            return (int)Math.Round((Math.Log(dblPercentage, 10) * 3000), 0);
        }

        private double GetVolumePercentage(int intVolumeValue)
        {
            return Math.Pow(10, intVolumeValue * 1.0 / 3000);
        }

        #endregion

        #region player callback methods

        private void OnClipBoundaryInSeekingEvent()
        { }

        private void OnDebugMsgEvent(String para)
        { }

        /// <summary>
        /// Reached when the player reports end of video; it tells the video controller to stop.
        /// </summary>
        private void OnEndOfVideoEvent()
        {
            // Holding intStateUpdateLock while calling Stop makes DataModel_PlayerStateChanged
            // skip the resulting state change, so the player is not paused and rewound by its own
            // report; if the lock is already held, the event is dropped.
            if (Interlocked.CompareExchange(ref intStateUpdateLock, 1, 0) == 0)
            {
                try
                {
                    try
                    {
                        if (null != videoController)
                        {
                            videoController.Stop();
                        }
                    }
                    catch (ThreadAbortException)
                    { }
                    catch (Exception e)
                    {
                        Console.WriteLine(e.ToString());
                    }
                }
                finally { Interlocked.Exchange(ref intStateUpdateLock, 0); }
            }
        }

        private void OnFailureEvent(SeamlessPlayerException spe)
        { }

        private void OnStartOfVideoInSeekingEvent()
        { }

        /// <summary>
        /// 
        /// Thread Synchronization
        /// 
        /// --- lock when update position ---
        /// (1) When position is updated in the code of monitor timer callback, the callback is temporarily 
        /// terminated. 
        /// (2) When position is updated in the property viewSynchronizer.PlayerPositionChanged, this callback 
        /// is temporarily terminated.
        /// 
        /// --- lock when update state ---
        /// Similarlly for state updating.
        /// 
        /// --- lock when update duration ---
        /// Similarlly for duration updating.
        /// 
        /// ---use interlocked instead of lock (Monitor.Enter/Exit, Object.Lock)---
        /// Monitoring calback will not be nested because timer will not callback while last time callback is on proceeding.
        /// </summary>
        private void PlayerMonitorTimerCallback(Object state)
        {
            // Each tick runs on a thread-pool thread and does nothing until both a player and a
            // video controller exist.
            try
            {
                if (null == hdlPlayer ||
                    null == videoController)
                    return;

                // A tick that starts while the previous one is still running returns without doing
                // anything; the finally always releases the flag.
                if (Interlocked.CompareExchange(ref monitorProcessing, 1, 0) == 0)
                {
                    try
                    {
                        try
                        {
                            /// Duration decides Progress Maximum
                            if (false == blDurationUpdated &&
                                Duration > 0)
                            {
                                // The first positive duration seen for a clip sets the
                                // controller's maximum; blDurationUpdated then blocks repeats
                                // until a clip switch or player reset clears it.
                                Interlocked.Exchange(ref intDurationUpdateLock, 1);
                                videoController.ChangeDuration(Duration);
                                Interlocked.Exchange(ref intDurationUpdateLock, 0);
                                blDurationUpdated = true;
                            }
                            else if (true == blDurationUpdated &&
                                Position == 0 &&
                                Duration == 0)
                            {
                                // A duration already reported that has since dropped to 0 with
                                // position 0 is treated as the clip going away: the model is
                                // stopped under the state lock and the duration is re-armed.
                                Interlocked.Exchange(ref intStateUpdateLock, 1);
                                videoController.Stop();
                                Interlocked.Exchange(ref intStateUpdateLock, 0);
                                blDurationUpdated = false;
                            }

                            // A position change is pushed to the model under
                            // intPositionUpdateLock, so DataModel_PlayerPositionChanged ignores
                            // the echo instead of seeking the player again.
                            if (Position != lngLastPosition)
                            {
                                Interlocked.Exchange(ref intPositionUpdateLock, 1);
                                videoController.SeekTo(Position);
                                Interlocked.Exchange(ref intPositionUpdateLock, 0);
                            }
                            else if (Position > Duration &&
                                PlayerWrappedState.Stopped != PlayerState)
                            {
                                // An unchanged position beyond the duration while not Stopped
                                // means playback has run past the end, so the model is stopped and
                                // handed the final position.
                                videoController.Stop();
                                Interlocked.Exchange(ref intPositionUpdateLock, 1);
                                videoController.SeekTo(Position);
                                Interlocked.Exchange(ref intPositionUpdateLock, 0);
                            }

                            // Remembered so the next tick only reports real movement.
                            lngLastPosition = Position;
                        }
                        catch (ThreadAbortException)
                        { }
                        catch (Exception e)
                        {
                            Console.WriteLine(e.ToString());
                        }
                    }
                    finally { Interlocked.Exchange(ref monitorProcessing, 0); }
                }
            }
            catch (ThreadAbortException e) { throw e; }
            catch (Exception e)
            {
                Console.WriteLine(e.ToString());
            }
        }

        #endregion

        #region monitor render control

        /// <summary>
        /// Repaints keep the video drawn while the host control is invalidated, moved, painted,
        /// resized or validated.
        /// </summary>
        void OnRenderControlInvalidated(Object sender, InvalidateEventArgs e)
        {
            if (null != hdlPlayer)
                hdlPlayer.Repaint();
        }

        void OnRenderControlLocationChanged(Object sender, EventArgs e)
        {
            if (null != hdlPlayer)
                hdlPlayer.Repaint();
        }

        void OnRenderControlPaint(Object sender, PaintEventArgs e)
        {
            if (null != hdlPlayer)
                hdlPlayer.Repaint();
        }

        void OnRenderControlRegionChanged(Object sender, EventArgs e)
        {
            if (null != hdlPlayer)
                hdlPlayer.Repaint();
        }

        /// <summary>
        /// A resize also resizes the preview window before the repaint, so the video follows the
        /// control's new size.
        /// </summary>
        void OnRenderControlResized(Object sender, EventArgs e)
        {
            if (null != hdlPlayer)
            {
                hdlPlayer.ResizePreviewWindow();
                hdlPlayer.Repaint(); 
            }
        }

        void OnRenderControlValidated(Object sender, EventArgs e)
        {
            if (null != hdlPlayer)
                hdlPlayer.Repaint();
        }

        /// <summary>
        /// Walks up the Parent chain recursively and returns the topmost control, or the control
        /// itself if it has no parent; a panel inside a group box on a form yields the form.
        /// </summary>
        private Control GetGrandParent(Control lpHdlCtrl)
        {
            if (null == lpHdlCtrl.Parent)
            {
                return lpHdlCtrl;
            }
            else
            {
                return GetGrandParent(lpHdlCtrl.Parent);
            }
        }

        #endregion

        #region IVideoView Members

        /// <summary>
        /// Register event of data in video_controller
        /// </summary>
        IVideoController IVideoView.DataController
        {
            get
            {
                return videoController;
            }
            // Swaps controllers and then runs the model-changed handler at once, so the current
            // model is hooked without waiting for a DataModelChanged event; a null controller just
            // detaches from the last hooked model.
            set
            {
                UnregisterVideoControllerEvent();
                videoController = value;
                RegisterVideoControllerEvent();
                videoController_VideoModelChanged(this, EventArgs.Empty);
            }
        }

        /// <summary>
        /// Follows model replacement on the controller so model handlers can be moved to the new
        /// model.
        /// </summary>
        private void RegisterVideoControllerEvent()
        {
            try
            {
                if (null == videoController)
                    return;
                videoController.DataModelChanged += new EventHandler(videoController_VideoModelChanged);
            }
            catch (ThreadAbortException)
            { }
            catch (Exception e)
            {
                Console.WriteLine(e.ToString());
            }
        }

        private void UnregisterVideoControllerEvent()
        {
            try
            {
                if (null == videoController)
                    return;
                videoController.DataModelChanged -= new EventHandler(videoController_VideoModelChanged);
            }
            catch (ThreadAbortException)
            { }
            catch (Exception e)
            {
                Console.WriteLine(e.ToString());
            }
        }

        /// <summary>
        /// Register event of data model in video_controller
        /// </summary>
        private void videoController_VideoModelChanged(object sender, EventArgs e)
        {
            // Both unregister steps must run before the register steps because they read
            // hookedVideoModel, which the register steps overwrite; this also ensures a model is
            // never subscribed twice.
            UnregisterVideoModelEvent();
            UnregisterDataModelEvent();
            RegisterDataModelEvent();
            RegisterVideoModelEvent();
        }

        private void RegisterDataModelEvent()
        {
            try
            {
                if (null == videoController || null == videoController.DataModel)
                    return;
                // Records the model actually subscribed, so later unhooking reaches it even if the
                // controller has moved to another model.
                hookedVideoModel = videoController.DataModel;
                videoController.DataModel.DataProviderChanged += new EventHandler<PlayerDataProviderChanged>(DataModel_DataProviderChanged);

            }
            catch (ThreadAbortException)
            { }
            catch (Exception e)
            {
                Console.WriteLine(e.ToString());
            }
        }

        private void UnregisterDataModelEvent()
        {
            try
            {
                // hookedVideoModel is not cleared afterwards; removing handlers that are already
                // gone does nothing, so repeated calls are harmless.
                if (null == hookedVideoModel)
                    return;
                hookedVideoModel.DataProviderChanged -= new EventHandler<PlayerDataProviderChanged>(DataModel_DataProviderChanged);
            }
            catch (ThreadAbortException)
            { }
            catch (Exception e)
            {
                Console.WriteLine(e.ToString());
            }
        }

        /// <summary>
        /// A new data provider always discards the current player; a new one is built only if the
        /// new source has at least one entry.
        /// </summary>
        private void DataModel_DataProviderChanged(Object sender, PlayerDataProviderChanged e)
        {
            try
            {
                if (null == e)
                    return;

                // A provider change raised while one is already being applied is ignored.
                if (Interlocked.CompareExchange(ref intDataProviderUpdateLock, 1, 0) == 0)
                {
                    try
                    {
                        DisposePlayer();
                        if (null != e.DataSource &&
                            null != e.DataSource.DataList &&
                            0 != e.DataSource.DataList.Count)
                        {
                            InitializePlayer(e.DataSource);
                        }
                    }
                    finally { Interlocked.Exchange(ref intDataProviderUpdateLock, 0); }
                }
            }
            catch (ThreadAbortException)
            { }
            catch (Exception exception)
            {
                Console.WriteLine(exception.ToString());
            }
        }

        /// <summary>
        /// Register event in properties of the model
        /// </summary>
        private void RegisterVideoModelEvent()
        {
            try
            {
                //
                // register event callback to data model
                //
                if (null == videoController || null == videoController.DataModel)
                    return;

                // Same model as recorded by RegisterDataModelEvent, so a single field covers both
                // sets of handlers.
                hookedVideoModel = videoController.DataModel;
                videoController.DataModel.SelectedClipChanged += new EventHandler<SelectedClipChangedEventArgs>(DataModel_SelectedClipChanged);
                videoController.DataModel.PlayerPositionChanged += new EventHandler<PlayerPositionChangedEventArgs>(DataModel_PlayerPositionChanged);
                videoController.DataModel.PlayerStateChanged += new EventHandler<PlayerStateChangedEventArgs>(DataModel_PlayerStateChanged);
            }
            catch (ThreadAbortException)
            { }
            catch (Exception e)
            {
                Console.WriteLine(e.ToString());
            }
        }

        private void UnregisterVideoModelEvent()
        {
            try
            {
                //
                // unregister event callback from data model
                //
                if (null == hookedVideoModel)
                    return;

                // Removes the handlers from the model they were added to, not from the
                // controller's current model.
                hookedVideoModel.SelectedClipChanged -= new EventHandler<SelectedClipChangedEventArgs>(DataModel_SelectedClipChanged);
                hookedVideoModel.PlayerPositionChanged -= new EventHandler<PlayerPositionChangedEventArgs>(DataModel_PlayerPositionChanged);
                hookedVideoModel.PlayerStateChanged -= new EventHandler<PlayerStateChangedEventArgs>(DataModel_PlayerStateChanged);
            }
            catch (ThreadAbortException)
            { }
            catch (Exception e)
            {
                Console.WriteLine(e.ToString());
            }
        }

        /// <summary>
        /// Loads and positions the player on the selected clip, then writes the index actually used
        /// back into the event arguments.
        /// </summary>
        private void DataModel_SelectedClipChanged(object sender, SelectedClipChangedEventArgs e)
        {
            // Needs a player, a controller with a model, and a non-empty data list; otherwise the
            // selection is ignored.
            if (null == hdlPlayer ||
                null == e ||
                null == videoController ||
                null == videoController.DataModel)
                return;

            if (null == dataProvider ||
                null == dataProvider.DataList ||
                0 == dataProvider.DataList.Count)
                return;

            // Re-selecting the clip already playing changes nothing.
            if (clipIndex >= 0 && e.SelectedClipIndex == clipIndex)
                return;

            // clipIndex stays -1 while a switch is in progress or has failed, so Duration and the
            // Position setter treat the player as having no clip. The monitor reports the new
            // clip's duration afresh and does not take the switch for a vanished clip.
            clipIndex = -1;
            blDurationUpdated = false;
            // The reset above runs before this guard, so it happens even when a selection is
            // already being handled.
            if (Interlocked.CompareExchange(ref intSelectedClipChangedLock, 1, 0) == 0)
            {
                try
                {
                    try
                    {
                        // Out-of-range selections are clamped and the controller is asked to
                        // navigate there instead of loading anything here; for example, 5 with
                        // three clips becomes 2 and -1 becomes 0.
                        if (e.SelectedClipIndex >= dataProvider.DataList.Count)
                        {
                            clipIndex = dataProvider.DataList.Count - 1;
                            videoController.NavigateToClip(clipIndex);
                        }
                        else if (e.SelectedClipIndex < 0)
                        {
                            clipIndex = 0;
                            videoController.NavigateToClip(0);
                        }
                        else
                        {
                            // An in-range entry is loaded only if its path is non-empty and the
                            // file exists; otherwise clipIndex stays -1 and the model is told
                            // nothing is loaded.
                            String strNewClip = dataProvider.DataList[e.SelectedClipIndex].DataPath;
                            if (null != strNewClip &&
                                strNewClip.Length > 0 &&
                                File.Exists(strNewClip))
                            {
                                if (null != hdlPlayer)
                                {
                                    // The player is rebuilt for every switch, with the same clip
                                    // count, into the same window handle.
                                    int totalClips = hdlPlayer.NumberOfTotalClips;
                                    hdlPlayer.Dispose();
                                    // Render control handlers and the timer are not re-hooked;
                                    // they read hdlPlayer and so reach the new instance.
                                    hdlPlayer = new SeamlessPlayer(hdlCtrlRender.Handle.ToInt32(), totalClips, AppSource.CvWebPlayer);

                                    /// change log file
                                    String p = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Logs\\ElvaRia Player Component\\");

                                    // Each rebuild starts a new log file under Logs in the
                                    // application base directory, named with the current tick
                                    // count, so rebuilds never share a file.
                                    if (false == Directory.Exists(p))
                                        Directory.CreateDirectory(p);

                                    String strFileName = Path.Combine(p, String.Format("{0}_cv_player.txt",DateTime.Now.Ticks.ToString()));
                                    Logger.CreateANewLogFileAndAddToTraceListener(strFileName);
                                    
                                    // The new player needs its own callbacks and window size,
                                    // since they belonged to the disposed instance.
                                    hdlPlayer.DShowEventCallback = new DShowEvent(OnDShowEvent);
                                    hdlPlayer.OnDebugMsgEvent += new DebugMsgEventHandler(OnDebugMsgEvent);
                                    hdlPlayer.OnFailureEvent += new FailureEventHandler(OnFailureEvent);
                                    hdlPlayer.SetPlaybackWindowSize(hdlCtrlRender.Width, hdlCtrlRender.Height);
                                }
                                
                                if (false == hdlPlayer.IsClipLoaded(e.SelectedClipIndex))
                                {
                                    // A failed load returns at once: clipIndex stays -1, and the
                                    // IsVideoLoaded update and the write-back below are skipped;
                                    // the finally still releases the lock.
                                    if (false == hdlPlayer.Load(e.SelectedClipIndex, strNewClip))
                                        return;

                                    videoController.DataModel.IsVideoLoaded = true;
                                }
                                // Duration depends on clipIndex through the IsClipLoaded check,
                                // so clipIndex is set first and the new clip's length is reported.
                                clipIndex = e.SelectedClipIndex;
                                videoController.ChangeDuration(Duration);
                                // The rebuilt player starts stopped; a model that already plays raises no new Playing.
                                if (videoController.DataModel.PlayerState == PlayerWrappedState.Playing) Play();
                            }
                        }
                        // The model clears IsVideoLoaded on every selection, also on the clamped one that reloads nothing.
                        videoController.DataModel.IsVideoLoaded = clipIndex >= 0 && hdlPlayer.IsClipLoaded(clipIndex);

                        // Reports the index actually in use back through the event arguments: the
                        // clamped index, the loaded one, or -1 when the file was missing.
                        e.SelectedClipIndex = clipIndex;
                    }
                    catch (ThreadAbortException) { }
                    catch (Exception exception)
                    {
                        Console.WriteLine(exception.ToString());
                    }
                }
                finally { Interlocked.Exchange(ref intSelectedClipChangedLock, 0); }
            }
        }

        /// <summary>
        /// Applies a state requested through the video model to the player, unless the change came
        /// from this class's own Stop calls.
        /// </summary>
        private void DataModel_PlayerStateChanged(object sender, PlayerStateChangedEventArgs e)
        {
            if (null == hdlPlayer || null == e)
                return;

            if (null == videoController || null == videoController.DataModel)
                return;

            if (Interlocked.CompareExchange(ref intStateUpdateLock, 1, 0) == 0)
            {
                try
                {
                    try
                    {
                        // Without a selected clip the model is first sent to clip 0, so a play
                        // request has something to play.
                        if (videoController.DataModel.SelectedClipIndex < 0)
                        {
                            videoController.NavigateToClip(0);
                        }

                        // Paused is tested before Playing, so a value with both flags pauses.
                        if ((int)(e.State & PlayerWrappedState.Paused) > 0)
                        {
                            Pause();
                        }
                        else if ((int)(e.State & PlayerWrappedState.Playing) > 0)
                        {
                            Play();
                        }
                        else if ((int)(e.State & PlayerWrappedState.Stopped) > 0)
                        {
                            // A Stopped request is applied as a pause plus a rewind to 0, not a
                            // player Stop; the rewind is skipped if no clip is current.
                            Pause();
                            Position = 0;
                        }
                    }
                    catch (ThreadAbortException)
                    { }
                    catch (Exception exception)
                    {
                        Console.WriteLine(exception.ToString());
                    }
                }
                finally { Interlocked.Exchange(ref intStateUpdateLock, 0); }
            }
        }

        /// <summary>
        /// Seeks the player to a position chosen in the model; while the monitor is pushing a
        /// position, the flag is held and the echo is dropped.
        /// </summary>
        private void DataModel_PlayerPositionChanged(object sender, PlayerPositionChangedEventArgs e)
        {
            if (Interlocked.CompareExchange(ref intPositionUpdateLock, 1, 0) == 0)
            {
                try
                {
                    try
                    {
                        Position = e.Position;
                    }
                    catch (ThreadAbortException)
                    { }
                    catch (Exception exception)
                    {
                        Console.WriteLine(exception.ToString());
                    }
                }
                finally { Interlocked.Exchange(ref intPositionUpdateLock, 0); }
            }
        }


        #endregion

        #region IAudioView Members

        /// <summary>
        /// Register event in audio_controller
        /// </summary>
        IAudioController IAudioView.DataController
        {
            get
            {
                return audioController;
            }
            // As with the video controller, the audio model is hooked immediately instead of
            // waiting for DataModelChanged.
            set
            {
                UnregisterAudioControllerEvent();
                audioController = value;
                RegisterAudioControllerEvent();
                audioController_AudioModelChanged(this, EventArgs.Empty);
            }
        }

        /// <summary>
        /// Follows audio model replacement on the controller so handlers can be moved to the new
        /// model.
        /// </summary>
        private void RegisterAudioControllerEvent()
        {
            try
            {
                if (null == audioController)
                    return;
                audioController.DataModelChanged += new EventHandler(audioController_AudioModelChanged);
            }
            catch (ThreadAbortException)
            { }
            catch (Exception e)
            {
                Console.WriteLine(e.ToString());
            }
        }

        private void UnregisterAudioControllerEvent()
        {
            try
            {
                if (null == audioController)
                    return;
                audioController.DataModelChanged -= new EventHandler(audioController_AudioModelChanged);
            }
            catch (ThreadAbortException)
            { }
            catch (Exception e)
            {
                Console.WriteLine(e.ToString());
            }
        }

        /// <summary>
        /// Register event in data model of audio_controller
        /// </summary>
        private void audioController_AudioModelChanged(object sender, EventArgs e)
        {
            // Unhooking first reads hookedAudioModel before the register step overwrites it, so no
            // model keeps stale or doubled handlers.
            UnregisterAudioModelEvent();
            RegisterAudioModelEvent();
        }

        private void RegisterAudioModelEvent()
        {
            try
            {
                if (null == audioController || null == audioController.DataModel)
                    return;

                // Recorded so unhooking reaches this model even after the controller has switched
                // models.
                hookedAudioModel = audioController.DataModel;
                audioController.DataModel.MuteStatusChanged += new EventHandler<PlayerMuteStatusChangedEventArgs>(DataModel_MuteStatusChanged);
                audioController.DataModel.VolumeChanged += new EventHandler<AudioVolumeChangedEventArgs>(DataModel_VolumeChanged);
            }
            catch (ThreadAbortException)
            { }
            catch (Exception e)
            {
                Console.WriteLine(e.ToString());
            }
        }

        private void UnregisterAudioModelEvent()
        {
            try
            {
                // Removing handlers again after they are gone does nothing, so repeated calls are
                // harmless.
                if (null == hookedAudioModel)
                    return;

                hookedAudioModel.MuteStatusChanged -= new EventHandler<PlayerMuteStatusChangedEventArgs>(DataModel_MuteStatusChanged);
                hookedAudioModel.VolumeChanged -= new EventHandler<AudioVolumeChangedEventArgs>(DataModel_VolumeChanged);
            }
            catch (ThreadAbortException)
            { }
            catch (Exception e)
            {
                Console.WriteLine(e.ToString());
            }
        }

        /// <summary>
        /// Forwards the model's volume to the Volume property, which clamps it and defers it while
        /// muted; a change arriving while one is being applied is dropped.
        /// </summary>
        private void DataModel_VolumeChanged(object sender, AudioVolumeChangedEventArgs e)
        {
            if (Interlocked.CompareExchange(ref intVolumeUpdateLock, 1, 0) == 0)
            {
                try
                {
                    try
                    {
                        Volume = e.Volume;
                    }
                    catch (ThreadAbortException)
                    { }
                    catch (Exception exception)
                    {
                        Console.WriteLine(exception.ToString());
                    }
                }
                finally { Interlocked.Exchange(ref intVolumeUpdateLock, 0); }
            }
        }

        /// <summary>
        /// Forwards the model's mute flag to the Mute property, which switches between the volume
        /// floor and the stored volume; re-entrant changes are dropped.
        /// </summary>
        private void DataModel_MuteStatusChanged(object sender, PlayerMuteStatusChangedEventArgs e)
        {
            if (Interlocked.CompareExchange(ref intMuteUpdateLock, 1, 0) == 0)
            {
                try
                {
                    try
                    {
                        Mute = e.Mute;
                    }
                    catch (ThreadAbortException)
                    { }
                    catch (Exception exception)
                    {
                        Console.WriteLine(exception.ToString());
                    }
                }
                finally { Interlocked.Exchange(ref intMuteUpdateLock, 0); }
            }
        }

        #endregion
    }
}
