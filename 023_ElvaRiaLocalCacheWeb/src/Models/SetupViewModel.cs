/*
 * Page model for setup steps. Both constructors leave the logo unclickable; the second does so
 * through this() before it records the current step.
 */
namespace ElvaRia.LocalCache.Web.Models
{
    public class SetupViewModel : BaseViewModel
    {
        public SetupViewModel()
        {
            LogoClickable = false;
        }

        public SetupViewModel(SetupStep currentStep) : this()
        {
            CurrentStep = currentStep;
        }
        
        public SetupStep CurrentStep { get; set; }
    }
}
