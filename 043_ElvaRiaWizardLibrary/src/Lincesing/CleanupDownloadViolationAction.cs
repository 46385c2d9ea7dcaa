/*
 * Once activation data exists, clears the violation flag and messages left by failed download
 * attempts; Rollback does nothing.
 */
namespace ElvaRia.Wizard.Library.Lincesing
{
    public class CleanupDownloadViolationAction : ObjectWithSite, IAction
    {
        public void Execute(IWizardData data)
        {
            var model = (ActivateModel)data;
            if (model.ActivateData != null)
            {
                model.Violation.HasViolation = false;
                model.Violation.Message.Clear();
            }
        }

        public void Rollback(IWizardData data)
        {
        }
    }

}
