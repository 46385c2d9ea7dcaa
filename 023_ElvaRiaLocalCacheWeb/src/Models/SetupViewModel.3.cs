/*
 * Page model for the setup flow: the logo is not clickable, and the second constructor also
 * records the current step.
 */
namespace ElvaRia.LocalCache.Web.Models
{
    public class SetupViewModel : BaseViewModel
    {
        public SetupStep CurrentStep { get; set; }

        public SetupViewModel()
        {
            LogoClickable = false;
        }

        public SetupViewModel(SetupStep currentStep) : this()
        {
            CurrentStep = currentStep;
        }
    }
}
