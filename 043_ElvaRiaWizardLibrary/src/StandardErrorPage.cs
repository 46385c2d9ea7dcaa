using System.Windows.Forms;

namespace ElvaRia.Wizard.Library
{
    /// <summary>
    /// Base of the pages that report a failure of the wizard (the failed download or activation):
    /// the message label in the content area; each page fills it and adds its own buttons.
    /// </summary>
    public class StandardErrorPage : WizardPageTemplate
    {
        protected Label ErrorMessageLabel;

        public StandardErrorPage()
        {
            ErrorMessageLabel = new Label { Name = "ErrorMessageLabel" };
            ContentPanel.Controls.Add(ErrorMessageLabel);
        }
    }
}
