/*
 * Error page shown while no activation data has been obtained; it lists the model's violation
 * messages one per line and lets the user opt into manual activation. Next stores that choice and
 * clears the violations, then routes to the next page if manual activation is chosen and skips
 * otherwise; Back returns.
 */
using System;
using System.Linq;
using System.Windows.Forms;

namespace ElvaRia.Wizard.Library.Lincesing
{
    public partial class DownloadFailedPage : StandardErrorPage
    {
        private ActivateModel _model;

        public DownloadFailedPage()
        {
            InitializeComponent();
        }

        public override void LoadData(IWizardData data)
        {
            _model = (ActivateModel) data;
            // Restores the user's earlier choice when the page is shown again.
            EnableManualActivateCheckBox.Checked = _model.ManualActivate;
            ErrorMessageLabel.Text =
                string.Join(Environment.NewLine, _model.Violation.Message.ToArray());
            base.LoadData(data);
        }

        public override bool IsEnlist
        {
            get { return _model.ActivateData == null; }
        }

        private void NextButton_Click(object sender, EventArgs e)
        {
            _model.ManualActivate = EnableManualActivateCheckBox.Checked;
            // Cleared so this failure's messages are not carried into later pages or a later
            // attempt.
            _model.Violation.HasViolation = false;
            _model.Violation.Message.Clear();
            if (EnableManualActivateCheckBox.Checked)
                OnClosed("@next");
            else
                OnClosed("@skip");
        }

        private void BackButton_Click(object sender, EventArgs e)
        {
            OnClosed("@previous");
        }
    }
}
