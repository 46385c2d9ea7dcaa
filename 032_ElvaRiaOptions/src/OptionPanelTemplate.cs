using System.Collections.Generic;
using System.Windows.Forms;

namespace ElvaRia.Options
{
    /// <summary>
    /// Base for panels shown in the dialog. Its size and minimum size match pnlOptionContent at 497
    /// by 338, so panels never shrink below the content area.
    /// </summary>
    public class OptionPanelTemplate : UserControl, IOptionPanel
    {
        // Required designer variable.
        private System.ComponentModel.IContainer components = null;

        public OptionPanelTemplate()
        {
            InitializeComponent();
        }

        #region IOption Implementation
        /// <summary>
        /// Called only when OK is pressed, and only on panels that were activated.
        /// </summary>
        public virtual void SaveChanges() 
        {
            // no changes, or changes maintained by individual controls. 
        }

        /// <summary>
        /// Receives the Para name/value pairs once, right after creation. The dictionary is never
        /// null, but it may be empty.
        /// </summary>
        public virtual void LoadParameters(Dictionary<string, string> parameters)
        {
        }
        #endregion

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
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
            this.SuspendLayout();
            // 
            // OptionPanelTemplate
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.MinimumSize = new System.Drawing.Size(497, 338);
            this.Name = "OptionPanelTemplate";
            this.Size = new System.Drawing.Size(497, 338);
            this.ResumeLayout(false);
        }

        #endregion
    }
}
