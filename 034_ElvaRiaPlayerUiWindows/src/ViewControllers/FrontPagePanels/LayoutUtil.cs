/*
 * Geometry helpers for the front-page layout: they derive rectangles from an available area by
 * padding it, by fitting a fixed width-to-height ratio inside it, or by offset and size ratios,
 * and then copy a computed PanelInfo onto a Windows Forms control.
 */
using System;
using System.ComponentModel.Design;
using System.Drawing;
using System.Windows.Forms;
using ElvaRia.Player.Ui.Windows.Models;

namespace ElvaRia.Player.Ui.Windows.ViewControllers.FrontPagePanels {
    static class LayoutUtil {

        public static void SetPanelInfo(PanelInfo panelInfo, int left, int top, int width, int height) {
            panelInfo.Left = left;
            panelInfo.Top = top;
            panelInfo.Width = width;
            panelInfo.Height = height;
            // Uses three decimal digits rather than the one-digit default, so a 1920 by 1080
            // rectangle records 1.778 instead of 1.8.
            panelInfo.Scale = PanelInfo.GetScale(width, height, 3);
        }

        public static Rectangle AddPadding(Rectangle area, Padding padding) {
            int left = area.Left + padding.Left;
            int top = area.Top + padding.Top;
            // Results are not clamped, so padding wider or taller than the area yields a negative
            // width or height.
            int width = area.Width - padding.Left - padding.Right;
            int height = area.Height - padding.Top - padding.Bottom;

            return new Rectangle(left, top, width, height);
        }

        public static Rectangle GetScaledArea(Rectangle actualArea, double originalScale) {
            // The area's ratio is rounded to one digit. Example: a 1000 by 700 area (1.4) with
            // originalScale 1.8 takes the second branch, giving a height of floor(555.6) = 555 and
            // a y offset of 72; equal ratios return the area unchanged.
            double maxScale = PanelInfo.GetScale(actualArea.Width, actualArea.Height);

            int x = actualArea.X;
            int y = actualArea.Y;
            int width = actualArea.Width;
            int height = actualArea.Height;

            if (maxScale > originalScale) {
                width = (int)Math.Floor(height * originalScale);
                x += (actualArea.Width - width) / 2;

            } else if (maxScale < originalScale) {
                height = (int)Math.Floor(width / originalScale);
                y += (actualArea.Height - height) / 2;
            }

            return new Rectangle(x, y, width, height);
        }

        public static Rectangle GetScaledOffsetArea(Rectangle actualArea, int widthOffset, int heightOffset, double widthToAreaScale, double heightToArea) {
            int x = actualArea.X + widthOffset;
            int y = actualArea.Y + heightOffset;
            int width = (int)Math.Floor(actualArea.Width * widthToAreaScale);
            int height = (int)Math.Floor(actualArea.Height * heightToArea);

            return new Rectangle(x, y, width, height);
        }

        public static void UpdatePanelDimension(Control panel, PanelInfo panelInfo) {

            // Returns early when nothing differs, so no SuspendLayout/ResumeLayout cycle runs;
            // otherwise only the changed properties are set, and the finally block calls
            // ResumeLayout even if a setter throws.
            if (panel.Left == panelInfo.Left && panel.Top == panelInfo.Top &&
                    panel.Width == panelInfo.Width && panel.Height == panelInfo.Height)
                    return;

            try {
                panel.SuspendLayout();

                if (panel.Left != panelInfo.Left)
                    panel.Left = panelInfo.Left;

                if (panel.Top != panelInfo.Top)
                    panel.Top = panelInfo.Top;

                if (panel.Width != panelInfo.Width)
                    panel.Width = panelInfo.Width;

                if (panel.Height != panelInfo.Height)
                    panel.Height = panelInfo.Height;

            } finally {
                panel.ResumeLayout();
            }
        }
        
    }
}
