/*
 * Extends the player control with a SeamlessPlayerWrapped that shares the controllers from the
 * base constructor, draws into the base render panel and is disposed with the control.
 */
using System;
using System.Windows.Forms;

using ElvaRia.CvControls;
using ElvaRia.PlayerComponent.Data;
using ElvaRia.PlayerComponent.Model;
using ElvaRia.PlayerComponent.Resources;


namespace ElvaRia.PlayerComponent
{
    public class SeamlessPlayerWithController : PlayerWithController
    {
		#region Private Variables
		private SeamlessPlayerWrapped hdlPlayer;
        #endregion
        
        public SeamlessPlayerWithController() : base()
        {
            // The base constructor and its own private InitializeComponent have already run, so
            // the controllers read below are the bound hdlCtrlVideo and hdlCtrlAudio.
            InitializeComponent();
            
            IVideoView videoPlayer = this.hdlPlayer;
            videoPlayer.DataController = ((IVideoView)this).DataController;
            
            IAudioView audioPlayer = this.hdlPlayer;
            audioPlayer.DataController = ((IAudioView)this).DataController;
            
            this.hdlPlayer.RenderPanel = this.PlayerRenderPanel;
        }
        
        private void InitializeComponent()
        {
        	this.hdlPlayer = new SeamlessPlayerWrapped();
            this.SuspendLayout();
            this.hdlPlayer.RenderPanel = null;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.Name = "SeamlessPlayerWithController";
            this.ResumeLayout(false);
        }

        #region Override: Dispose
        /// <summary>
        /// The player is disposed whatever the disposing flag is.
        /// </summary>
        protected override void Dispose(Boolean disposing)
        {
            if(this.hdlPlayer != null)
            	this.hdlPlayer.Dispose();
            
            base.Dispose(disposing);
        }
        #endregion
    }
}
