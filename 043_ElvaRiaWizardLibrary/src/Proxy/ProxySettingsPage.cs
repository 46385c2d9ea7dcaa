/*
 * Edits the wizard's HTTP proxy settings. LoadData accepts either a ProxySettingsModel or an
 * ActivateModel, which it converts to that model's lazily created proxy settings, then copies the
 * model into the controls. Next validates the controls, writes them back through UpdateData, calls
 * Save and closes the page. If validation fails, the messages appear in ErrorLabel and the model
 * is not changed. The CheckedChanged handlers keep each panel's Enabled state in step with its
 * check box or radio button, and validation reads that state.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.Text.RegularExpressions;
using ElvaRia.Utils;

namespace ElvaRia.Wizard.Library.Proxy
{
    public partial class ProxySettingsPage : WizardPageTemplate
    {
        private ProxySettingsModel _model;

        public ProxySettingsPage()
        {
            InitializeComponent();
        }

        public override void LoadData(IWizardData data)
        {
            base.LoadData(data);
            // A user-defined conversion is chosen by static type. The data must first be held as
            // an ActivateModel so the cast below uses ActivateModel's implicit operator.
            if (data is Lincesing.ActivateModel)
            {
                var activateModel = (Lincesing.ActivateModel) data;
                _model = (ProxySettingsModel)activateModel;
            }
            else
            {
                _model = (ProxySettingsModel)data;
            }
            
            // Setting Checked raises the CheckedChanged handlers, so the panels' Enabled state
            // follows the loaded model.
            chkRequireProxy.Checked = _model.Enabled;
            chkBypassLocal.Checked = _model.BypassLocal;

            if (_model.IsAutoConfig)
            {
                rdoAutoProxyConfigure.Checked = true;
                txtlAutoProxyConfigureFilePath.Text = _model.AutoScript;
                txtManualProxyAddress.Text = "";
                txtManualProxyPort.Text = "";
            }
            else
            {
                rdoManualProxyConfigure.Checked = true;
                string manualUrl = _model.ManualUrl;
                if (!string.IsNullOrEmpty(manualUrl) && manualUrl.ToLower().StartsWith("http://"))
                {
                    manualUrl = manualUrl.Remove(0, "http://".Length);
                }
                txtManualProxyAddress.Text = manualUrl;
                // A stored port of "0" means no port and shows as an empty box. UpdateData turns
                // an empty box back into "0".
                txtManualProxyPort.Text = (_model.ManualPort != "0") ? _model.ManualPort : string.Empty;
                txtlAutoProxyConfigureFilePath.Text = string.Empty;
            }
            chkRequireAuthenticate.Checked = _model.RequiredAuthentication;
            txtAuthenticateUserName.Text = _model.UserName;
            // The confirmation box is prefilled with the stored password so that ValidatePassword
            // passes when the password is left unchanged.
            confirmPasswordTextBox.Text = txtAuthenticatePassword.Text = _model.Password;
            ErrorLabel.Text = string.Empty;
                                    
        }
     
        private void PreviousButton_Click(object sender, EventArgs e)
        {
            OnClosed(WellknownPages.Previous);
        }

        private void NextButton_Click(object sender, EventArgs e)
        {
            Violation v = ValidateInput();
            if (!v.HasViolation)
            {
                UpdateData();
                _model.Save();
               
                // After a successful save, the page closes toward WellknownPages.Previous, the
                // same target as the Back button.
                OnClosed(WellknownPages.Previous);
            }
            else
            {
                ErrorLabel.Text = string.Join("\r\n",v.Message.ToArray());
            }

        }

        private void UpdateData()
        {
            _model.Enabled = chkRequireProxy.Checked;
            _model.BypassLocal = chkBypassLocal.Checked;
            if (rdoAutoProxyConfigure.Checked)
            {
                _model.IsAutoConfig = true;
                _model.AutoScript = txtlAutoProxyConfigureFilePath.Text;
            }
            else
            {
                _model.IsAutoConfig = false;
                _model.ManualUrl = "http://" + txtManualProxyAddress.Text;
                _model.ManualPort = (!string.IsNullOrEmpty(txtManualProxyPort.Text)) ? txtManualProxyPort.Text: "0";
            }
            _model.RequiredAuthentication = chkRequireAuthenticate.Checked;
            // Credentials are copied only when authentication is required. Otherwise the model
            // keeps its earlier user name and password.
            if (chkRequireAuthenticate.Checked)
            {
                _model.UserName = txtAuthenticateUserName.Text;
                _model.Password = txtAuthenticatePassword.Text;
            }
        }

        private Violation ValidateInput()
        {
            // A control reports Enabled as false when its parent is disabled. When the proxy box
            // is unchecked, pnlProxyOption disables this check box, so validation returns an empty
            // Violation.
            if (!chkRequireAuthenticate.Enabled)
            {
                return new Violation();
            }
            // All three validators run because & evaluates both operands. Their results are
            // combined by Violation's own & operator.
            return ValidateManualAddress() & ValidateAutoScript() & ValidatePassword();
        }

        private Violation ValidateManualAddress()
        {
            Violation violation = new Violation();
            if (rdoManualProxyConfigure.Checked)
            {
                try
                {
                    // The Uri constructor throws on an address it cannot parse, and the
                    // exception's message becomes the violation text.
                    Uri addr = new Uri("http://" + txtManualProxyAddress.Text);
                }
                catch (Exception ex)
                {
                    violation.HasViolation = true;
                    violation.Message.Add(ex.Message);
                }
                // The pattern ^\d*$ accepts an empty port, which UpdateData saves as "0", and
                // rejects input such as "80a".
                Regex nMatcher = new Regex(@"^\d*$");
                if (!nMatcher.IsMatch(txtManualProxyPort.Text))
                {
                    violation.HasViolation = true;
                    violation.Message.Add("HTTP proxy port must be a number.");
                }
            }
            return violation;
        }

        private Violation ValidateAutoScript()
        {
            Violation violation = new Violation();
            if (rdoAutoProxyConfigure.Checked)
            {
                try
                {
                    // An empty path is reported before the model's IsPacScriptAvailable check
                    // runs. Any exception thrown by that check is turned into a message.
                    if (string.IsNullOrEmpty(txtlAutoProxyConfigureFilePath.Text))
                    {
                        violation.HasViolation = true;
                        violation.Message.Add(string.Format("Please enter auto proxy settings file path."
                            , txtlAutoProxyConfigureFilePath.Text));
                    }
                    else if (!_model.IsPacScriptAvailable(txtlAutoProxyConfigureFilePath.Text))
                    {
                        violation.HasViolation = true;
                        violation.Message.Add(string.Format("File {0} does not exist."
                            , txtlAutoProxyConfigureFilePath.Text));
                    }
                }
                catch (Exception ex)
                {
                    violation.HasViolation = true;
                    violation.Message.Add(ex.Message);
                }
            }
            return violation;
        }

        private Violation ValidatePassword()
        {
            Violation violation = new Violation();
            // The two boxes are compared only when authentication is required. UpdateData takes
            // the password from the first box.
            if ((chkRequireAuthenticate.Checked) && (confirmPasswordTextBox.Text != txtAuthenticatePassword.Text))
            {
                violation.HasViolation = true;
                violation.Message.Add("The password was not correctly confirmed. Please ensure that the password and confirmation match exactly.");
            }
            return violation;
        }


        private void chkRequireProxy_CheckedChanged(object sender, EventArgs e)
        {
            // Disabling this panel also disables every control inside it, including
            // chkRequireAuthenticate, and ValidateInput tests that check box.
            pnlProxyOption.Enabled = chkRequireProxy.Checked;
        }

        private void rdoManualProxyConfigure_CheckedChanged(object sender, EventArgs e)
        {
            // Both radio buttons sit in grpProxyType, so checking one unchecks the other and both
            // handlers run, leaving exactly one address panel enabled.
            pnlManualProxyUrl.Enabled = rdoManualProxyConfigure.Checked;
        }

        private void rdoAutoProxyConfigure_CheckedChanged(object sender, EventArgs e)
        {
            pnlAutoProxyUrl.Enabled = rdoAutoProxyConfigure.Checked;
        }

        private void chkRequireAuthenticate_CheckedChanged(object sender, EventArgs e)
        {
            grpAuthentication.Enabled = chkRequireAuthenticate.Checked;
        }

        private void SkipButton_Click(object sender, EventArgs e)
        {
            OnClosed(WellknownPages.Skip);
        }

        public override bool IsEnlist
        {
            // Reads _model, so LoadData must have run first.
            get { return _model.ShowProxySettings;}
        }
    }

    public static class UtilHelper
    {
        /// <summary>
        /// GetCurrentProxy is called inside the using block, so its result is obtained before the
        /// CvNetEx is disposed.
        /// </summary>
        public static System.Net.IWebProxy GetProxySettings()
        {
            using (ElvaRiaPackageUtil.CvNetEx cvNetEx = new ElvaRiaPackageUtil.CvNetEx())
            {
                return cvNetEx.GetCurrentProxy();
            }
        }
    }
}
