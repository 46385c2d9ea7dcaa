/*
 * A list box that paints each item as a picture rather than as text. For every row drawn, GetImage
 * raises EvaluateImage so handlers can supply a picture. If none is supplied, it falls back to the
 * item itself when the item is already an Image. OnDrawItem then places the picture in the row
 * according to SizeMode.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.ComponentModel;

namespace ElvaRia.Wizard
{
    /// <summary>
    /// 显示图像列表的控件。
    /// </summary>
    public class ImageListBox : ListBox
    {
        /// <summary>
        /// 初始化 ImageListBox 类的新实例。
        /// </summary>
        public ImageListBox()
        {
            // Owner drawing is what routes painting through OnDrawItem. Without it the base list
            // box would draw item text, and the image code would never run.
            base.DrawMode = DrawMode.OwnerDrawFixed;
        }

        /// <summary>
        /// 图像显示模式。
        /// </summary>
        [Category("Behavior"), DefaultValue(ImageListBoxSizeMode.Normal)]
        public ImageListBoxSizeMode SizeMode
        {
            get;
            set;
        }

        /// <summary>
        /// 指定控件中各项的布局。
        /// </summary>
        [Category("Behavior"), DefaultValue(System.Windows.Forms.DrawMode.OwnerDrawFixed)]
        public override DrawMode DrawMode
        {
            get
            {
                return base.DrawMode;
            }
            set
            {
                base.DrawMode = value;
            }
        }

        /// <summary>
        /// 发生事件 EvaluateImage。
        /// </summary>
        public event EventHandler<EvaluateImageEventArgs> EvaluateImage;

        /// <summary>
        /// 获取指定项的图像。首先获取 EvaluateImage 事件的 Image 属性，
        /// 如果为空，则判定其类型是否为 Image，如果是，则返回其本身。
        /// </summary>
        /// <param name="item">指示要查找其图像的项。</param>
        /// <returns>指定项的图像。或者为 null，如果项没有关联的图像。</returns>
        protected virtual Image GetImage(object item)
        {
            Image result = null;
            EvaluateImageEventArgs e = new EvaluateImageEventArgs() { Item = item };
            // Handlers run in turn on the same args and may set e.Image; with several handlers,
            // the last one to set it wins. An image from a handler takes precedence even when the
            // item is itself an Image.
            this.OnEvaluateImage(e);
            result = e.Image;
            if (result == null && item is Image)
            {//如果此项的类型是图像，则直接返回
                result = (Image)item;
            }
            return result;
        }

        /// <summary>
        /// 引发 EvaluateImage 事件。
        /// </summary>
        /// <param name="e">一个 EvaluateImageEventArgs，包含事件数据。</param>
        protected virtual void OnEvaluateImage(EvaluateImageEventArgs e)
        {
            if (EvaluateImage != null)
            {
                this.EvaluateImage(this, e);
            }
        }

        /// <summary>
        /// 重写父类方法以绘制图像。
        /// </summary>
        /// <param name="e">一个 DrawItemEventArgs，包含事件数据。</param>
        protected override void OnDrawItem(DrawItemEventArgs e)
        {
            // The row background is cleared first in every case, so rows with no picture or an
            // out-of-range index still show as plain background.
            using (System.Drawing.SolidBrush brush_back = new System.Drawing.SolidBrush(this.BackColor))
            {
                e.Graphics.FillRectangle(brush_back, e.Bounds);
            }
            // The index the system passes can fall outside Items, for example -1, so this check
            // keeps Items from being read out of bounds.
            if (e.Index >= 0 && e.Index < this.Items.Count)
            {
                Image image = this.GetImage(this.Items[e.Index]);
                if (image != null)
                {
                    switch (this.SizeMode)
                    {
                        case ImageListBoxSizeMode.Normal:
                            // Normal draws the picture at full size from the row's top-left corner
                            // and crops it. For a 40x40 picture in a 100x20 row, the destination
                            // is cut to 40x20 and the source to the picture's top 40x20 pixels.
                            Rectangle rect_src = new Rectangle(0, 0, image.Width, image.Height);
                            Rectangle rect_dest = new Rectangle(e.Bounds.Left, e.Bounds.Top, image.Width, image.Height);
                            rect_dest.Intersect(e.Bounds);
                            rect_src.Size = rect_dest.Size;
                            e.Graphics.DrawImage(image, rect_dest, rect_src, GraphicsUnit.Pixel);
                            break;
                        case ImageListBoxSizeMode.StretchImage:
                            e.Graphics.DrawImage(image, e.Bounds);
                            break;
                        case ImageListBoxSizeMode.Zoom:
                            // Zoom scales by the smaller ratio to keep the aspect and centres the
                            // result. A 40x20 picture in a 100x20 row gives scale min(2.5, 1) = 1
                            // and size 40x20, drawn 30 pixels in from the left.
                            float zoom_scale = Math.Min((float)e.Bounds.Width / image.Width, (float)e.Bounds.Height / image.Height);
                            int zoom_width = (int)(image.Width * zoom_scale);
                            int zoom_height = (int)(image.Height * zoom_scale);
                            e.Graphics.DrawImage(image, e.Bounds.Left + (e.Bounds.Width - zoom_width) / 2, e.Bounds.Top + (e.Bounds.Height - zoom_height) / 2, zoom_width, zoom_height);
                            break;
                    }
                }
            }
        }
    }
}
