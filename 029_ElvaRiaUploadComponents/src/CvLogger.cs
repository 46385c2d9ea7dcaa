/*
 * Sets up the shared LoggerBase for this component. Both constructors create an internal component
 * container and then set the log directory, a year-to-second timestamp pattern and the file
 * prefix, so every instance writes with the same naming.
 */
namespace ElvaRia.Upload.Components {
    using ElvaRiaPackageUtil.Log;
    using System.ComponentModel;
    using System.IO;
    using System;
    
    /// <summary>
    /// Logger writing under the application's base directory in Logs\ElvaRia Online\Component with
    /// the prefix HomeComponentLog.
    /// </summary>
    public class CvLogger : LoggerBase {
        private IContainer components = null;

        public CvLogger() {
            InitializeComponent();
            InitializeAttributes();
        }

        /// <summary>
        /// Adding the logger to the container means disposing the container also disposes the
        /// logger.
        /// </summary>
        public CvLogger(IContainer container) {
            container.Add(this);

            InitializeComponent();
            InitializeAttributes();
        }

        private void InitializeAttributes() {
            this.DirectoryPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, @"Logs\ElvaRia Online\Component\");
            this.strLogFileTimeStampFormat = "yyyyMMddHHmmss";
            this.FilePrefix = "HomeComponentLog";
        }

        protected override void Dispose(bool disposing) {
            if (disposing && (this.components != null))
                this.components.Dispose();

            base.Dispose(disposing);
        }

        private void InitializeComponent() {
            this.components = new System.ComponentModel.Container();
        }
    }
}
