/*
 * Declares a service that shows a cancel warning, returning the dialog result, and hides it again.
 */
namespace ElvaRia.Wizard {
    public interface IMessageService {
        void HideCancelWarnning();
        System.Windows.Forms.DialogResult ShowCancelWarnning(string message = null);
    }
}
