using System;
using System.Windows.Forms;

namespace ElvaRia.Wizard
{
    /// <summary>
    /// Shows the control of the wizard service's active page, filling the host.
    /// </summary>
    public class WizardPageHost : UserControl, IObjectWithSite
    {
        IWizardService _wizardService;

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

        /// <summary>
        /// Site must be set before this call. Shows the page active now and every later one.
        /// </summary>
        public void Initialize()
        {
            _wizardService = _services.GetRequiredService<IWizardService>();
            _wizardService.ActivePageChanged += WizardService_ActivePageChanged;
            ShowActivePage();
        }

        void WizardService_ActivePageChanged(object sender, EventArgs e)
        {
            // Pages may close from a worker thread; the controls change on the UI thread.
            if (this.InvokeRequired)
            {
                this.Invoke(new MethodInvoker(ShowActivePage));
            }
            else
            {
                ShowActivePage();
            }
        }

        void ShowActivePage()
        {
            IWizardPage page = _wizardService.ActivePage;
            this.SuspendLayout();
            this.Controls.Clear();
            if (page != null)
            {
                page.Control.Dock = DockStyle.Fill;
                this.Controls.Add(page.Control);
            }
            this.ResumeLayout();
        }
    }
}
