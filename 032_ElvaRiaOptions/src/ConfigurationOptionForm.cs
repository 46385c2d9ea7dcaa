/*
 * Specialises the library option form without adding behaviour of its own: each constructor passes
 * the server flag and default panel name straight to the base, and the option XML comes unchanged
 * from the base lookup.
 */
using System.Windows.Forms;
using System.Xml;

namespace ElvaRia.Options
{
    public class ConfigurationOptionForm : ConfigurationFormWithLibraryOption
    {
        // Required designer variable.
        private System.ComponentModel.IContainer components = null;

        public ConfigurationOptionForm() : base()
        {
        }

        public ConfigurationOptionForm(bool isLibraryServer) : base(isLibraryServer)
        {
        }

        public ConfigurationOptionForm(bool isLibraryServer, string defaultPanelName)
            : base(isLibraryServer, defaultPanelName)
        {
        }

        /// <summary>
        /// Override point for another option source; returning the base document keeps the external
        /// LibraryOptions.xml file preferred over the embedded resource.
        /// </summary>
        protected override XmlDocument GetOptionXmlDocument()
        {
            return base.GetOptionXmlDocument();
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            // Disposes only this class's own container, then hands on to the base forms.
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.SuspendLayout();
            // 
            // DvrConfigurationEditForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.ClientSize = new System.Drawing.Size(672, 391);
            this.ControlBox = false;
            this.Name = "DvrConfigurationEditForm";
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.ResumeLayout(false);
        }
        #endregion
    }
}
