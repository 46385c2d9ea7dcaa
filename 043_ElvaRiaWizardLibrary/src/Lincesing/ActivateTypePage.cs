/*
 * Records whether licences should be activated automatically. Next copies the radio button choice
 * into the shared ActivateModel, clears any earlier activation data and, for automatic activation,
 * asks for a download. Previous, Next and Skip each close the page with a routing token.
 */
using System;
using System.Windows.Forms;

namespace ElvaRia.Wizard.Library.Lincesing
{
    public partial class ActivateTypePage : WizardPageTemplate
    {
        private ActivateModel _model;

        public ActivateTypePage()
        {
            InitializeComponent();
        }

        public override void LoadData(IWizardData data)
        {
            _model = (ActivateModel)data;
            base.LoadData(data);
        }

        private void PreviousButton_Click(object sender, EventArgs e)
        {
            base.OnClosed("@previous");
        }

        private void NextButton_Click(object sender, EventArgs e)
        {
            _model.AutoActivate = AutoActivateRadioButton.Checked;
            // Cleared so the download actions, which run only while ActivateData is null, fetch
            // afresh.
            _model.ActivateData = null;
            if (_model.AutoActivate)
                _model.TryDownload = true;
            base.OnClosed("@next");
        }

        private void SkipButton_Click(object sender, EventArgs e)
        {
            base.OnClosed("@skip");
        }
    }
}
