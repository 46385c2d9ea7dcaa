/*
 * Extends DataModel with mute and volume values. Only subclasses or code in the same assembly can
 * set them. Each setter stores the value and raises its event only when the value actually
 * changes. Volume starts at -1, so the first real value, including 0, always raises VolumeChanged.
 */
using System;

namespace ElvaRia.PlayerComponent.Model
{
    /// <summary>
    /// Audio model declared audio-related attributes in detail. 
    /// </summary>
    public class AudioModel : DataModel, IAudioAttributes
    {
        #region Events

        public event EventHandler<PlayerMuteStatusChangedEventArgs> MuteStatusChanged;
        public event EventHandler<AudioVolumeChangedEventArgs> VolumeChanged;
        #endregion

        #region Properties

        private bool mute = false;
        public bool Mute
        {
            get { return mute; }
            protected internal set
            {
                // Mute starts false, so a first assignment of false raises nothing.
                if (this.mute != value)
                {
                    this.mute = value;
                    this.OnPlayerMuteStatusChanged(new PlayerMuteStatusChangedEventArgs() { Mute = value });
                }
            }
        }

        private double volume = -1;
        public double Volume
        {
            get { return volume; }
            protected internal set
            {
                // Exact double comparison; -1 marks that no volume has been set yet.
                if (this.volume != value)
                {
                    this.volume = value;
                    this.OnPlayerVolumeChanged(new AudioVolumeChangedEventArgs() { Volume = value });
                }
                
            }
        }
        #endregion

        #region Constructors

        public AudioModel()
            : base()
        {

        }

        #endregion 

        #region Methods

        protected virtual void OnPlayerMuteStatusChanged(PlayerMuteStatusChangedEventArgs e)
        {
            if (this.MuteStatusChanged != null)
            {
                this.MuteStatusChanged(this, e);
            }
        }

        protected virtual void OnPlayerVolumeChanged(AudioVolumeChangedEventArgs e)
        {
            if (this.VolumeChanged != null)
            {
                this.VolumeChanged(this, e);
            }
        }

        #endregion
    }

}
