namespace ElvaRia.Wizard.Library.Proxy
{
    partial class ProxySettingsPage
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        private System.Windows.Forms.CheckBox chkRequireProxy;
        private System.Windows.Forms.GroupBox grpAuthentication;
        private System.Windows.Forms.Label lblAuthenticateUserName;
        private System.Windows.Forms.Label lblAuthenticatePassword;
        private System.Windows.Forms.TextBox txtAuthenticateUserName;
        private System.Windows.Forms.TextBox txtAuthenticatePassword;
        private System.Windows.Forms.GroupBox grpProxyType;
        private System.Windows.Forms.Panel pnlAutoProxyUrl;
        private System.Windows.Forms.Label lblAutoProxyConfigureFilePath;
        private System.Windows.Forms.TextBox txtlAutoProxyConfigureFilePath;
        private System.Windows.Forms.Label lblManualProxyAddress;
        private System.Windows.Forms.TextBox txtManualProxyAddress;
        private System.Windows.Forms.Label lblManualProxyPort;
        private System.Windows.Forms.TextBox txtManualProxyPort;
        private System.Windows.Forms.RadioButton rdoManualProxyConfigure;
        private System.Windows.Forms.CheckBox chkBypassLocal;
        private System.Windows.Forms.RadioButton rdoAutoProxyConfigure;
        private System.Windows.Forms.CheckBox chkRequireAuthenticate;
        private System.Windows.Forms.Label lblConfirmPassword;
        private System.Windows.Forms.TextBox confirmPasswordTextBox;
        private System.Windows.Forms.Button NextButton;
        private System.Windows.Forms.Button PreviousButton;
        private System.Windows.Forms.Panel pnlManualProxyUrl;
        private System.Windows.Forms.Label ErrorLabel;
        private System.Windows.Forms.Panel pnlProxyOption;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.chkRequireProxy = new System.Windows.Forms.CheckBox();
            this.grpProxyType = new System.Windows.Forms.GroupBox();
            this.pnlAutoProxyUrl = new System.Windows.Forms.Panel();
            this.lblAutoProxyConfigureFilePath = new System.Windows.Forms.Label();
            this.txtlAutoProxyConfigureFilePath = new System.Windows.Forms.TextBox();
            this.pnlManualProxyUrl = new System.Windows.Forms.Panel();
            this.lblManualProxyAddress = new System.Windows.Forms.Label();
            this.txtManualProxyAddress = new System.Windows.Forms.TextBox();
            this.lblManualProxyPort = new System.Windows.Forms.Label();
            this.txtManualProxyPort = new System.Windows.Forms.TextBox();
            this.rdoManualProxyConfigure = new System.Windows.Forms.RadioButton();
            this.chkBypassLocal = new System.Windows.Forms.CheckBox();
            this.rdoAutoProxyConfigure = new System.Windows.Forms.RadioButton();
            this.grpAuthentication = new System.Windows.Forms.GroupBox();
            this.lblConfirmPassword = new System.Windows.Forms.Label();
            this.confirmPasswordTextBox = new System.Windows.Forms.TextBox();
            this.lblAuthenticateUserName = new System.Windows.Forms.Label();
            this.lblAuthenticatePassword = new System.Windows.Forms.Label();
            this.txtAuthenticateUserName = new System.Windows.Forms.TextBox();
            this.txtAuthenticatePassword = new System.Windows.Forms.TextBox();
            this.chkRequireAuthenticate = new System.Windows.Forms.CheckBox();
            this.NextButton = new System.Windows.Forms.Button();
            this.PreviousButton = new System.Windows.Forms.Button();
            this.ErrorLabel = new System.Windows.Forms.Label();
            this.pnlProxyOption = new System.Windows.Forms.Panel();
            this.ButtonsPanel.SuspendLayout();
            this.ContentPanel.SuspendLayout();
            this.grpProxyType.SuspendLayout();
            this.pnlAutoProxyUrl.SuspendLayout();
            this.pnlManualProxyUrl.SuspendLayout();
            this.grpAuthentication.SuspendLayout();
            this.pnlProxyOption.SuspendLayout();
            this.SuspendLayout();
            // 
            // ButtonsPanel
            // 
            this.ButtonsPanel.Controls.Add(this.PreviousButton);
            this.ButtonsPanel.Controls.Add(this.NextButton);
            // 
            // ContentPanel
            // 
            this.ContentPanel.Controls.Add(this.chkRequireProxy);
            this.ContentPanel.Controls.Add(this.pnlProxyOption);
            this.ContentPanel.Font = new System.Drawing.Font("Verdana", 8.5F);
            this.ContentPanel.Controls.SetChildIndex(this.pnlProxyOption, 0);
            this.ContentPanel.Controls.SetChildIndex(this.TitleLabel, 0);
            this.ContentPanel.Controls.SetChildIndex(this.chkRequireProxy, 0);
            // 
            // TitleLabel
            // 
            this.TitleLabel.Location = new System.Drawing.Point(26, 30);
            this.TitleLabel.Size = new System.Drawing.Size(219, 23);
            this.TitleLabel.Text = "Internet Proxy Details";
            // 
            // chkRequireProxy
            // 
            this.chkRequireProxy.AutoSize = true;
            this.chkRequireProxy.Checked = true;
            this.chkRequireProxy.CheckState = System.Windows.Forms.CheckState.Checked;
            this.chkRequireProxy.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(119)))), ((int)(((byte)(119)))), ((int)(((byte)(119)))));
            this.chkRequireProxy.Location = new System.Drawing.Point(30, 66);
            this.chkRequireProxy.Name = "chkRequireProxy";
            this.chkRequireProxy.Size = new System.Drawing.Size(327, 18);
            this.chkRequireProxy.TabIndex = 9;
            this.chkRequireProxy.Text = "Access the internet using an HTTP proxy server ";
            this.chkRequireProxy.CheckedChanged += new System.EventHandler(this.chkRequireProxy_CheckedChanged);
            // 
            // grpProxyType
            // 
            this.grpProxyType.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.grpProxyType.Controls.Add(this.pnlAutoProxyUrl);
            this.grpProxyType.Controls.Add(this.pnlManualProxyUrl);
            this.grpProxyType.Controls.Add(this.rdoManualProxyConfigure);
            this.grpProxyType.Controls.Add(this.chkBypassLocal);
            this.grpProxyType.Controls.Add(this.rdoAutoProxyConfigure);
            this.grpProxyType.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(119)))), ((int)(((byte)(119)))), ((int)(((byte)(119)))));
            this.grpProxyType.Location = new System.Drawing.Point(0, 0);
            this.grpProxyType.Name = "grpProxyType";
            this.grpProxyType.Size = new System.Drawing.Size(486, 105);
            this.grpProxyType.TabIndex = 0;
            this.grpProxyType.TabStop = false;
            this.grpProxyType.Text = "Proxy Types";
            // 
            // pnlAutoProxyUrl
            // 
            this.pnlAutoProxyUrl.Controls.Add(this.lblAutoProxyConfigureFilePath);
            this.pnlAutoProxyUrl.Controls.Add(this.txtlAutoProxyConfigureFilePath);
            this.pnlAutoProxyUrl.Enabled = false;
            this.pnlAutoProxyUrl.Location = new System.Drawing.Point(135, 69);
            this.pnlAutoProxyUrl.Name = "pnlAutoProxyUrl";
            this.pnlAutoProxyUrl.Size = new System.Drawing.Size(320, 28);
            this.pnlAutoProxyUrl.TabIndex = 4;
            // 
            // lblAutoProxyConfigureFilePath
            // 
            this.lblAutoProxyConfigureFilePath.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(119)))), ((int)(((byte)(119)))), ((int)(((byte)(119)))));
            this.lblAutoProxyConfigureFilePath.Location = new System.Drawing.Point(5, 6);
            this.lblAutoProxyConfigureFilePath.Name = "lblAutoProxyConfigureFilePath";
            this.lblAutoProxyConfigureFilePath.Size = new System.Drawing.Size(72, 18);
            this.lblAutoProxyConfigureFilePath.TabIndex = 0;
            this.lblAutoProxyConfigureFilePath.Text = "Address:";
            // 
            // txtlAutoProxyConfigureFilePath
            // 
            this.txtlAutoProxyConfigureFilePath.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(119)))), ((int)(((byte)(119)))), ((int)(((byte)(119)))));
            this.txtlAutoProxyConfigureFilePath.Location = new System.Drawing.Point(83, 3);
            this.txtlAutoProxyConfigureFilePath.Name = "txtlAutoProxyConfigureFilePath";
            this.txtlAutoProxyConfigureFilePath.Size = new System.Drawing.Size(234, 21);
            this.txtlAutoProxyConfigureFilePath.TabIndex = 1;
            // 
            // pnlManualProxyUrl
            // 
            this.pnlManualProxyUrl.Controls.Add(this.lblManualProxyAddress);
            this.pnlManualProxyUrl.Controls.Add(this.txtManualProxyAddress);
            this.pnlManualProxyUrl.Controls.Add(this.lblManualProxyPort);
            this.pnlManualProxyUrl.Controls.Add(this.txtManualProxyPort);
            this.pnlManualProxyUrl.Location = new System.Drawing.Point(135, 37);
            this.pnlManualProxyUrl.Name = "pnlManualProxyUrl";
            this.pnlManualProxyUrl.Size = new System.Drawing.Size(320, 28);
            this.pnlManualProxyUrl.TabIndex = 19;
            // 
            // lblManualProxyAddress
            // 
            this.lblManualProxyAddress.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(119)))), ((int)(((byte)(119)))), ((int)(((byte)(119)))));
            this.lblManualProxyAddress.Location = new System.Drawing.Point(3, 4);
            this.lblManualProxyAddress.Name = "lblManualProxyAddress";
            this.lblManualProxyAddress.Size = new System.Drawing.Size(77, 20);
            this.lblManualProxyAddress.TabIndex = 0;
            this.lblManualProxyAddress.Text = "Address:";
            this.lblManualProxyAddress.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // txtManualProxyAddress
            // 
            this.txtManualProxyAddress.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(119)))), ((int)(((byte)(119)))), ((int)(((byte)(119)))));
            this.txtManualProxyAddress.Location = new System.Drawing.Point(86, 4);
            this.txtManualProxyAddress.Name = "txtManualProxyAddress";
            this.txtManualProxyAddress.Size = new System.Drawing.Size(117, 21);
            this.txtManualProxyAddress.TabIndex = 1;
            // 
            // lblManualProxyPort
            // 
            this.lblManualProxyPort.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(119)))), ((int)(((byte)(119)))), ((int)(((byte)(119)))));
            this.lblManualProxyPort.Location = new System.Drawing.Point(209, 4);
            this.lblManualProxyPort.Name = "lblManualProxyPort";
            this.lblManualProxyPort.Size = new System.Drawing.Size(40, 20);
            this.lblManualProxyPort.TabIndex = 2;
            this.lblManualProxyPort.Text = "Port:";
            this.lblManualProxyPort.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // txtManualProxyPort
            // 
            this.txtManualProxyPort.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(119)))), ((int)(((byte)(119)))), ((int)(((byte)(119)))));
            this.txtManualProxyPort.Location = new System.Drawing.Point(255, 4);
            this.txtManualProxyPort.Name = "txtManualProxyPort";
            this.txtManualProxyPort.Size = new System.Drawing.Size(62, 21);
            this.txtManualProxyPort.TabIndex = 3;
            this.txtManualProxyPort.Text = "0";
            // 
            // rdoManualProxyConfigure
            // 
            this.rdoManualProxyConfigure.Checked = true;
            this.rdoManualProxyConfigure.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(119)))), ((int)(((byte)(119)))), ((int)(((byte)(119)))));
            this.rdoManualProxyConfigure.Location = new System.Drawing.Point(6, 42);
            this.rdoManualProxyConfigure.Name = "rdoManualProxyConfigure";
            this.rdoManualProxyConfigure.Size = new System.Drawing.Size(168, 18);
            this.rdoManualProxyConfigure.TabIndex = 1;
            this.rdoManualProxyConfigure.TabStop = true;
            this.rdoManualProxyConfigure.Text = "Manual Proxy configuration";
            this.rdoManualProxyConfigure.CheckedChanged += new System.EventHandler(this.rdoManualProxyConfigure_CheckedChanged);
            // 
            // chkBypassLocal
            // 
            this.chkBypassLocal.AutoSize = true;
            this.chkBypassLocal.Checked = true;
            this.chkBypassLocal.CheckState = System.Windows.Forms.CheckState.Checked;
            this.chkBypassLocal.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(119)))), ((int)(((byte)(119)))), ((int)(((byte)(119)))));
            this.chkBypassLocal.Location = new System.Drawing.Point(6, 19);
            this.chkBypassLocal.Name = "chkBypassLocal";
            this.chkBypassLocal.Size = new System.Drawing.Size(89, 17);
            this.chkBypassLocal.TabIndex = 0;
            this.chkBypassLocal.Text = "Bypass Local";
            this.chkBypassLocal.UseVisualStyleBackColor = true;
            // 
            // rdoAutoProxyConfigure
            // 
            this.rdoAutoProxyConfigure.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(119)))), ((int)(((byte)(119)))), ((int)(((byte)(119)))));
            this.rdoAutoProxyConfigure.Location = new System.Drawing.Point(6, 71);
            this.rdoAutoProxyConfigure.Name = "rdoAutoProxyConfigure";
            this.rdoAutoProxyConfigure.Size = new System.Drawing.Size(184, 24);
            this.rdoAutoProxyConfigure.TabIndex = 2;
            this.rdoAutoProxyConfigure.Text = "Automatic script configuration";
            this.rdoAutoProxyConfigure.CheckedChanged += new System.EventHandler(this.rdoAutoProxyConfigure_CheckedChanged);
            // 
            // grpAuthentication
            // 
            this.grpAuthentication.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.grpAuthentication.Controls.Add(this.lblConfirmPassword);
            this.grpAuthentication.Controls.Add(this.confirmPasswordTextBox);
            this.grpAuthentication.Controls.Add(this.lblAuthenticateUserName);
            this.grpAuthentication.Controls.Add(this.lblAuthenticatePassword);
            this.grpAuthentication.Controls.Add(this.txtAuthenticateUserName);
            this.grpAuthentication.Controls.Add(this.txtAuthenticatePassword);
            this.grpAuthentication.Location = new System.Drawing.Point(0, 137);
            this.grpAuthentication.Name = "grpAuthentication";
            this.grpAuthentication.Size = new System.Drawing.Size(486, 94);
            this.grpAuthentication.TabIndex = 2;
            this.grpAuthentication.TabStop = false;
            // 
            // lblConfirmPassword
            // 
            this.lblConfirmPassword.AutoSize = true;
            this.lblConfirmPassword.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(119)))), ((int)(((byte)(119)))), ((int)(((byte)(119)))));
            this.lblConfirmPassword.Location = new System.Drawing.Point(5, 69);
            this.lblConfirmPassword.Name = "lblConfirmPassword";
            this.lblConfirmPassword.Size = new System.Drawing.Size(126, 14);
            this.lblConfirmPassword.TabIndex = 4;
            this.lblConfirmPassword.Text = "Confirm Password:";
            // 
            // confirmPasswordTextBox
            // 
            this.confirmPasswordTextBox.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(119)))), ((int)(((byte)(119)))), ((int)(((byte)(119)))));
            this.confirmPasswordTextBox.Location = new System.Drawing.Point(137, 67);
            this.confirmPasswordTextBox.Name = "confirmPasswordTextBox";
            this.confirmPasswordTextBox.PasswordChar = '*';
            this.confirmPasswordTextBox.Size = new System.Drawing.Size(213, 21);
            this.confirmPasswordTextBox.TabIndex = 5;
            // 
            // lblAuthenticateUserName
            // 
            this.lblAuthenticateUserName.AutoSize = true;
            this.lblAuthenticateUserName.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(119)))), ((int)(((byte)(119)))), ((int)(((byte)(119)))));
            this.lblAuthenticateUserName.Location = new System.Drawing.Point(6, 17);
            this.lblAuthenticateUserName.Name = "lblAuthenticateUserName";
            this.lblAuthenticateUserName.Size = new System.Drawing.Size(76, 14);
            this.lblAuthenticateUserName.TabIndex = 0;
            this.lblAuthenticateUserName.Text = "Username:";
            // 
            // lblAuthenticatePassword
            // 
            this.lblAuthenticatePassword.AutoSize = true;
            this.lblAuthenticatePassword.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(119)))), ((int)(((byte)(119)))), ((int)(((byte)(119)))));
            this.lblAuthenticatePassword.Location = new System.Drawing.Point(5, 43);
            this.lblAuthenticatePassword.Name = "lblAuthenticatePassword";
            this.lblAuthenticatePassword.Size = new System.Drawing.Size(74, 14);
            this.lblAuthenticatePassword.TabIndex = 2;
            this.lblAuthenticatePassword.Text = "Password:";
            // 
            // txtAuthenticateUserName
            // 
            this.txtAuthenticateUserName.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(119)))), ((int)(((byte)(119)))), ((int)(((byte)(119)))));
            this.txtAuthenticateUserName.Location = new System.Drawing.Point(137, 14);
            this.txtAuthenticateUserName.Name = "txtAuthenticateUserName";
            this.txtAuthenticateUserName.Size = new System.Drawing.Size(213, 21);
            this.txtAuthenticateUserName.TabIndex = 1;
            // 
            // txtAuthenticatePassword
            // 
            this.txtAuthenticatePassword.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(119)))), ((int)(((byte)(119)))), ((int)(((byte)(119)))));
            this.txtAuthenticatePassword.Location = new System.Drawing.Point(137, 40);
            this.txtAuthenticatePassword.Name = "txtAuthenticatePassword";
            this.txtAuthenticatePassword.PasswordChar = '*';
            this.txtAuthenticatePassword.Size = new System.Drawing.Size(213, 21);
            this.txtAuthenticatePassword.TabIndex = 3;
            // 
            // chkRequireAuthenticate
            // 
            this.chkRequireAuthenticate.AutoSize = true;
            this.chkRequireAuthenticate.Checked = true;
            this.chkRequireAuthenticate.CheckState = System.Windows.Forms.CheckState.Checked;
            this.chkRequireAuthenticate.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(119)))), ((int)(((byte)(119)))), ((int)(((byte)(119)))));
            this.chkRequireAuthenticate.Location = new System.Drawing.Point(0, 113);
            this.chkRequireAuthenticate.Name = "chkRequireAuthenticate";
            this.chkRequireAuthenticate.Size = new System.Drawing.Size(209, 18);
            this.chkRequireAuthenticate.TabIndex = 1;
            this.chkRequireAuthenticate.Text = "Requires User Authentication";
            this.chkRequireAuthenticate.CheckedChanged += new System.EventHandler(this.chkRequireAuthenticate_CheckedChanged);
            // 
            // NextButton
            // 
            this.NextButton.AutoSize = true;
            this.NextButton.Font = new System.Drawing.Font("Verdana", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.NextButton.Location = new System.Drawing.Point(471, 36);
            this.NextButton.Name = "NextButton";
            this.NextButton.Size = new System.Drawing.Size(75, 23);
            this.NextButton.TabIndex = 2;
            this.NextButton.Text = "Next>";
            this.NextButton.UseVisualStyleBackColor = true;
            this.NextButton.Click += new System.EventHandler(this.NextButton_Click);
            // 
            // PreviousButton
            // 
            this.PreviousButton.AutoSize = true;
            this.PreviousButton.Font = new System.Drawing.Font("Verdana", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.PreviousButton.Location = new System.Drawing.Point(390, 36);
            this.PreviousButton.Name = "PreviousButton";
            this.PreviousButton.Size = new System.Drawing.Size(75, 23);
            this.PreviousButton.TabIndex = 1;
            this.PreviousButton.Text = "<Back";
            this.PreviousButton.UseVisualStyleBackColor = true;
            this.PreviousButton.Click += new System.EventHandler(this.PreviousButton_Click);
            // 
            // ErrorLabel
            // 
            this.ErrorLabel.AutoSize = true;
            this.ErrorLabel.ForeColor = System.Drawing.Color.Red;
            this.ErrorLabel.Location = new System.Drawing.Point(-3, 234);
            this.ErrorLabel.Name = "ErrorLabel";
            this.ErrorLabel.Size = new System.Drawing.Size(38, 14);
            this.ErrorLabel.TabIndex = 10;
            this.ErrorLabel.Text = "Error";
            // 
            // pnlProxyOption
            // 
            this.pnlProxyOption.Controls.Add(this.grpProxyType);
            this.pnlProxyOption.Controls.Add(this.grpAuthentication);
            this.pnlProxyOption.Controls.Add(this.ErrorLabel);
            this.pnlProxyOption.Controls.Add(this.chkRequireAuthenticate);
            this.pnlProxyOption.Location = new System.Drawing.Point(30, 87);
            this.pnlProxyOption.Margin = new System.Windows.Forms.Padding(0);
            this.pnlProxyOption.Name = "pnlProxyOption";
            this.pnlProxyOption.Size = new System.Drawing.Size(486, 279);
            this.pnlProxyOption.TabIndex = 11;
            // 
            // ProxySettingsPage
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.Name = "ProxySettingsPage";
            this.ButtonsPanel.ResumeLayout(false);
            this.ButtonsPanel.PerformLayout();
            this.ContentPanel.ResumeLayout(false);
            this.ContentPanel.PerformLayout();
            this.grpProxyType.ResumeLayout(false);
            this.grpProxyType.PerformLayout();
            this.pnlAutoProxyUrl.ResumeLayout(false);
            this.pnlAutoProxyUrl.PerformLayout();
            this.pnlManualProxyUrl.ResumeLayout(false);
            this.pnlManualProxyUrl.PerformLayout();
            this.grpAuthentication.ResumeLayout(false);
            this.grpAuthentication.PerformLayout();
            this.pnlProxyOption.ResumeLayout(false);
            this.pnlProxyOption.PerformLayout();
            this.ResumeLayout(false);

        }
    }
    #endregion
}
