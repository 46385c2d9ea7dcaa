/*
 * Holds a panel's position, size and width-to-height ratio, with helpers that convert among width,
 * height and ratio.
 */
using System;

namespace ElvaRia.Player.Ui.Windows.Models {
	internal class PanelInfo {
        public const int DEFAULT_SCALE_DIGITS = 1;

	    public int Left { get; set; }

        public int Top { get; set; }

	    public int Width { get; set; }

	    public int Height { get; set; }

	    public double Scale { get; set; }

	    public static double GetScale(int width, int height) {
	        return GetScale(width, height, DEFAULT_SCALE_DIGITS);
	    }

        public static double GetScale(int width, int height, int digits) {
            // Rounds to one digit by default: 1920/1080 becomes 1.8, so GetWidth(1080, 1.8)
            // returns 1944, not 1920.
            return Math.Round((width * 1.0 / height), digits);
        }

        public static int GetWidth(int height, double scale) {
            return (int)Math.Round(height * scale);
        }

        public static int GetHeight(int width, double scale) {
            return (int)Math.Round(width / scale);
        }
    }
}
