using System.Drawing;

namespace ElvaRia.PlayerComponent
{
    /// <summary>
    /// Colours of the player's seek slider and volume marker.
    /// </summary>
    internal static class UiColors
    {
        public static Color MediaSlider { get { return Color.SteelBlue; } }
        public static Color MediaSliderActive { get { return Color.RoyalBlue; } }
        public static Color MediaSliderProgress { get { return Color.SkyBlue; } }
        public static Color VolumeIndicator { get { return Color.DimGray; } }
        public static Color VolumeIndicatorActive { get { return Color.RoyalBlue; } }
    }
}
