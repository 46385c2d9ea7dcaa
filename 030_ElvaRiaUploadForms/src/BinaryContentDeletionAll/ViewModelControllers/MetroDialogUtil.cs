/*
 * Shows a MahApps Metro two-button message dialog over a shared root window and turns the answer
 * into a WinForms DialogResult, so callers can use it much like MessageBox.Show. RootWindow holds
 * that window for every caller and is dereferenced by ShowMessage, so it must be set first.
 * ShowMessage maps the buttons value to captions, shows the dialog, waits for it to close, then
 * maps the answer back using the same buttons value. Only OKCancel, RetryCancel and YesNo are
 * handled; every other value throws NotSupportedException before any dialog appears.
 */
using System;
using System.Windows.Forms;
using System.Windows.Threading;
using MahApps.Metro.Controls;
using MahApps.Metro.Controls.Dialogs;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModelControllers
{
    public static class MetroDialogUtil
    {
        /// <summary>
        /// Static, so one window hosts the dialogs for the whole process until it is replaced.
        /// </summary>
        private static MetroWindow rootWindow;

        public static MetroWindow RootWindow
        {
            get { return MetroDialogUtil.rootWindow; }
            set { if (MetroDialogUtil.rootWindow != value) MetroDialogUtil.rootWindow = value; }
        }

        /// <summary>
        /// Blocks until the user answers, so the caller always gets a finished result rather than a
        /// task.
        /// </summary>
        public static DialogResult ShowMessage(string message, string title, MessageBoxButtons buttons)
        {
            string affirmativeButtonText = null;
            string negativeButtonText = null;
            DialogResult result = DialogResult.None;

            // Each supported layout sets the affirmative caption first, e.g. YesNo gives "Yes" on
            // the affirmative button and "No" on the negative one.
            switch (buttons)
            {
                case MessageBoxButtons.AbortRetryIgnore:
                    throw new NotSupportedException();
                case MessageBoxButtons.OK:
                    throw new NotSupportedException();
                case MessageBoxButtons.OKCancel:
                    affirmativeButtonText = "OK";
                    negativeButtonText = "Cancel";
                    break;
                case MessageBoxButtons.RetryCancel:
                    affirmativeButtonText = "Retry";
                    negativeButtonText = "Cancel";
                    break;
                case MessageBoxButtons.YesNo:
                    affirmativeButtonText = "Yes";
                    negativeButtonText = "No";
                    break;
                case MessageBoxButtons.YesNoCancel:
                    throw new NotSupportedException();
                default:
                    throw new NotSupportedException();
            }

            // The captions come from the switch above; the dialog animates in but not out.
            MetroDialogSettings settings = new MetroDialogSettings() { AffirmativeButtonText = affirmativeButtonText, NegativeButtonText = negativeButtonText, AnimateShow = true, AnimateHide = false };

            // On the window's thread a nested dispatcher frame keeps messages flowing until the user
            // closes the dialog, so the method returns a finished answer like MessageBox.Show. Only
            // an Affirmative answer counts as acceptance; any other outcome takes the negative branch.
            var dialogTask = DialogManager.ShowMessageAsync(rootWindow, title, message, MessageDialogStyle.AffirmativeAndNegative, settings);
            if (rootWindow.Dispatcher.CheckAccess())
            {
                DispatcherFrame frame = new DispatcherFrame();
                dialogTask.ContinueWith(t => { frame.Continue = false; });
                Dispatcher.PushFrame(frame);
            }
            // On the window's thread the frame has already ended, so Result is complete; on any
            // other thread Result blocks that thread until the dialog closes.
            if (dialogTask.Result == MessageDialogResult.Affirmative)
            {
                // Unsupported cases repeat here but cannot be reached, since the first switch
                // already threw for them.
                switch (buttons)
                {
                    case MessageBoxButtons.AbortRetryIgnore:
                        throw new NotSupportedException();
                    case MessageBoxButtons.OK:
                        throw new NotSupportedException();
                    case MessageBoxButtons.OKCancel:
                        result = DialogResult.OK;
                        break;
                    case MessageBoxButtons.RetryCancel:
                        result = DialogResult.Retry;
                        break;
                    case MessageBoxButtons.YesNo:
                        result = DialogResult.Yes;
                        break;
                    case MessageBoxButtons.YesNoCancel:
                        throw new NotSupportedException();
                    default:
                        throw new NotSupportedException();
                }
            }
            else
            {
                // Both OKCancel and RetryCancel map a non-affirmative answer to Cancel, e.g.
                // declining a RetryCancel dialog gives DialogResult.Cancel rather than anything
                // Retry-related.
                switch (buttons)
                {
                    case MessageBoxButtons.AbortRetryIgnore:
                        throw new NotSupportedException();
                    case MessageBoxButtons.OK:
                        throw new NotSupportedException();
                    case MessageBoxButtons.OKCancel:
                        result = DialogResult.Cancel;
                        break;
                    case MessageBoxButtons.RetryCancel:
                        result = DialogResult.Cancel;
                        break;
                    case MessageBoxButtons.YesNo:
                        result = DialogResult.No;
                        break;
                    case MessageBoxButtons.YesNoCancel:
                        throw new NotSupportedException();
                    default:
                        throw new NotSupportedException();
                }
            }

            // Result is never None here, because every supported case assigns it on both branches.
            return result;
        }
    }
}
