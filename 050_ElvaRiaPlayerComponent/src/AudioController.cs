using System;

namespace ElvaRia.PlayerComponent
{
    /// <summary>
    /// Forwards volume and mute changes to the attached AudioModel. Every call is a no-op while no
    /// model is attached.
    /// </summary>
    public class AudioController : DataController, IAudioController
    {
        #region Public DataModel property which overrides base class property

        /// <summary>
        /// This hides the base property with a typed view. The base model must be an AudioModel, or
        /// this getter throws InvalidCastException.
        /// </summary>
        public Model.AudioModel DataModel
        {
            get
            {
                if (base.DataModel != null)
                {
                    return (Model.AudioModel)base.DataModel;
                }
                return null;
            }
            set
            {
                if ((Model.AudioModel)base.DataModel != value)
                {
                    base.DataModel = value;
                }
            }
        }
 
        #endregion Public DataModel property which overrides base class property

        #region AudioController class methods

        /// <summary>
        /// The value goes to the model unchanged, with no range check here.
        /// </summary>
        public void ChangeVolume(double newVolume)
        {

            try
            {
                if (DataModel == null)
                {
                    return;
                }

                this.DataModel.Volume = newVolume;
            }
            catch (System.Threading.ThreadAbortException)
            {
                // we need to stop the player
                // currently we swallow this one, as waht we currently have a
                // problem stopping the detached thread calling back to the app UI
            }
            catch (Exception e)
            {
                // Other failures are only written to the console, so the caller never sees an
                // exception or a return value.
                Console.WriteLine(e.ToString());
            }
        }


        public void ChangeMuteStatus(bool newMute)
        {
            try
            {
                if (DataModel == null)
                {
                    return;
                }

                this.DataModel.Mute = newMute;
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

        #endregion AudioController class methods
    }
}
