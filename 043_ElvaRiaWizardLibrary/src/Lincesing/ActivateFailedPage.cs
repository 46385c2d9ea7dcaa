/*
 * Shows why license activation failed. LoadData reads the violation messages from the
 * ActivateModel into the inherited error label, and IsEnlist includes the page in the wizard only
 * when a violation exists.
 */
using System;
using System.Linq;
using System.Windows.Forms;

namespace ElvaRia.Wizard.Library.Lincesing
{
    public partial class ActivateFailedPage : StandardErrorPage
    {
        private ActivateModel _model;

        public ActivateFailedPage()
        {
            InitializeComponent();
        }

        public override void LoadData(IWizardData data)
        {
            _model = (ActivateModel) data;
            if (_model.Violation.HasViolation)
            {
                // Each violation message goes on its own line, so two messages appear as two lines
                // in the label.
                ErrorMessageLabel.Text = string.Join(Environment.NewLine, _model.Violation.Message.ToArray());
            }
                

            base.LoadData(data);
        }

        public override bool IsEnlist
        {
            get
            {
                // Reads _model, which only LoadData sets, so LoadData must run before the wizard
                // asks this.
                return _model.Violation.HasViolation;
            }
        }

        

        private void NextButton_Click(object sender, EventArgs e)
        {
            OnClosed("@next"); 
        }
    }
}
