// Stand-in for MahApps.Metro, the outside WPF control library: the Metro window and content control
// (plain WPF Window / ContentControl) and the message dialog, which hands on to System.Windows.MessageBox.
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;

namespace MahApps.Metro.Controls
{
    public class MetroContentControl : ContentControl { }

    public class MetroWindow : Window { }
}

namespace MahApps.Metro.Controls.Dialogs
{
    public enum MessageDialogStyle { Affirmative, AffirmativeAndNegative, AffirmativeAndNegativeAndSingleAuxiliary, AffirmativeAndNegativeAndDoubleAuxiliary }

    public enum MessageDialogResult { Canceled = -1, Negative = 0, Affirmative = 1, FirstAuxiliary, SecondAuxiliary }

    public class MetroDialogSettings
    {
        public string AffirmativeButtonText { get; set; } = "OK";
        public string NegativeButtonText { get; set; } = "Cancel";
        public bool AnimateShow { get; set; } = true;
        public bool AnimateHide { get; set; } = true;
    }

    public static class DialogManager
    {
        /// <summary>
        /// Shows the message in a WPF message box owned by the window (OK/Cancel for a two-button style,
        /// OK alone otherwise). The answer is already known when the task is returned: OK → Affirmative,
        /// anything else → Negative.
        /// </summary>
        public static Task<MessageDialogResult> ShowMessageAsync(this MetroWindow window, string title, string message,
            MessageDialogStyle style = MessageDialogStyle.Affirmative, MetroDialogSettings settings = null)
        {
            MessageBoxButton buttons = style == MessageDialogStyle.Affirmative ? MessageBoxButton.OK : MessageBoxButton.OKCancel;
            MessageBoxResult answer = window != null
                ? MessageBox.Show(window, message, title, buttons)
                : MessageBox.Show(message, title, buttons);
            return Task.FromResult(answer == MessageBoxResult.OK || answer == MessageBoxResult.Yes
                ? MessageDialogResult.Affirmative : MessageDialogResult.Negative);
        }
    }
}
