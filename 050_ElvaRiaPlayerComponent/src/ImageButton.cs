namespace ElvaRia.PlayerComponent
{
    using System.Diagnostics.CodeAnalysis;
    using System.Windows.Forms;
    using System.ComponentModel;

    [DesignTimeVisible(true)]
    public class ImageButton : Button
    {
        /// <summary>
        /// A border size of 0 only takes effect when FlatStyle is Flat.
        /// </summary>
        public ImageButton()
            : base()
        {
            // Turns off the 3D border.
            FlatAppearance.BorderSize = 0;
        }


        /// <summary>
        /// Gets a value indicating whether to show focus cues.
        /// </summary>
        protected override bool ShowFocusCues
        {
            // Always false, so the focus rectangle never appears, even during keyboard navigation.
            get
            {
                // This hides the focus rectangle.
                return false;
            }
        }

    }

}
