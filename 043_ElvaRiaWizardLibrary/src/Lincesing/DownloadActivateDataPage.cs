/*
 * Runs the page's download actions while the progress bar shows a marquee. The page enlists only
 * when automatic activation was chosen and a download was requested. Closing it clears
 * TryDownload, so it is not shown again until the activation type page sets the flag again. A
 * cancellation is recorded as a violation.
 */
using System.Windows.Forms;
using ElvaRia.ServiceModel;

namespace ElvaRia.Wizard.Library.Lincesing
{
    public partial class DownloadActivateDataPage : StandardActionPage
    {
        private ActivateModel _model;

        public DownloadActivateDataPage()
        {
            InitializeComponent();
        }

        public override void LoadData(IWizardData data)
        {
            _model = (ActivateModel)data;
            base.LoadData(data);
        }

        protected override void ExecuteActions()
        {
            IProgressMonitor progressMonitor = Services.GetService<IProgressMonitor>();
            if(progressMonitor != null)
                progressMonitor.Style = ProgressMonitorStyle.Marquee;
            // The style is restored in finally, so an exception from the actions does not leave
            // the marquee running; a missing progress monitor is skipped both times.
            try
            {
                base.ExecuteActions();
            }
            finally
            {
                if(progressMonitor != null)
                    progressMonitor.Style = ProgressMonitorStyle.Blocks;
            }
        }

        protected override void OnCancel()
        {
            _model.Violation.Message.Add("User cancelled operation.");
            _model.Violation.HasViolation = true;
            base.OnCancel();
        }

        protected override void OnClosed(string followingPage)
        {
            // Cleared on every close, whatever the following page, so the download runs once per
            // request.
            _model.TryDownload = false;
            base.OnClosed(followingPage);
        }

        public override bool IsEnlist { get { return _model.AutoActivate && _model.TryDownload; } }
    }
}
