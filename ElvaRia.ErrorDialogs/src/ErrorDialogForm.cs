using System;
using System.Diagnostics;
using System.Drawing;
using System.Windows.Forms;

namespace ElvaRia.ErrorDialogs
{
    /// <summary>
    /// Shows an error's code, title and message under the product's name, with a link to the
    /// knowledge base article when there is one.
    /// </summary>
    public class ErrorDialogForm : Form
    {
        readonly string _knowledgeBaseUrl;

        public ErrorDialogForm(string code, string title, string message, ErrorDialogFormTypes type, string kbUrl, string productName)
        {
            _knowledgeBaseUrl = kbUrl;
            Text = productName;
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = type == ErrorDialogFormTypes.MinimizedNotClosable;
            StartPosition = FormStartPosition.CenterScreen;
            ClientSize = new Size(440, 250);
            Padding = new Padding(10);

            var titleLabel = new Label { Name = "titleLabel", Text = title, Dock = DockStyle.Top, Height = 24, Font = new Font(Font, FontStyle.Bold) };
            var codeLabel = new Label { Name = "codeLabel", Text = "Error code: " + code, Dock = DockStyle.Top, Height = 20 };
            var messageBox = new TextBox { Name = "messageTextBox", Text = message, Multiline = true, ReadOnly = true, ScrollBars = ScrollBars.Vertical, Dock = DockStyle.Fill };
            var linkLabel = new LinkLabel { Name = "knowledgeBaseLinkLabel", Text = "Read the knowledge base article about this error", Dock = DockStyle.Bottom, Height = 22, Visible = !string.IsNullOrEmpty(kbUrl) };
            linkLabel.LinkClicked += KnowledgeBaseLinkLabel_LinkClicked;

            var buttons = new FlowLayoutPanel { Name = "buttonsPanel", Dock = DockStyle.Bottom, Height = 36, FlowDirection = FlowDirection.RightToLeft };
            var okButton = new Button { Name = "okButton", Text = "OK", DialogResult = DialogResult.OK };
            buttons.Controls.Add(okButton);
            if (type != ErrorDialogFormTypes.OKMain)
            {
                var copyButton = new Button { Name = "copyButton", Text = "Copy" };
                copyButton.Click += (sender, e) => Clipboard.SetText(string.Format("{0}\r\n{1}\r\n{2}", codeLabel.Text, title, message));
                buttons.Controls.Add(copyButton);
            }
            AcceptButton = okButton;

            Controls.Add(messageBox);
            Controls.Add(linkLabel);
            Controls.Add(buttons);
            Controls.Add(codeLabel);
            Controls.Add(titleLabel);

            if (type == ErrorDialogFormTypes.MinimizedNotClosable)
            {
                ControlBox = false;
                ShowInTaskbar = true;
                WindowState = FormWindowState.Minimized;
            }
        }

        void KnowledgeBaseLinkLabel_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            Process.Start(_knowledgeBaseUrl);
        }
    }
}
