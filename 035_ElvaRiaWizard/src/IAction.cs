/*
 * Declares a step that is executed against wizard data and can be rolled back against it.
 */
namespace ElvaRia.Wizard {
    public interface IAction {
        void Execute(IWizardData data);
        void Rollback(IWizardData data);
    }
}
