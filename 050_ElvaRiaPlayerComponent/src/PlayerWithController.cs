/*
 * A WinForms user control that combines a video render panel, a progress slider and a strip of
 * playback buttons, and ties them to a video controller and an audio controller created in its own
 * designer code. Setting the video controller subscribes to its DataModelChanged event. Each model
 * change moves the DataProviderChanged and PlayerStateChanged handlers onto the current model, and
 * those handlers reset or enable the controls and swap each button between its up and down images.
 * On Load, the controller pair is pushed down the control tree to every nested IVideoView or
 * IAudioView, and the controls stay disabled until a data provider with items arrives. Two Int32
 * flags, switched with Interlocked, keep the provider and state handlers from running inside
 * themselves.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Threading;
using System.Windows.Forms;
using System.Drawing;

using ElvaRia.CvControls;
using ElvaRia.PlayerComponent.Data;
using ElvaRia.PlayerComponent.Model;
using ElvaRia.PlayerComponent.Resources;


namespace ElvaRia.PlayerComponent
{    
    public class PlayerWithController : UserControl, IVideoView, IAudioView
    {
        //--------------------------------------------
        // Private Variables
        //--------------------------------------------
    	#region Private Variables
    	private IVideoController videoController;
    	/// <summary>
    	/// The model the handlers were added to; they are removed from it even after the controller
    	/// has moved on to another model.
    	/// </summary>
    	private VideoModel hookedVideoModel;
    	private IAudioController audioController;
        
        /// <summary>
        /// 0/1 flag guarding DataModel_DataProviderChanged: CompareExchange sets it to 1 on entry
        /// and a finally block clears it, so a provider change that arrives while one is being
        /// handled (for example during Application.DoEvents in UnloadData) is dropped, not queued.
        /// </summary>
        private Int32 intDataProviderUpdateLock;
        /// <summary>
        /// Flag guarding the button-image update in DataModel_PlayerStateChanged; it is also forced
        /// to 1 around the Play/Pause pair issued on Stopped, so any state event arriving during
        /// those two calls skips the image update.
        /// </summary>
        private Int32 intStateUpdateLock;
		#endregion    	
        
        /// <summary>
        /// Maps each playback button to its up/down image pair; ChangeButtonImage silently ignores
        /// any button missing from this map.
        /// </summary>
        private Dictionary<Button, ButtonStateImage> buttonImages;
        #region Helper Class
        /// <summary>
        /// Image pair for one button: UpImage is the released or inactive look, DownImage the
        /// pressed or active one.
        /// </summary>
        private class ButtonStateImage
        {
            public Image UpImage { get; set; }
            public Image DownImage { get; set; }
        }
        #endregion        
        
        //--------------------------------------------
        // Constructors and Binding
        //--------------------------------------------
        #region Constructors and Bindings
        public PlayerWithController()
        {
            // Must run first: InitializeImageLists uses the buttons as dictionary keys, and the
            // bindings below read hdlCtrlVideo, hdlMdlVideo, hdlCtrlAudio and hdlMdlAudio, all of
            // which are created there.
            InitializeComponent();

            intDataProviderUpdateLock = 0;
            intStateUpdateLock = 0;
            InitializeImageLists();
            
            // Initializing the bindings
            ((IVideoView)this).DataController = this.hdlCtrlVideo;
            ((IVideoView)this).DataController.DataModel = this.hdlMdlVideo;
            
            ((IAudioView)this).DataController = this.hdlCtrlAudio;
            ((IAudioView)this).DataController.DataModel = this.hdlMdlAudio;
            
        }
        
        /// <summary>
        /// Fills buttonImages and then gives every button its starting look. The look matches the
        /// Stopped case that UnloadData and the state handler also produce: stop shows its down
        /// image and the others show their up images. Each button's designer caption is then
        /// cleared through UiUtil.UpdateText.
        /// </summary>
        private void InitializeImageLists()
        {
            buttonImages = new Dictionary<Button, ButtonStateImage>();
			buttonImages.Add(this.btnPlay,  new ButtonStateImage() 
			                                 {UpImage = PlaybackControlImages.PlayUpTransparent, 
			                                  DownImage = PlaybackControlImages.PlayDownTransparent});
            
			buttonImages.Add(this.btnPause, new ButtonStateImage()
			                                 {UpImage = PlaybackControlImages.PauseUpTransparent, 
			                                  DownImage = PlaybackControlImages.PauseDownTransparent});
            
            buttonImages.Add(this.btnStop,  new ButtonStateImage()
			                                 {UpImage = PlaybackControlImages.StopUpTransparent, 
			                                  DownImage = PlaybackControlImages.StopDownTransparent});

            buttonImages.Add(this.btnPreviousClip,  new ButtonStateImage()
			                                 {UpImage = PlaybackControlImages.PreviousClipUpTransparent, 
			                                  DownImage = PlaybackControlImages.PreviousClipDownTransparent});
            
			buttonImages.Add(this.btnNextClip,  new ButtonStateImage()
			                                 {UpImage = PlaybackControlImages.NextClipUpTransparent, 
			                                  DownImage = PlaybackControlImages.NextClipDownTransparent});
            
            ChangeButtonImage(this.btnPlay,  false);
            ChangeButtonImage(this.btnPause, false);
            // Stop starts pressed because the control starts with no data loaded, which is shown
            // the same way as a stopped player.
            ChangeButtonImage(this.btnStop,  true);
            ChangeButtonImage(this.btnPreviousClip,  false);
            ChangeButtonImage(this.btnNextClip,  false);
            
            UiUtil.UpdateText(btnPlay, String.Empty);
            UiUtil.UpdateText(btnPause, String.Empty);
            UiUtil.UpdateText(btnStop, String.Empty);
            UiUtil.UpdateText(btnPreviousClip, String.Empty);
            UiUtil.UpdateText(btnNextClip, String.Empty);
        }
        #endregion

        //--------------------------------------------
        // Implementation of IVideoView
        //--------------------------------------------
        #region Implementation of IVideoView
        IVideoController IVideoView.DataController
        {
            get
            {
                return this.videoController;
            }
            // Order matters: unsubscribing reads the old controller from the field, so it has to
            // happen before the field is replaced. The handler is then subscribed on the new
            // controller, and the model-change handler is called directly, so the model handlers
            // move to the new controller's current model without waiting for an event. Assigning
            // null leaves both controller and model handlers removed, because both Register
            // methods return early.
            set
            {
                UnregisterVideoControllerEvent();
                
                this.videoController = value;
                
                RegisterVideoControllerEvent();
                
                this.videoController_DataModelChanged(this, EventArgs.Empty);
            }
        }
        
        /// <summary>
        /// A null controller is skipped; any exception other than ThreadAbortException is
        /// swallowed, as in the other register/unregister helpers.
        /// </summary>
        private void RegisterVideoControllerEvent()
        {
            try
            {
                if(this.videoController == null)
                {
                    return;
                }
                
                this.videoController.DataModelChanged += this.videoController_DataModelChanged;
            }
            catch (System.Threading.ThreadAbortException)
            {
                throw;
            }
            catch (Exception)
            {
            }
        }
        
        private void UnregisterVideoControllerEvent()
        {
            try
            {
                if(this.videoController == null)
                {
                    return;
                }
                
                this.videoController.DataModelChanged -= this.videoController_DataModelChanged;
            }
            catch (System.Threading.ThreadAbortException)
            {
                throw;
            }
            catch (Exception)
            {
            }
        }
        
        /// <summary>
        /// Unhooks from hookedVideoModel before hooking the controller's current model. Calling
        /// this again for the same model therefore leaves one subscription of each handler rather
        /// than two, and a replaced model stops calling back into this control.
        /// </summary>
        private void videoController_DataModelChanged(object sender, EventArgs e)
        {
            this.UnregisterVideoModelEvent();
            this.UnregisterDataModelEvent();
            
            this.RegisterDataModelEvent();
            this.RegisterVideoModelEvent();
        }
        
		/// <summary>
		/// This method and RegisterVideoModelEvent both record the same model in hookedVideoModel,
		/// so one field serves both Unregister methods.
		/// </summary>
		private void RegisterDataModelEvent()
        {
            try
            {
                if(this.videoController == null || this.videoController.DataModel == null)
                {
                    return;
                }
                
                hookedVideoModel = this.videoController.DataModel;
                this.videoController.DataModel.DataProviderChanged += this.DataModel_DataProviderChanged;
            }
            catch (System.Threading.ThreadAbortException)
            {
                throw;
            }
            catch (Exception)
            {
            }
        }
        
        private void UnregisterDataModelEvent()
        {
            try
            {
                if(hookedVideoModel == null)
                {
                    return;
                }
                
                hookedVideoModel.DataProviderChanged -= this.DataModel_DataProviderChanged;
            }
            catch (System.Threading.ThreadAbortException)
            {
                throw;
            }
            catch (Exception)
            {
            }
        }
        
        /// <summary>
        /// Every accepted event first unloads: the slider and volume indicator are reset, the
        /// controls are disabled and the buttons get the stopped look. It then loads only if the
        /// new DataSource has at least one item. For example, a DataList with Count 0 leaves the
        /// control disabled. Null event arguments leave everything untouched, and an event that
        /// arrives while the flag is held is ignored.
        /// </summary>
        private void DataModel_DataProviderChanged(object sender, PlayerDataProviderChanged e)
        {
            try
            {
                if(Interlocked.CompareExchange(ref intDataProviderUpdateLock, 1, 0) == 0)
                {
                    try
                    {
                        // This return is still inside the inner try, so the finally below releases
                        // the flag.
                        if(e == null)
                        {
                        	return;
                        }
                    
                        UnloadData();
                    
                        if(e.DataSource != null && e.DataSource.DataList != null && e.DataSource.DataList.Count > 0)
                        {
                            LoadData();
                        }
                    
                    }
                    finally
                    {
                        // Releasing in finally means an exception thrown by UnloadData or LoadData
                        // can't leave later provider changes permanently ignored.
                        Interlocked.Exchange(ref intDataProviderUpdateLock, 0);
                    }
                }
            }
            catch (System.Threading.ThreadAbortException)
            {
                throw;
            }
            catch (Exception)
            {
            }
        }
        
		private void RegisterVideoModelEvent()
        {
            try
            {
                if(this.videoController == null || this.videoController.DataModel == null)
                {
                    return;
                }
                
                hookedVideoModel = this.videoController.DataModel;
                this.videoController.DataModel.PlayerStateChanged += this.DataModel_PlayerStateChanged;
            }
            catch (System.Threading.ThreadAbortException)
            {
                throw;
            }
            catch (Exception)
            {
            }
        }
		
		private void UnregisterVideoModelEvent()
        {
            try
            {
                if(hookedVideoModel == null)
                {
                    return;
                }
                
                hookedVideoModel.PlayerStateChanged -= this.DataModel_PlayerStateChanged;
            }
            catch (System.Threading.ThreadAbortException)
            {
                throw;
            }
            catch (Exception)
            {
            }
        }
        
        /// <summary>
        /// Runs in two phases. The first maps Paused, Playing or Stopped to a look with exactly one
        /// of play, pause and stop pressed, and is skipped while intStateUpdateLock is held; any
        /// other state leaves the images as they are. The second phase runs whether or not the
        /// first was skipped, and acts only on Stopped.
        /// </summary>
        private void DataModel_PlayerStateChanged(object sender, PlayerStateChangedEventArgs e)
        {
            if(e == null)
            	return;

            if(Interlocked.CompareExchange(ref intStateUpdateLock, 1, 0) == 0)
            {
                try
                {
                    if(e.State == PlayerWrappedState.Paused)
                    {
                        ChangeButtonImage(this.btnPlay , false);
                        ChangeButtonImage(this.btnPause, true);
                        ChangeButtonImage(this.btnStop , false);
                    }
                    else if(e.State == PlayerWrappedState.Playing)
                    {
                        ChangeButtonImage(this.btnPlay , true);
                        ChangeButtonImage(this.btnPause, false);
                        ChangeButtonImage(this.btnStop , false);
                    }
                    else if(e.State == PlayerWrappedState.Stopped)
                    {
                        ChangeButtonImage(this.btnPlay , false);
                        ChangeButtonImage(this.btnPause, false);
                        ChangeButtonImage(this.btnStop , true);
                    }
                }
                catch (System.Threading.ThreadAbortException)
                {
                    throw;
                }
                catch (Exception)
                {
                }
                finally
                {
                    Interlocked.Exchange(ref intStateUpdateLock, 0);
                }
            }
            
            try
            {
                // On Stopped, Play and Pause are issued with the flag forced to 1, the flag is
                // released, and SeekTo(0) follows. The last three calls then reapply the stopped
                // look whatever those controller calls reported.
                if(e.State == PlayerWrappedState.Stopped && videoController != null)
                {
                    Interlocked.Exchange(ref intStateUpdateLock, 1);
                    
                    this.videoController.Play();
                    
                    this.videoController.Pause();
                    
                    Interlocked.Exchange(ref intStateUpdateLock, 0);

                    this.videoController.SeekTo(0);

                    ChangeButtonImage(this.btnPlay , false);
                    ChangeButtonImage(this.btnPause, false);
                    ChangeButtonImage(this.btnStop , true);
                }
            }
            catch (System.Threading.ThreadAbortException)
            {
                throw;
            }
            catch (Exception)
            {
            }
        }
        #endregion
        
        //--------------------------------------------
        // Implementation of IAudioView
        //--------------------------------------------
        #region Implementation of IAudioView
        IAudioController IAudioView.DataController
        {
        	get
        	{
        		return audioController;
        	}
        	set
        	{
        		// Only stores the controller; unlike the video setter, no events are hooked. The
        		// audio controller is used only when handing it to child views in
        		// BindControlsToAudioController.
        		this.audioController = value;
        	}
        }
        #endregion
        
        #region Properties
        /// <summary>
        /// Panel that video is drawn into; SeamlessPlayerWithController assigns it to its player's
        /// RenderPanel.
        /// </summary>
        public Panel PlayerRenderPanel
        {
        	get
        	{
        		return this.pnlPlayerRender;
        	}
        }
        #endregion
        
        //--------------------------------------------
        // Methods
        //--------------------------------------------
        #region Form Event Handling Methods
        private void PlayerWithController_Load(object sender, EventArgs e)
        {
            // Because this control is itself an IVideoView, the video walk ends by reassigning its
            // own DataController, which runs the setter again and rehooks the model handlers. The
            // render panel, slider and button strip are then disabled until a provider with items
            // arrives.
            try
            {
                BindControlsToController();
                
                ChangeControlEnableStatus(false);
            }
            catch(System.Threading.ThreadAbortException)
            {
                throw;
            }
            catch(Exception)
            {
            }
        }
        #endregion
        
        #region Methods
        /// <summary>
        /// Clicking the video area toggles playback: Playing pauses, and every other state,
        /// including Paused and Stopped, calls Play.
        /// </summary>
        private void pnlPlayerRender_Click(object sender, EventArgs e)
        {
            try
            {
                if (videoController == null || videoController.DataModel == null)
                    return;

                if (videoController.DataModel.PlayerState == PlayerWrappedState.Playing)
                    videoController.Pause();
                else
                    videoController.Play();
            }
            catch (Exception)
            {
            }
        }

        #region Button Event Handling
        /// <summary>
        /// Clicks only forward to the controller; the button images change later, when the model
        /// raises PlayerStateChanged.
        /// </summary>
        private void btnPlay_Click(object sender, EventArgs e)
        {
            if(videoController != null)
            {
                videoController.Play();
            }
        }

        private void btnPause_Click(object sender, EventArgs e)
        {
            if (videoController != null)
            {
                videoController.Pause();
            }
        }

        private void btnStop_Click(object sender, EventArgs e)
        {
            if(videoController != null)
            {
                videoController.Stop();
            }
        }

        /// <summary>
        /// Previous/next have no lasting state, so the down image is shown only while the mouse
        /// button is held.
        /// </summary>
        private void btnPreviousClip_MouseDown(object sender, MouseEventArgs e)
        {
            ChangeButtonImage(this.btnPreviousClip, true);
        }

        private void btnPreviousClip_MouseUp(object sender, MouseEventArgs e)
        {
            ChangeButtonImage(this.btnPreviousClip, false);
        }

        /// <summary>
        /// No bounds check here: with SelectedClipIndex 0 this passes -1 to NavigateToClip.
        /// </summary>
        private void btnPreviousClip_Click(object sender, EventArgs e)
        {
            if (videoController != null && videoController.DataModel != null)
            {
                videoController.NavigateToClip(videoController.DataModel.SelectedClipIndex - 1);
            }
        }

        private void btnNextClip_MouseDown(object sender, MouseEventArgs e)
        {
            ChangeButtonImage(this.btnNextClip, true);
        }

        private void btnNextClip_MouseUp(object sender, MouseEventArgs e)
        {
            ChangeButtonImage(this.btnNextClip, false);
        }

        /// <summary>
        /// With SelectedClipIndex on the last clip this passes one past it; the index is handed to
        /// NavigateToClip unchecked.
        /// </summary>
        private void btnNextClip_Click(object sender, EventArgs e)
        {
            if (videoController != null && videoController.DataModel != null)
            {
                videoController.NavigateToClip(videoController.DataModel.SelectedClipIndex + 1);
            }
        }
        #endregion
        
        #region Data Related
        /// <summary>
        /// Virtual hook, called only right after UnloadData and only when the new provider has
        /// items.
        /// </summary>
        protected virtual void LoadData()
        {
            this.ctrlVolumeIndicator.ResetStatus(); 
            ChangeControlEnableStatus(true);
        }

        protected virtual void UnloadData()
        {
            // DoEvents pumps pending window messages, so other event handlers can run here while
            // intDataProviderUpdateLock is still held; a provider change raised during this call
            // is dropped.
            Application.DoEvents();

            this.skbVideoProgress.ResetStatus();
            this.ctrlVolumeIndicator.ResetStatus(); 
            ChangeControlEnableStatus(false);
            
            ChangeButtonImage(this.btnPlay , false);
            ChangeButtonImage(this.btnPause, false);
            ChangeButtonImage(this.btnStop , true);
        }
        #endregion
        
        #region Control Appearance Helper Method
        /// <summary>
        /// Switches the render panel, progress slider and whole button-strip panel through UiUtil;
        /// the volume indicator sits inside the strip panel and gets no call of its own.
        /// </summary>
        private void ChangeControlEnableStatus(Boolean blEnable)
        {
            if(pnlPlayerRender != null)
            {
                UiUtil.UpdateEnableStatus(pnlPlayerRender,    blEnable);
            }
            
            if(skbVideoProgress != null)
            {
                UiUtil.UpdateEnableStatus(skbVideoProgress,   blEnable); 
            }
            
            if(pnlPlaybackControl != null)
            {
                UiUtil.UpdateEnableStatus(pnlPlaybackControl, blEnable); 
            }
        }

        /// <summary>
        /// pressed=true selects DownImage, otherwise UpImage; buttons absent from buttonImages are
        /// left unchanged.
        /// </summary>
        private void ChangeButtonImage(Button button, Boolean pressed)
        {
            if(!buttonImages.ContainsKey(button))
            {
                return;
            }
            
            ButtonStateImage buttonImage = this.buttonImages[button];
            
            if(pressed)
            {   // Sets button to pressed state
                UiUtil.UpdateImage(button, buttonImage.DownImage);
            }
            else
            {   // Sets buttom to unpresses state
                UiUtil.UpdateImage(button, buttonImage.UpImage);
            }
        }
        #endregion
        #endregion
        
        #region Methods for Binding and Unbining of Controller
        /// <summary>
        /// Video is bound before audio; both walks start at this control.
        /// </summary>
        private void BindControlsToController()
        {
            BindControlsToVideoController(this);
            BindControlsToAudioController(this);
        }

        /// <summary>
        /// Same walk as BindControlsToVideoController, but for IAudioView and the audio controller.
        /// Binding this control itself at the end is a plain reassignment here, because the audio
        /// setter only stores the field.
        /// </summary>
        private void BindControlsToAudioController(Control parentControl)
        {
        	try
            {
                if(audioController == null || parentControl == null)
                {
                    return;
                }

                foreach(Control childControl in parentControl.Controls)
                {
                    if(typeof(Panel).IsAssignableFrom(childControl.GetType()) || 
                    	typeof(UserControl).IsAssignableFrom(childControl.GetType()))
                    {   // Recursively using child as parent
                        BindControlsToAudioController(childControl);
                        continue;
                    }

                    if(typeof(IAudioView).IsAssignableFrom(childControl.GetType()))
                    {   // Bind to the childControl
                    	IAudioView childVideoView = (IAudioView)childControl;
                    	childVideoView.DataController = this.audioController;
                    }
                }

                if(typeof(IAudioView).IsAssignableFrom(parentControl.GetType()))
                {   // If the parent control is bounded
                    IAudioView parentAudioView = (IAudioView) parentControl;
                	parentAudioView.DataController = this.audioController;
                }
            }
            catch (System.Threading.ThreadAbortException)
            {
                throw;
            }
            catch (Exception)
            {
            }
        }
        
        /// <summary>
        /// Panel and UserControl children are walked into recursively and skipped by the child
        /// check. Such a container is still bound at the end of its own recursive call if it
        /// implements IVideoView. Other children are bound directly when they implement IVideoView.
        /// With a null controller nothing is bound, and nested calls return at once.
        /// </summary>
        private void BindControlsToVideoController(Control parentControl)
        {
            try
            {
                if(videoController == null || parentControl == null)
                {
                    return;
                }

                foreach(Control childControl in parentControl.Controls)
                {
                    if(typeof(Panel).IsAssignableFrom(childControl.GetType()) || 
                    	typeof(UserControl).IsAssignableFrom(childControl.GetType()))
                    {   // Recursively using child as parent
                        BindControlsToVideoController(childControl);
                        continue;
                    }
                    
                    if(typeof(IVideoView).IsAssignableFrom(childControl.GetType()))
                    {   // Bind to the childControl
                    	IVideoView childVideoView = (IVideoView)childControl;
                    	childVideoView.DataController = this.videoController;
                    }
                }
                
                if(typeof(IVideoView).IsAssignableFrom(parentControl.GetType()))
                {   // If the parent control is bounded
                    IVideoView parentVideoView = (IVideoView) parentControl;
                	parentVideoView.DataController = this.videoController;
                }
            }
            catch (System.Threading.ThreadAbortException)
            {
                throw;
            }
            catch (Exception)
            {
            }
        }
        #endregion

        #region Designer Code
        private System.ComponentModel.IContainer components;
        private Panel pnlPlayerRender;
        private Panel pnlPlaybackControl;
        private ImageButton btnStop;
        private ImageButton btnPause;
        private ImageButton btnPlay;
        private VolumeIndicator ctrlVolumeIndicator;
        private SliderProgressBar skbVideoProgress;
        /// <summary>
        /// Controller and model instances owned by this control; the constructor sets hdlMdlVideo
        /// as hdlCtrlVideo's model and hdlMdlAudio as hdlCtrlAudio's, replacing the null set in
        /// InitializeComponent.
        /// </summary>
        private VideoController hdlCtrlVideo;
        private AudioController hdlCtrlAudio;
        private ElvaRia.PlayerComponent.Model.AudioModel hdlMdlAudio;
        private ElvaRia.PlayerComponent.Model.VideoModel hdlMdlVideo;
        private ImageButton btnPreviousClip;
        private ImageButton btnNextClip;

        protected override void Dispose(Boolean disposing)
        {
            if(disposing && components != null)
            {
                components.Dispose();
            }
            
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.pnlPlayerRender = new System.Windows.Forms.Panel();
            this.pnlPlaybackControl = new System.Windows.Forms.Panel();
            this.btnNextClip = new ImageButton();
            this.btnPreviousClip = new ImageButton();
            this.ctrlVolumeIndicator = new VolumeIndicator();
            this.btnStop = new ImageButton();
            this.btnPause = new ImageButton();
            this.btnPlay = new ImageButton();
            this.skbVideoProgress = new SliderProgressBar();
            this.hdlCtrlVideo = new VideoController();
            this.hdlCtrlAudio = new AudioController();
            this.hdlMdlAudio = new ElvaRia.PlayerComponent.Model.AudioModel();
            this.hdlMdlVideo = new ElvaRia.PlayerComponent.Model.VideoModel();
            this.pnlPlaybackControl.SuspendLayout();
            this.SuspendLayout();
            // 
            // pnlPlayerRender
            // 
            this.pnlPlayerRender.Anchor = (((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
                        | System.Windows.Forms.AnchorStyles.Left) 
                        | System.Windows.Forms.AnchorStyles.Right);
            this.pnlPlayerRender.Location = new System.Drawing.Point(0, 0);
            this.pnlPlayerRender.Name = "pnlPlayerRender";
            this.pnlPlayerRender.Size = new System.Drawing.Size(424, 228);
            this.pnlPlayerRender.TabIndex = 2;
            this.pnlPlayerRender.Click += new System.EventHandler(this.pnlPlayerRender_Click);
            // 
            // pnlPlaybackControl
            // 
            this.pnlPlaybackControl.Anchor = ((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left) 
                        | System.Windows.Forms.AnchorStyles.Right);
            this.pnlPlaybackControl.Controls.Add(this.btnNextClip);
            this.pnlPlaybackControl.Controls.Add(this.btnPreviousClip);
            this.pnlPlaybackControl.Controls.Add(this.ctrlVolumeIndicator);
            this.pnlPlaybackControl.Controls.Add(this.btnStop);
            this.pnlPlaybackControl.Controls.Add(this.btnPause);
            this.pnlPlaybackControl.Controls.Add(this.btnPlay);
            this.pnlPlaybackControl.Location = new System.Drawing.Point(0, 240);
            this.pnlPlaybackControl.Name = "pnlPlaybackControl";
            this.pnlPlaybackControl.Size = new System.Drawing.Size(424, 34);
            this.pnlPlaybackControl.TabIndex = 3;
            // 
            // btnNextClip
            // 
            this.btnNextClip.FlatAppearance.BorderSize = 0;
            this.btnNextClip.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnNextClip.Location = new System.Drawing.Point(112, 7);
            this.btnNextClip.Name = "btnNextClip";
            this.btnNextClip.Size = new System.Drawing.Size(21, 21);
            this.btnNextClip.TabIndex = 5;
            this.btnNextClip.Text = "下";
            this.btnNextClip.UseVisualStyleBackColor = true;
            this.btnNextClip.Click += new System.EventHandler(this.btnNextClip_Click);
            this.btnNextClip.MouseDown += new System.Windows.Forms.MouseEventHandler(this.btnNextClip_MouseDown);
            this.btnNextClip.MouseUp += new System.Windows.Forms.MouseEventHandler(this.btnNextClip_MouseUp);
            // 
            // btnPreviousClip
            // 
            this.btnPreviousClip.FlatAppearance.BorderSize = 0;
            this.btnPreviousClip.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnPreviousClip.Location = new System.Drawing.Point(85, 7);
            this.btnPreviousClip.Name = "btnPreviousClip";
            this.btnPreviousClip.Size = new System.Drawing.Size(21, 21);
            this.btnPreviousClip.TabIndex = 4;
            this.btnPreviousClip.Text = "上";
            this.btnPreviousClip.UseVisualStyleBackColor = true;
            this.btnPreviousClip.Click += new System.EventHandler(this.btnPreviousClip_Click);
            this.btnPreviousClip.MouseDown += new System.Windows.Forms.MouseEventHandler(this.btnPreviousClip_MouseDown);
            this.btnPreviousClip.MouseUp += new System.Windows.Forms.MouseEventHandler(this.btnPreviousClip_MouseUp);
            // 
            // ctrlVolumeIndicator
            // 
            this.ctrlVolumeIndicator.Anchor = (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right);
            this.ctrlVolumeIndicator.Location = new System.Drawing.Point(337, 2);
            this.ctrlVolumeIndicator.Name = "ctrlVolumeIndicator";
            this.ctrlVolumeIndicator.Size = new System.Drawing.Size(84, 29);
            this.ctrlVolumeIndicator.TabIndex = 3;
            // 
            // btnStop
            // 
            this.btnStop.FlatAppearance.BorderSize = 0;
            this.btnStop.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnStop.Location = new System.Drawing.Point(58, 7);
            this.btnStop.Name = "btnStop";
            this.btnStop.Size = new System.Drawing.Size(21, 21);
            this.btnStop.TabIndex = 2;
            this.btnStop.Text = "停";
            this.btnStop.UseVisualStyleBackColor = true;
            this.btnStop.Click += new System.EventHandler(this.btnStop_Click);
            // 
            // btnPause
            // 
            this.btnPause.FlatAppearance.BorderSize = 0;
            this.btnPause.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnPause.Location = new System.Drawing.Point(31, 7);
            this.btnPause.Name = "btnPause";
            this.btnPause.Size = new System.Drawing.Size(21, 21);
            this.btnPause.TabIndex = 1;
            this.btnPause.Text = "休";
            this.btnPause.UseVisualStyleBackColor = true;
            this.btnPause.Click += new System.EventHandler(this.btnPause_Click);
            // 
            // btnPlay
            // 
            this.btnPlay.BackColor = System.Drawing.SystemColors.Control;
            this.btnPlay.FlatAppearance.BorderSize = 0;
            this.btnPlay.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnPlay.Location = new System.Drawing.Point(4, 7);
            this.btnPlay.Name = "btnPlay";
            this.btnPlay.Size = new System.Drawing.Size(21, 21);
            this.btnPlay.TabIndex = 0;
            this.btnPlay.Text = "播";
            this.btnPlay.UseVisualStyleBackColor = false;
            this.btnPlay.Click += new System.EventHandler(this.btnPlay_Click);
            // 
            // skbVideoProgress
            // 
            this.skbVideoProgress.Anchor = ((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left) 
                        | System.Windows.Forms.AnchorStyles.Right);
            this.skbVideoProgress.Location = new System.Drawing.Point(0, 228);
            this.skbVideoProgress.Name = "skbVideoProgress";
            this.skbVideoProgress.Size = new System.Drawing.Size(424, 13);
            this.skbVideoProgress.TabIndex = 4;
            // 
            // hdlCtrlVideo
            // 
            this.hdlCtrlVideo.DataModel = null;
            // 
            // hdlCtrlAudio
            // 
            this.hdlCtrlAudio.DataModel = null;
            // 
            // PlayerWithController
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.pnlPlayerRender);
            this.Controls.Add(this.pnlPlaybackControl);
            this.Controls.Add(this.skbVideoProgress);
            this.Name = "PlayerWithController";
            this.Size = new System.Drawing.Size(424, 274);
            this.Load += new System.EventHandler(this.PlayerWithController_Load);
            this.pnlPlaybackControl.ResumeLayout(false);
            this.ResumeLayout(false);
        }
        #endregion
    }
}
