using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

namespace ElvaRia.CvControls
{
	/// <summary>
	/// A label on a rounded rectangle filled with a linear gradient from BeginColor to EndColor; the
	/// label's own painting then draws Text with TextAlign over it.
	/// </summary>
	public class GradientLabel : Label
	{
		private Color beginColor = Color.DodgerBlue;
		private Color endColor = Color.DarkBlue;
		private int cornerRadius;
		private LinearGradientMode linearGradientMode = LinearGradientMode.Vertical;

		public Color BeginColor
		{
			get { return beginColor; }
			set { beginColor = value; Invalidate(); }
		}

		public Color EndColor
		{
			get { return endColor; }
			set { endColor = value; Invalidate(); }
		}

		public int CornerRadius
		{
			get { return cornerRadius; }
			set { cornerRadius = value; Invalidate(); }
		}

		public LinearGradientMode LinearGradientMode
		{
			get { return linearGradientMode; }
			set { linearGradientMode = value; Invalidate(); }
		}

		protected override void OnPaintBackground(PaintEventArgs e)
		{
			base.OnPaintBackground(e);
			Rectangle bounds = ClientRectangle;
			if (bounds.Width <= 0 || bounds.Height <= 0)
				return;
			// The brush spans one pixel more each side, so its wrap-around never shows on the edges.
			Rectangle brushBounds = Rectangle.Inflate(bounds, 1, 1);
			using (GraphicsPath path = RoundedRectangle(bounds, cornerRadius))
			using (var brush = new LinearGradientBrush(brushBounds, beginColor, endColor, linearGradientMode))
			{
				SmoothingMode oldMode = e.Graphics.SmoothingMode;
				if (cornerRadius > 0)
					e.Graphics.SmoothingMode = SmoothingMode.AntiAlias;
				e.Graphics.FillPath(brush, path);
				e.Graphics.SmoothingMode = oldMode;
			}
		}

		private static GraphicsPath RoundedRectangle(Rectangle bounds, int radius)
		{
			var path = new GraphicsPath();
			int diameter = System.Math.Min(2 * radius, System.Math.Min(bounds.Width, bounds.Height));
			if (diameter <= 0)
			{
				path.AddRectangle(bounds);
				return path;
			}
			var arc = new Rectangle(bounds.Location, new Size(diameter, diameter));
			path.AddArc(arc, 180, 90);
			arc.X = bounds.Right - diameter;
			path.AddArc(arc, 270, 90);
			arc.Y = bounds.Bottom - diameter;
			path.AddArc(arc, 0, 90);
			arc.X = bounds.Left;
			path.AddArc(arc, 90, 90);
			path.CloseFigure();
			return path;
		}
	}
}
