using System.Drawing;

namespace ElvaRia.Library.Components.Controls.utilities
{
    /// <summary>
    /// Colours of the slim progress bars: Control for the progress, ControlBackground behind it.
    /// </summary>
    public static class UiColors
    {
        public static Color Control { get { return Color.SteelBlue; } }
        public static Color ControlBackground { get { return Color.LightGray; } }
    }
}
