/*
 * Shows a status picture beside a line of text in a user control whose picture box and label come
 * from its designer half. Setting Image swaps the picture box to one of three embedded resources.
 * Text reads and writes the label instead of the control's own text.
 */
using System.Windows.Forms;
using System.Drawing;

namespace ElvaRia.Wizard
{
    /// <summary>
    /// 包含进度图样的进度条。
    /// </summary>
    public partial class CycleProgressBar : UserControl
    {
        /// <summary>
        /// 初始化 CycleProgressBar 类的新实例。
        /// </summary>
        public CycleProgressBar()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Last value given to Image. Each set compares against it, so an unchanged value skips the
        /// reload, and the update delegate reads it when it runs.
        /// </summary>
        CycleProgressBarImage _image;

        /// <summary>
        /// 获取或设置一个值，指示在控件上显示的图样。
        /// </summary>
        public CycleProgressBarImage Image
        {
            get
            {
                return _image;
            }
            set
            {
                // Pictures load only when the value changes. Invoke runs the update on the UI
                // thread when a call comes from another thread.
                if (_image != value)
                {
                    _image = value;
                    MethodInvoker update = new MethodInvoker(() =>
                    {
                        // A value that matches none of the three cases leaves the picture box
                        // showing whatever it showed before.
                        switch (_image)
                        {
                            case CycleProgressBarImage.Processing:
                                this.pictureBox1.Image = Properties.Resources.CycleWaitImage;
                                break;
                            case CycleProgressBarImage.Success:
                                this.pictureBox1.Image = Properties.Resources.SuccessImage;
                                break;
                            case CycleProgressBarImage.Failure:
                                this.pictureBox1.Image = Properties.Resources.FailureImage;
                                break;
                        }
                    });
                    if (this.InvokeRequired)
                        this.Invoke(update);
                    else
                        update();
                }
            }
        }

        /// <summary>
        /// 获取或设置与此控件关联的文本。
        /// </summary>
        public override string Text
        {
            get
            {
                // The text is held only in the label, so the base control's own text is never read
                // or set here.
                return this.TextLabel.Text;
            }
            set
            {
                this.TextLabel.Text = value;
            }
        }
    }
}
