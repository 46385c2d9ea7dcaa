using System.Drawing;
using System.Windows.Forms;

namespace CaptureAndConvert.Utilities
{
    /// <summary>A see-through panel that shows a channel's icon over the preview while the tuner switches.</summary>
    public class TransparantPanel : Panel
    {
        private Image _channelIconToTune;

        public TransparantPanel()
        {
            SetStyle(ControlStyles.SupportsTransparentBackColor | ControlStyles.OptimizedDoubleBuffer | ControlStyles.AllPaintingInWmPaint | ControlStyles.UserPaint, true);
            BackColor = Color.Transparent;
        }

        /// <summary>The resource key of the channel icon shown.</summary>
        public string ChannelIconKey { get; set; }

        /// <summary>The icon of the channel being tuned, drawn centred.</summary>
        public Image ChannelIconToTune
        {
            get { return _channelIconToTune; }
            set
            {
                _channelIconToTune = value;
                Invalidate();
            }
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            Image icon = _channelIconToTune;
            if (icon == null)
                return;
            float scale = System.Math.Min(1f, System.Math.Min((float)Width / icon.Width, (float)Height / icon.Height));
            int w = (int)(icon.Width * scale), h = (int)(icon.Height * scale);
            e.Graphics.DrawImage(icon, (Width - w) / 2, (Height - h) / 2, w, h);
        }
    }
}
