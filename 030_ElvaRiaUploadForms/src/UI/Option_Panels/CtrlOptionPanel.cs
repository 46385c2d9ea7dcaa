/*
 * Serves as a base user control that shows a banner picture above a panel, grbOption, into which
 * subclasses place their own controls. Each instance owns a ServiceContainer chained to the
 * provider passed in and answers IServiceProvider requests through it. On Load it looks up a
 * ProcessorContext and picks the banner image from its Task.
 */
namespace ElvaRia.Upload.Forms.UI.Option_Panels
{
    using System;
    using System.ComponentModel;
    using System.ComponentModel.Design;
    using System.Drawing;
    using System.Windows.Forms;
    using ElvaRia.Upload.Components.Data;
    using ElvaRia.Upload.Forms.Interface;
    using ElvaRia.Upload.Forms.Models;
    using ElvaRia.Upload.Forms.UI.Images;
    using ElvaRiaPackageUtil;

    internal class CtrlOptionPanel : UserControl, IRecordController, IServiceProvider
    {
        protected string instanceName = "ElvaRia Publisher";

        protected ToolTip tipManager;

        /// <summary>
        /// Created in the constructor before InitializeComponent; subclasses add their own services
        /// to it, and lookups not found here fall back to the parent provider.
        /// </summary>
        protected ServiceContainer services;

        protected System.Windows.Forms.Panel grbOption;

        private System.Windows.Forms.PictureBox picBanner;

        /// <summary>
        /// The false argument makes any use of this property a compiler warning rather than an
        /// error.
        /// </summary>
        [Obsolete("Should use ProcessorContext to storget the LinkType.", false)]
        public virtual LinkType MainLinkType
        {
            get;
            set;
        }

        public virtual RecordDetails RecordInfo
        {
            get;
            set;
        }

        /// <summary>
        /// Explicit implementation, so it is reached only through an IServiceProvider reference;
        /// returns null when no container exists.
        /// </summary>
        object IServiceProvider.GetService(Type serviceType)
        {
            if (this.services != null)
            {
                return this.services.GetService(serviceType);
            }

            return null;
        }

        public CtrlOptionPanel()
            : this(null)
        {

        }


        public CtrlOptionPanel(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
            InitializeComponent();
        }

        #region Event Handle Method

        /// <summary>
        /// With no context, or a Task not listed below, the banner stays empty; StructSync,
        /// ElvaRiaHome and ElvaRiaTablet reuse the online logo.
        /// </summary>
        private void CtrlOptionPanel_Load(object sender, EventArgs e)
        {
            ProcessorContext context = this.GetService<ProcessorContext>();

            if (context != null)
            {
                if (context.Task == LinkType.ElvaRiaWireless)
                {
                    this.picBanner.Image = BannerImages.elvaria_wireless_logo_03;
                }
                else if (context.Task == LinkType.ElvaRiaOnline)
                {
                    this.picBanner.Image = BannerImages.elvaria_online_logo;
                }
                else if (context.Task == LinkType.EncodingService)
                {
                    this.picBanner.Image = BannerImages.elvaria_encoding_baner;
                }
                else if (context.Task == LinkType.StructSync)
                {
                    this.picBanner.Image = BannerImages.elvaria_online_logo;
                }
                else if (context.Task == LinkType.ElvaRiaHome)
                {
                    this.picBanner.Image = Images.BannerImages.elvaria_online_logo;
                }
                else if (context.Task == LinkType.ElvaRiaTablet)
                {
                    this.picBanner.Image = Images.BannerImages.elvaria_online_logo;
                }
            }
        }

        #endregion

        #region IDisposable Members

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Owns tipManager, since the ToolTip is created with this container, so disposing it also
        /// disposes the tooltip.
        /// </summary>
        private IContainer components;

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.grbOption = new System.Windows.Forms.Panel();
            this.picBanner = new System.Windows.Forms.PictureBox();
            this.tipManager = new System.Windows.Forms.ToolTip(this.components);
            ((System.ComponentModel.ISupportInitialize)(this.picBanner)).BeginInit();
            this.SuspendLayout();
            // 
            // grbOption
            // 
            this.grbOption.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
                        | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.grbOption.Location = new System.Drawing.Point(3, 38);
            this.grbOption.Name = "grbOption";
            this.grbOption.Size = new System.Drawing.Size(594, 330);
            this.grbOption.TabIndex = 0;
            this.grbOption.Text = "Option";
            // 
            // picBanner
            // 
            this.picBanner.Location = new System.Drawing.Point(3, 3);
            this.picBanner.Name = "picBanner";
            this.picBanner.Size = new System.Drawing.Size(297, 29);
            this.picBanner.TabIndex = 1;
            this.picBanner.TabStop = false;
            // 
            // CtrlOptionPanel
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.picBanner);
            this.Controls.Add(this.grbOption);
            this.Name = "CtrlOptionPanel";
            this.Size = new System.Drawing.Size(600, 371);
            this.Load += new System.EventHandler(this.CtrlOptionPanel_Load);
            ((System.ComponentModel.ISupportInitialize)(this.picBanner)).EndInit();
            this.ResumeLayout(false);

        }

        #endregion
    }
}
