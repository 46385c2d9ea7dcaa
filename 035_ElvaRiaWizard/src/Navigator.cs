/*
 * A side list of the wizard service's wizards that both shows and drives which one is active.
 * Initialize runs after the site is set; it fills the list and subscribes to the service. Picking
 * a row sets ActiveWizard, and ActiveWizardChanged brings the selection back in line. Rows are
 * owner-drawn: the selected title in orange, earlier titles in the normal colour, later ones pale,
 * with a down arrow under every row but the last.
 */
using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using System.Collections.Generic;

namespace ElvaRia.Wizard
{
    /// <summary>
    /// 导航栏。
    /// </summary>
    public partial class Navigator : UserControl, IObjectWithSite
    {
        IWizardService _wizardService;

        /// <summary>
        /// Shared by every row, so long titles are cut with an ellipsis character.
        /// </summary>
        StringFormat _stringFormat = new StringFormat(StringFormat.GenericDefault) { Trimming = StringTrimming.EllipsisCharacter };

        /// <summary>
        /// 初始化 Navigator 类的新实例。
        /// </summary>
        public Navigator()
        {
            InitializeComponent();
        }

        /// <summary>
        /// 初始化此控件。
        /// </summary>
        public void Initialize()
        {
            _wizardService = _services.GetRequiredService<IWizardService>();

            _wizardService.ActiveWizardChanged += WizardService_ActiveWizardChanged;
            _wizardService.NavigatableChanged += WizardService_NavigatableChanged;

            this.listBox.Items.AddRange(_wizardService.Wizards.ToArray());
            // The list is usable only when both the service and the application setting allow
            // navigation; the setting alone can lock it.
            this.listBox.Enabled = _wizardService.Navigatable && Properties.Settings.Default.Navigatable;
            // Selecting here raises SelectedIndexChanged, which writes the same wizard back to the
            // service now that _wizardService is set.
            this.listBox.SelectedItem = _wizardService.ActiveWizard;
        }

        void WizardService_NavigatableChanged(object sender, EventArgs e)
        {
            this.listBox.Enabled = _wizardService.Navigatable && Properties.Settings.Default.Navigatable;
        }

        void WizardService_ActiveWizardChanged(object sender, EventArgs e)
        {
            if (_wizardService.ActiveWizard != this.listBox.SelectedItem)
            {
                this.listBox.SelectedItem = _wizardService.ActiveWizard;
            }
            // Colours and arrows depend on SelectedIndex, so every row is repainted even when the
            // selection already matched.
            this.listBox.Invalidate();
        }

        #region IObjectWithSite 成员

        IServiceProvider _services;

        IServiceProvider IObjectWithSite.Site
        {
            get
            {
                return _services;
            }
            set
            {
                _services = value;
            }
        }

        #endregion

        void listBox_SelectedIndexChanged(object sender, EventArgs e)
        {
            // The service field is null before Initialize, so selection changes made before then
            // are ignored.
            if (_wizardService != null)
            {
                _wizardService.ActiveWizard = (IWizard)this.listBox.SelectedItem;
            }
        }

        int? _arrowMarginLeft;

        int GetArrowMarginLeft(Graphics g)
        {//箭头左侧位置
            if (this.listBox.Items.Count > 0)
            {
                if (!_arrowMarginLeft.HasValue)
                {
                    // The margin centres the arrow under the narrowest title. Titles 80 and 100
                    // pixels wide with a 16-pixel arrow give (80 - 16) / 2 = 32. The value is
                    // computed once and cached, so later changes to items or font do not update
                    // it.
                    int maxWidth = (int)Math.Ceiling(this.listBox.Items.Cast<IWizard>().Select(item => g.MeasureString(this.listBox.GetItemText(item), this.listBox.Font).Width).Min());
                    _arrowMarginLeft = (maxWidth - Properties.Resources.ArrowdownImage.Width) / 2;
                }
                return _arrowMarginLeft.Value;
            }
            // An empty list gives margin 0 and leaves the cache unset.
            return 0;
        }

        void listBox_DrawItem(object sender, DrawItemEventArgs e)
        {
            using (System.Drawing.SolidBrush brush_back = new System.Drawing.SolidBrush(this.listBox.BackColor))
            {
                e.Graphics.FillRectangle(brush_back, e.Bounds);
            }

            Color textColor;

            if ((e.State & DrawItemState.Selected) == DrawItemState.Selected)
            {//选定
                textColor = Color.FromArgb(248, 152, 29);
            }
            else if (e.Index < this.listBox.SelectedIndex)
            {
                textColor = this.listBox.ForeColor;
            }
            else
            {
                textColor = Color.FromArgb(219, 219, 219);
            }

            int textHeight;

            using (System.Drawing.SolidBrush brush_text = new System.Drawing.SolidBrush(textColor))
            {
                string text;
                if (e.Index >= 0)
                {
                    text = this.listBox.GetItemText(this.listBox.Items[e.Index]);
                }
                else
                {
                    // A negative index is drawn with placeholder text.
                    text = "Wizard Title";
                }
                textHeight = (int)Math.Ceiling(e.Graphics.MeasureString(text, this.listBox.Font).Height);
                e.Graphics.DrawString(text, this.listBox.Font, brush_text, e.Bounds, _stringFormat);
            }

            const int VerticalSpacing = 3;
            // No arrow follows the last row. Arrows under rows before the selection use the dark
            // image and the rest the light one, placed 3 pixels below the measured text.
            if (e.Index < this.listBox.Items.Count - 1)
            {//箭头
                Image image = e.Index < this.listBox.SelectedIndex ? Properties.Resources.ArrowDownDarkImage : Properties.Resources.ArrowdownImage;
                e.Graphics.DrawImage(image, new Point(this.GetArrowMarginLeft(e.Graphics) + e.Bounds.Left, e.Bounds.Top + VerticalSpacing + textHeight));
            }
        }
    }
}
