/*
 * Puts up the wizard's confirmation boxes over the main form. InitializeService subscribes to the
 * main form's closing and to the wizard service's ActiveWizardChanging. After that, closing the
 * window or switching wizards while the active wizard's data is dirty and not cancelled asks the
 * user to confirm, and choosing Cancel stops the action. ShowCancelWarnning asks a cancel question
 * on the form's thread, and HideCancelWarnning closes open boxes by their caption.
 */
using System;
using System.Windows.Forms;
using System.ComponentModel;

namespace ElvaRia.Wizard
{
    public class MessageService : ElvaRia.ServiceModel.AbstractService, IMessageService
    {
        IWizardService _wizardService;

        MainForm _mainForm;

        const string CancelMessageTitle = "Confirm Cancel Opteration";

        public override void InitializeService()
        {
            // Both services are resolved from the site. InitializeService must therefore run after
            // the site is set and both services are registered.
            _wizardService = Site.GetRequiredService<IWizardService>();
            _mainForm = Site.GetRequiredService<MainForm>();

            _mainForm.FormClosing += MainForm_FormClosing;
            _wizardService.ActiveWizardChanging += WizardService_ActiveWizardChanging;

            base.InitializeService();
        }

        void MainForm_FormClosing(object sender, FormClosingEventArgs e)
        {
            // Each link is checked for null before Data's flags are read, so no box appears unless
            // there is an active wizard with data.
            if (_wizardService.ActiveWizard != null && _wizardService.ActiveWizard.Data != null && !_wizardService.ActiveWizard.Data.Cancelled && _wizardService.ActiveWizard.Data.IsDirty)
            {
                if (MessageBox.Show(_mainForm, "Current setting has not been saved, do you want to discard it?", _mainForm.Text, MessageBoxButtons.OKCancel, MessageBoxIcon.Information) == DialogResult.Cancel)
                {
                    e.Cancel = true;
                }
            }
        }

        void WizardService_ActiveWizardChanging(object sender, CancelEventArgs e)
        {
            if (_wizardService.ActiveWizard != null && _wizardService.ActiveWizard.Data != null && !_wizardService.ActiveWizard.Data.Cancelled && _wizardService.ActiveWizard.Data.IsDirty)
            {
                // Invoke runs the box on the main form's thread and waits for it to close. So
                // e.Cancel is already set by the time this handler returns to whoever raised the
                // event.
                _mainForm.Invoke(new MethodInvoker(() =>
                {
                    if (MessageBox.Show(_mainForm, "Current setting has not been saved, do you want to discard it?", _mainForm.Text, MessageBoxButtons.OKCancel, MessageBoxIcon.Information) == DialogResult.Cancel)
                    {
                        e.Cancel = true;
                    }
                }));
            }
        }

        public DialogResult ShowCancelWarnning(string message)
        {
            // A null or empty message falls back to a fixed question.
            if (String.IsNullOrEmpty(message))
            {
                message = "Are you sure you want to cancel current operation?";
            }
            return (DialogResult)_mainForm.Invoke(new Func<DialogResult>(() =>
            {
                // The caption is the main form's text, the same title HideCancelWarnning searches
                // for.
                return MessageBox.Show(_mainForm, message, _mainForm.Text, MessageBoxButtons.OKCancel, MessageBoxIcon.Information);
            }));
        }

        [System.Runtime.InteropServices.DllImport("user32.dll", SetLastError = true)]
        static extern IntPtr FindWindowEx(IntPtr hwndParent, IntPtr hwndChildAfter, string lpszClass, string lpszWindow);

        [System.Runtime.InteropServices.DllImport("user32.dll", CharSet = System.Runtime.InteropServices.CharSet.Auto)]
        static extern IntPtr SendMessage(IntPtr hWnd, uint Msg, IntPtr wParam, IntPtr lParam);

        public void HideCancelWarnning()
        {
            // FindWindowEx is Windows' own (user32); elsewhere no box is looked for.
            if (Environment.OSVersion.Platform != PlatformID.Win32NT)
                return;
            uint WM_CLOSE = 0x0010;
            IntPtr hWnd = IntPtr.Zero;
            // Each pass resumes the top-level search after the last window found. It closes every
            // window with the main form's title except the form itself, until FindWindowEx returns
            // zero.
            do
            {
                hWnd = FindWindowEx(IntPtr.Zero, hWnd, null, _mainForm.Text);
                if (hWnd != IntPtr.Zero && hWnd != _mainForm.Handle)
                {
                    SendMessage(hWnd, WM_CLOSE, IntPtr.Zero, IntPtr.Zero);
                }
            }
            while (hWnd != IntPtr.Zero);
        }
    }
}
