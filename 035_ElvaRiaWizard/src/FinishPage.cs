/*
 * Last wizard page. Its one button is named Cancel in the designer but is wired to
 * CloseButton_Click, which asks the wizard service to exit.
 */
using System;

namespace ElvaRia.Wizard
{
    /// <summary>
    /// 表示向导的结束页。
    /// </summary>
    public partial class FinishPage : WizardPageTemplate
    {
        /// <summary>
        /// 初始化 FinishPage 类的新实例。
        /// </summary>
        public FinishPage()
        {
            InitializeComponent();
        }

        void CloseButton_Click(object sender, EventArgs e)
        {
            Services.GetRequiredService<IWizardService>().Exit();
        }
    }
}
