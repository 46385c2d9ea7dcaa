/*
 * Applies the licences and is shown only once activation data exists. A failure or a cancellation
 * is recorded in the model's Violation. On closing, the page clears IsDirty and sets Applied from
 * whether any violation was recorded.
 */
using System;
using System.Windows.Forms;

namespace ElvaRia.Wizard.Library.Lincesing
{
    public partial class ApplyLicensesPage : StandardActionPage
    {
        private ActivateModel _model;

        public ApplyLicensesPage()
        {
            InitializeComponent();
        }

        public override void LoadData(IWizardData data)
        {
            _model = (ActivateModel)data;
            base.LoadData(data);
        }

        public override bool IsEnlist
        {
            // False after a failed download, so this page is passed over when there is nothing to
            // apply.
            get { return _model.ActivateData != null; }
        }

        protected override void OnFailed(Exception e)
        {
            _model.Violation.HasViolation = true;
            // The flag and the message are kept together so later pages can show why the apply
            // step failed.
            _model.Violation.Message.Add(e.Message);
            base.OnFailed(e);
        }

        protected override void OnCancel()
        {
            _model.Violation.Message.Add("User cancelled operation.");
            _model.Violation.HasViolation = true;
            base.OnCancel();
        }

        protected override void OnClosed(string followingPage)
        {
            _model.IsDirty = false;
            // Every action ran (no failure, no cancel): the licences are applied.
            _model.Applied = !_model.Violation.HasViolation;
            base.OnClosed(followingPage);
        }

    }
}
