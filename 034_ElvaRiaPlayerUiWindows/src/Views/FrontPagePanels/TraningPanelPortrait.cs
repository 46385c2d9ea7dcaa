/*
 * Displays one portrait tile: a picture filling the top of the control and a name strip along its
 * bottom. The name is drawn by a link label layered over a plain label holding the same text.
 * Setting PortraitUrl registers both the picture and the link with a URL controller created in the
 * constructor, and TitleTextColor recolors both name controls. Services resolve only after
 * InitializeServices, and disposal releases the service container once.
 */
using ElvaRia.Player.Ui.Windows.ViewControllers;
using System;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Drawing;
using System.Windows.Forms;

namespace ElvaRia.Player.Ui.Windows.Views.FrontPagePanels
{
    internal class TraningPanelPortrait : UserControl, IServiceProvider
    {
        #region Fields

        private ServiceContainer services;

        /// <summary>
        /// Set once ReleaseResources has run, so a repeated Dispose does not dispose the service
        /// container again.
        /// </summary>
        private bool released;
        private UrlLinkedControlViewController urlMgr;

        #endregion

        #region Controls

        private IContainer components;
        private Label lblPortraitName;
        private PictureBox picPortrait;
        private LinkLabel lnkPortraitName;

        #endregion

        #region Properties

        private string portraitName;
        private Bitmap portraitImage;
        private string portraitUrl;
        private Color? titleTextColor;

        public string PortraitName
        {
            get
            {
                return portraitName;
            }
            set
            {
                if (portraitName != value)
                {
                    portraitName = value;
                    SetPortraitName(portraitName);
                }
            }
        }

        public Bitmap PortraitImage
        {
            get
            {
                return portraitImage;
            }
            set
            {
                if (portraitImage != value)
                {
                    portraitImage = value;
                    SetPortraitImage(portraitImage);
                }
            }
        }

        public string PortraitUrl
        {
            get
            {
                return portraitUrl;
            }
            set
            {
                if (portraitUrl != value)
                {
                    portraitUrl = value;
                    // Each change re-registers the picture and the name link with the new value;
                    // the plain name label is not registered.
                    urlMgr.RegisterControl(picPortrait, portraitUrl);
                    urlMgr.RegisterControl(lnkPortraitName, portraitUrl);
                }
            }
        }

        public Color? TitleTextColor
        {
            get
            {
                return titleTextColor;
            }
            set
            {
                if(titleTextColor != value)
                {
                    titleTextColor = value;

                    // A null color leaves the current colors unchanged, so setting null after a
                    // color does not restore the designer colors.
                    if(titleTextColor != null)
                    {
                        lblPortraitName.ForeColor = (Color)titleTextColor;
                        
                        // All link states use the same color, so the name keeps one color when
                        // hovered, clicked or visited.
                        lnkPortraitName.ActiveLinkColor = (Color)titleTextColor;
                        lnkPortraitName.ForeColor = (Color)titleTextColor;
                        lnkPortraitName.LinkColor = (Color)titleTextColor;
                        lnkPortraitName.VisitedLinkColor = (Color)titleTextColor;
                    }
                }
            }
        }

        #endregion

        #region Constructor

        public TraningPanelPortrait()
        {
            InitializeComponent();

            released = false;
            // The PortraitUrl setter uses urlMgr, so it must exist before that property is
            // assigned.
            urlMgr = new UrlLinkedControlViewController(this);
        }

        #endregion

        #region Private functions

        private void ReleaseResources()
        {
            if (!released)
            {
                try
                {
                    if (services != null)
                    {
                        services.Dispose();
                    }
                }
                catch { }

                released = true;
            }
        }

        #endregion

        #region Public functions

        public void InitializeServices(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);
        }

        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
            {
                return services.GetService(serviceType);
            }
            return null;
        }

        #endregion

        #region Protected functions

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }

            ReleaseResources();
            base.Dispose(disposing);
        }

        #endregion

        #region Wrapper Functions

        private void SetPortraitName(string name)
        {
            lblPortraitName.Text = name;
            lnkPortraitName.Text = name;
        }

        private void SetPortraitImage(Bitmap image)
        {
            // The image goes to BackgroundImage, whose Zoom layout from the designer scales it to
            // fit while keeping its aspect ratio.
            picPortrait.BackgroundImage = image;
        }

        #endregion

        #region Windows Forms UI Functions

        /// <summary>
        /// The picture spans y = 0 to 504, and the name controls sit at y = 507 with height 23,
        /// filling the 530-pixel control. The Bottom, Left and Right anchors keep the name strip at
        /// the bottom and stretch it with the width. The link, added first, sits in front of the
        /// label.
        /// </summary>
        private void InitializeComponent()
        {
            this.lblPortraitName = new System.Windows.Forms.Label();
            this.picPortrait = new System.Windows.Forms.PictureBox();
            this.lnkPortraitName = new System.Windows.Forms.LinkLabel();
            ((System.ComponentModel.ISupportInitialize)(this.picPortrait)).BeginInit();
            this.SuspendLayout();
            // 
            // lblPortraitName
            // 
            this.lblPortraitName.Anchor = ((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right);
            this.lblPortraitName.Font = new System.Drawing.Font("Segoe UI", 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
            this.lblPortraitName.ForeColor = System.Drawing.Color.OrangeRed;
            this.lblPortraitName.Location = new System.Drawing.Point(3, 507);
            this.lblPortraitName.Name = "lblPortraitName";
            this.lblPortraitName.Size = new System.Drawing.Size(574, 23);
            this.lblPortraitName.TabIndex = 1;
            this.lblPortraitName.Text = "[Portrait Name]";
            this.lblPortraitName.TextAlign = System.Drawing.ContentAlignment.TopCenter;
            // 
            // picPortrait
            // 
            this.picPortrait.Anchor = (((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right);
            this.picPortrait.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom;
            this.picPortrait.Location = new System.Drawing.Point(0, 0);
            this.picPortrait.Name = "picPortrait";
            this.picPortrait.Size = new System.Drawing.Size(580, 504);
            this.picPortrait.TabIndex = 0;
            this.picPortrait.TabStop = false;
            // 
            // lnkPortraitName
            // 
            this.lnkPortraitName.ActiveLinkColor = System.Drawing.SystemColors.ControlDarkDark;
            this.lnkPortraitName.Anchor = ((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right);
            this.lnkPortraitName.Font = new System.Drawing.Font("Segoe UI", 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
            this.lnkPortraitName.ForeColor = System.Drawing.SystemColors.ControlDarkDark;
            this.lnkPortraitName.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline;
            this.lnkPortraitName.LinkColor = System.Drawing.SystemColors.ControlDarkDark;
            this.lnkPortraitName.Location = new System.Drawing.Point(0, 507);
            this.lnkPortraitName.Name = "lnkPortraitName";
            this.lnkPortraitName.Size = new System.Drawing.Size(580, 23);
            this.lnkPortraitName.TabIndex = 4;
            this.lnkPortraitName.TabStop = true;
            this.lnkPortraitName.Text = "ElvaRia [...]";
            this.lnkPortraitName.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            this.lnkPortraitName.VisitedLinkColor = System.Drawing.SystemColors.ControlDarkDark;
            // 
            // TraningPanelPortrait
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.lnkPortraitName);
            this.Controls.Add(this.lblPortraitName);
            this.Controls.Add(this.picPortrait);
            this.Name = "TraningPanelPortrait";
            this.Size = new System.Drawing.Size(580, 530);
            ((System.ComponentModel.ISupportInitialize)(this.picPortrait)).EndInit();
            this.ResumeLayout(false);

        }

        #endregion
    }
}
