using System;

namespace ElvaRia.PlayerComponent
{
    /// <summary>
    /// Each command writes one value into the attached VideoModel. The model raises the events; a
    /// null model makes every command a no-op.
    /// </summary>
    public class VideoController : DataController, IVideoController
    {
        #region Public DataMode property, which overrides base class property

        public Model.VideoModel DataModel
        {
            get
            {
                if (base.DataModel != null)
                {
                    return (Model.VideoModel)base.DataModel;
                }
                return null;
            }
            set
            {
                // The model is assigned before the two calls below because they act on DataModel.
                // Assigning null skips them.
                if ((Model.VideoModel)base.DataModel != value)
                {
                    base.DataModel = value;

                    // Because a new model is assinged, we also need to update the value for this two attributes
                    ChangeDuration(0);
                    // Duration 0 and clip -1 match what Reset() leaves, and going through the
                    // model's setters raises events if the new model held other values. A
                    // SelectedClipChanging handler can still veto the move to -1.
                    NavigateToClip(-1);
                }
            }
        } 
	    #endregion Public DataMode property, which overrides base class property

        #region VideoController Constructor

        public VideoController():base()
        {
            InitializeComponent();
        } 

        #endregion VideoController Constructor

        #region InitializeComponent() applicaiton default setting overrides

        private void InitializeComponent()
        {
        } 

        #endregion InitializeComponent() applicaiton default setting overrides
        
        #region Virutal NavigateToClip() method 

        /// <summary>
        /// No range check is done here. -1 means no selection, and any other index is accepted
        /// unless a SelectedClipChanging handler vetoes or redirects it.
        /// </summary>
        public virtual void NavigateToClip(int clipIndex)
        {
            try
            {
                if (DataModel == null)
                {
                    return;
                }
                this.DataModel.SelectedClipIndex = clipIndex;
             }
            catch (System.Threading.ThreadAbortException)
            {
                // we need to stop the player
                // currently we swallow this one, as waht we currently have a
                // problem stopping the detached thread calling back to the app UI
            }
            catch (Exception e)
            {
                Console.WriteLine(e.ToString());
            }
        } 
        #endregion Virutal NavigateToClip() method 

        #region Virutal Pause method 

        public virtual void Pause()
        {
            try
            {
                if (DataModel == null)
                {
                    return;
                }
                // Paused is set whether or not a clip is loaded or playing.
                this.DataModel.PlayerState = PlayerWrappedState.Paused;
            }
            catch (System.Threading.ThreadAbortException)
            {
                // we need to stop the player
                // currently we swallow this one, as waht we currently have a
                // problem stopping the detached thread calling back to the app UI
            }
            catch (Exception e)
            {
                Console.WriteLine(e.ToString());
            }
        } 
	    #endregion Virutal Pause method 
        
        #region Virutal Play method 
        public virtual void Play()
        {
            try
            {
                if (DataModel == null)
                {
                    return;
                }
                // Unlike Pause and Stop, this does nothing until the model reports a loaded video,
                // and the caller is not told.
                if (DataModel.IsVideoLoaded)
                {
                    this.DataModel.PlayerState = PlayerWrappedState.Playing;
                }
            }
            catch (System.Threading.ThreadAbortException)
            {
                // we need to stop the player
                // currently we swallow this one, as waht we currently have a
                // problem stopping the detached thread calling back to the app UI
            }
            catch (Exception e)
            {
                Console.WriteLine(e.ToString());
            }
        } 
        #endregion Virutal Play method 

        #region Virutal Stop method 

        public virtual void Stop()
        {
            try
            {
                if (DataModel == null)
                {
                    return;
                }
                // Only the state changes, so Position keeps its last value after a stop.
                this.DataModel.PlayerState = PlayerWrappedState.Stopped;
            }
            catch (System.Threading.ThreadAbortException)
            {
                // we need to stop the player
                // currently we swallow this one, as waht we currently have a
                // problem stopping the detached thread calling back to the app UI
            }
            catch (Exception e)
            {
                Console.WriteLine(e.ToString());
            }
        } 
        #endregion Virutal Stop method 

        #region Virutal SeekTo() and ChangeDuration() methods 
        
        public virtual void SeekTo(long newPosition)
        {
            try
            {
                if (DataModel == null)
                {
                    return;
                }
                // The position is not checked against Duration.
                this.DataModel.Position = newPosition;
            }
            catch (System.Threading.ThreadAbortException)
            {
                // we need to stop the player
                // currently we swallow this one, as waht we currently have a
                // problem stopping the detached thread calling back to the app UI
            }
            catch (Exception e)
            {
                Console.WriteLine(e.ToString());
            }
        }

        public virtual void ChangeDuration(double newDuration)
        {
            try
            {
                if (DataModel == null)
                {
                    return;
                }
                this.DataModel.Duration = newDuration;
            }
            catch (System.Threading.ThreadAbortException)
            {
                // we need to stop the player
                // currently we swallow this one, as waht we currently have a
                // problem stopping the detached thread calling back to the app UI
            }
            catch (Exception e)
            {
                Console.WriteLine(e.ToString());
            }
        }
        
        #endregion Virutal SeekTo() and ChangeDuration() methods 

        #region VideoController class helper methods

        /// <summary>
        /// The model's own reset is guarded. base.ResetModel() runs after it even when that reset
        /// threw, and exceptions from the base call are not caught here.
        /// </summary>
        protected override void ResetModel()
        {
            try
            {
                if (DataModel == null)
                {
                    return;
                }
                this.DataModel.Reset();
            }
            catch (System.Threading.ThreadAbortException)
            {
                // we need to stop the player
                // currently we swallow this one, as waht we currently have a
                // problem stopping the detached thread calling back to the app UI
            }
            catch (Exception e)
            {
                Console.WriteLine(e.ToString());
            }
            base.ResetModel();
        } 
	    #endregion VideoController class helper methods

    }
}
