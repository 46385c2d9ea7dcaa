/*
 * Builds a fixed tool-window form summarising a conversion run: total, cached and failed counts
 * stacked at the top, a one-pixel divider, the cached percentage, and a rich text box inside a
 * "Failed Videos" group below. The constructor only runs InitializeComponent, so each label starts
 * with just its constant text and the failed list starts empty.
 */
using System.Drawing;
using System.Windows.Forms;

namespace ElvaRia.Cache.Manager.Controls
{
    /// <summary>
    /// Summary description for ConversionSummary.
    /// </summary>
    public class ConversionSummary : System.Windows.Forms.Form
    {
        
        /// <summary>
        /// Initial texts of the four summary labels, assigned in InitializeComponent.
        /// </summary>
        private const string TOTAL_VIDEOS = "videos available in ElvaRia Library.";
        private const string CACHED_VIDEOS = "videos cached.";
        private const string FAILED_VIDEOS = "failed videos.";
        private const string PERCENTAGE_VIDEOS = "% of ElvaRia Library has been cached.";

        private System.Windows.Forms.GroupBox m_grpFailedVideos;
        private System.Windows.Forms.RichTextBox m_rtbFailedList;
        private System.Windows.Forms.Label m_lblTotalVideos;
        private System.Windows.Forms.Label m_lblCachedVideos;
        private System.Windows.Forms.Label m_lblFailedVideos;
        /// <summary>
        /// One pixel high with the AppWorkspace back colour, so it draws as a rule between the
        /// failed count and the percentage.
        /// </summary>
        private System.Windows.Forms.Label m_lblDivider;
        private System.Windows.Forms.Label m_lblPercentCached;
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.Container components = null;

        public ConversionSummary()
        {
            //
            // Required for Windows Form Designer support
            //
            InitializeComponent();
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose( bool disposing )
        {
            if( disposing )
            {
                // InitializeComponent never assigns components, so it stays null here and only the
                // base disposal runs.
                if (components != null) 
                {
                    components.Dispose();
                }
            }
            base.Dispose( disposing );
        }

        #region Windows Form Designer generated code
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.m_grpFailedVideos = new System.Windows.Forms.GroupBox();
            this.m_rtbFailedList = new System.Windows.Forms.RichTextBox();
            this.m_lblTotalVideos = new System.Windows.Forms.Label();
            this.m_lblCachedVideos = new System.Windows.Forms.Label();
            this.m_lblFailedVideos = new System.Windows.Forms.Label();
            this.m_lblDivider = new System.Windows.Forms.Label();
            this.m_lblPercentCached = new System.Windows.Forms.Label();
            this.m_grpFailedVideos.SuspendLayout();
            this.SuspendLayout();
            // 
            // m_grpFailedVideos
            // 
            this.m_grpFailedVideos.Controls.Add(this.m_rtbFailedList);
            this.m_grpFailedVideos.Location = new System.Drawing.Point(8, 124);
            this.m_grpFailedVideos.Name = "m_grpFailedVideos";
            this.m_grpFailedVideos.Size = new System.Drawing.Size(348, 168);
            this.m_grpFailedVideos.TabIndex = 0;
            this.m_grpFailedVideos.TabStop = false;
            this.m_grpFailedVideos.Text = "Failed Videos";
            // 
            // m_rtbFailedList
            // 
            this.m_rtbFailedList.Location = new System.Drawing.Point(12, 20);
            this.m_rtbFailedList.Name = "m_rtbFailedList";
            this.m_rtbFailedList.Size = new System.Drawing.Size(324, 136);
            this.m_rtbFailedList.TabIndex = 0;
            this.m_rtbFailedList.Text = "";
            // 
            // m_lblTotalVideos
            // 
            this.m_lblTotalVideos.Location = new System.Drawing.Point(20, 12);
            this.m_lblTotalVideos.Name = "m_lblTotalVideos";
            this.m_lblTotalVideos.Size = new System.Drawing.Size(232, 16);
            this.m_lblTotalVideos.TabIndex = 1;
            this.m_lblTotalVideos.Text = TOTAL_VIDEOS;
            // 
            // m_lblCachedVideos
            // 
            this.m_lblCachedVideos.Location = new System.Drawing.Point(20, 40);
            this.m_lblCachedVideos.Name = "m_lblCachedVideos";
            this.m_lblCachedVideos.Size = new System.Drawing.Size(232, 16);
            this.m_lblCachedVideos.TabIndex = 2;
            this.m_lblCachedVideos.Text = CACHED_VIDEOS;
            // 
            // m_lblFailedVideos
            // 
            this.m_lblFailedVideos.Location = new System.Drawing.Point(20, 68);
            this.m_lblFailedVideos.Name = "m_lblFailedVideos";
            this.m_lblFailedVideos.Size = new System.Drawing.Size(232, 16);
            this.m_lblFailedVideos.TabIndex = 3;
            this.m_lblFailedVideos.Text = FAILED_VIDEOS;
            // 
            // m_lblDivider
            // 
            this.m_lblDivider.BackColor = System.Drawing.SystemColors.AppWorkspace;
            this.m_lblDivider.Location = new System.Drawing.Point(20, 88);
            this.m_lblDivider.Name = "m_lblDivider";
            this.m_lblDivider.Size = new System.Drawing.Size(325, 1);
            this.m_lblDivider.TabIndex = 4;
            // 
            // m_lblPercentCached
            // 
            this.m_lblPercentCached.Location = new System.Drawing.Point(20, 96);
            this.m_lblPercentCached.Name = "m_lblPercentCached";
            this.m_lblPercentCached.Size = new System.Drawing.Size(232, 16);
            this.m_lblPercentCached.TabIndex = 5;
            this.m_lblPercentCached.Text = PERCENTAGE_VIDEOS;
            // 
            // ConversionSummary
            // 
            this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
            this.ClientSize = new System.Drawing.Size(366, 302);
            this.Controls.Add(this.m_lblPercentCached);
            this.Controls.Add(this.m_lblDivider);
            this.Controls.Add(this.m_lblFailedVideos);
            this.Controls.Add(this.m_lblCachedVideos);
            this.Controls.Add(this.m_lblTotalVideos);
            this.Controls.Add(this.m_grpFailedVideos);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow;
            this.Name = "ConversionSummary";
            this.Text = "Conversion Summary";
            this.m_grpFailedVideos.ResumeLayout(false);
            this.ResumeLayout(false);

        }
        #endregion
    }
}
