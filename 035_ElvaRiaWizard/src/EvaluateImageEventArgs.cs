using System;
using System.Drawing;

namespace ElvaRia.Wizard
{
    /// <summary>
    /// 为 EvaluateImage 事件提供数据。
    /// </summary>
    public class EvaluateImageEventArgs : EventArgs
    {
        /// <summary>
        /// 获取或设置项的图像。
        /// </summary>
        public Image Image
        {
            // Set by the handler. If left null, ImageListBox uses the item when it is an Image.
            get;
            set;
        }

        /// <summary>
        /// 获取或设置要查找其图像的项。
        /// </summary>
        public object Item
        {
            get;
            set;
        }
    }
}
