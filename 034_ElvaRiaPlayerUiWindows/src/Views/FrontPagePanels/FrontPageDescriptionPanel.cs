/*
 * Shows a title over a wrapped description, where the title is drawn by a link label layered over
 * a plain label. The link and the description can be registered with a URL controller so that
 * clicking them opens the page. A layout controller receives the designer bounds at construction;
 * afterwards each panel resize and each title text change asks it for new title and description
 * bounds, which are copied onto the child controls. Text height is measured with the panel's
 * Graphics at a control's current width, and this measurement also drives the public checks for
 * whether the description overflows its label. InitializeServices must be called before GetService
 * returns anything.
 */
using ElvaRia.Player.Ui.Windows.Models;
using ElvaRia.Player.Ui.Windows.Resources.FrontPagePanels;
using ElvaRia.Player.Ui.Windows.ViewControllers;
using ElvaRia.Player.Ui.Windows.ViewControllers.FrontPagePanels;
using System;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Drawing;
using System.Windows.Forms;

namespace ElvaRia.Player.Ui.Windows.Views.FrontPagePanels
{
    internal class FrontPageDescriptionPanel : UserControl, IServiceProvider
    {
        #region Fields

        private ServiceContainer services;

        private UrlLinkedControlViewController urlMgr;
        private FrontPageDescriptionLayoutViewController layoutMgr;

        #endregion

        #region Controls

        private IContainer components;
        private Label lblTitle;
        private Label lblDescription;
        private LinkLabel lnkTitle;

        #endregion

        #region Properties

        /// <summary>
        /// Each setter compares against these backing fields, so the child controls are touched
        /// only when a value really changes.
        /// </summary>
        private string title;
        private ContentAlignment titleTextAlignment;
        private string descriptionContent;
        private ContentAlignment descriptionTextAlignment;

        private string descriptionUrl;

        public string DescriptionTitle
        {
            get
            {
                return title;
            }
            set
            {
                if (title != value)
                {
                    title = value;
                    lblTitle.Text = title;
                    lnkTitle.Text = title;
                    // The title resize handler is called directly because new text can need more
                    // or fewer lines while the label's size stays the same, so no SizeChanged
                    // event would fire.
                    lblTitle_SizeChanged(lblTitle, EventArgs.Empty);
                }
            }
        }

        public ContentAlignment TitleTextAlignment
        {
            get
            {
                return titleTextAlignment;
            }
            set
            {
                if (titleTextAlignment != value)
                {
                    titleTextAlignment = value;
                    lblTitle.TextAlign = value;
                    lnkTitle.TextAlign = value;
                }
            }
        }

        public string DescriptionContent
        {
            get
            {
                return descriptionContent;
            }
            set
            {
                if (descriptionContent != value)
                {
                    descriptionContent = value;
                    lblDescription.Text = descriptionContent;
                }
            }
        }

        public ContentAlignment DescriptionTextAlignment
        {
            get
            {
                return descriptionTextAlignment;
            }
            set
            {
                if (descriptionTextAlignment != value)
                {
                    descriptionTextAlignment = value;
                    lblDescription.TextAlign = value;
                }
            }
        }

        public string DescriptionUrl
        {
            get
            {
                return descriptionUrl;
            }
            set
            {
                if(descriptionUrl != value)
                {
                    descriptionUrl = value;

                    // A null or empty URL unregisters both controls and disables the link so it
                    // cannot be clicked.
                    if (!String.IsNullOrEmpty(value))
                    {
                        urlMgr.RegisterControl(lnkTitle, descriptionUrl);
                        urlMgr.RegisterControl(lblDescription, descriptionUrl);

                        lnkTitle.Enabled = true;
                    }
                    else
                    {
                        urlMgr.UnregisterControl(lnkTitle);
                        urlMgr.UnregisterControl(lblDescription);

                        lnkTitle.Enabled = false;
                    }
                }
            }
        }

        public Padding CorePanelPadding { get; set; }

        #endregion

        #region Constructor

        public FrontPageDescriptionPanel()
        {
            InitializeComponent();
            // Runs after InitializeComponent because it recolors the labels that method creates; a
            // color resource that is empty or has no '#' leaves the designer color in place.
            InitializeColors();
            
            urlMgr = new UrlLinkedControlViewController(this);

            layoutMgr = new FrontPageDescriptionLayoutViewController(this);
            // The layout controller must receive all designer bounds and compute its scales before
            // any resize handler uses TitlePanelInfo or DescriptionPanelInfo; the handlers return
            // early while layoutMgr is still null.
            layoutMgr.SetMainPanelInfo(this.Left, this.Top, this.Width, this.Height);
            layoutMgr.SetTitlePanelInfo(lblTitle.Left, lblTitle.Top, lblTitle.Width, lblTitle.Height);
            layoutMgr.SetDescriptionPanelInfo(lblDescription.Left, lblDescription.Top, lblDescription.Width, lblDescription.Height);
            layoutMgr.SetLayoutScales();

            // Seeds the alignment fields from the designer values so the setters' change checks
            // compare against what the labels actually show.
            titleTextAlignment = lblTitle.TextAlign;
            descriptionTextAlignment = lblDescription.TextAlign;
        }

        private void InitializeColors()
        {
            Color panelColor;
            string panelColorCode = null;

            panelColorCode = FrontPageColors.descriptionTitleColor;
            if (!String.IsNullOrEmpty(panelColorCode) && panelColorCode.Contains("#"))
            {
                panelColor = ColorTranslator.FromHtml(panelColorCode);

                lblTitle.ForeColor = panelColor;

                // Fore, link, active and visited colors all get the same value, so the title keeps
                // one color when hovered, clicked or visited; only the hover underline marks it as
                // a link.
                lnkTitle.ForeColor = panelColor;
                lnkTitle.LinkColor = panelColor;
                lnkTitle.ActiveLinkColor = panelColor;
                lnkTitle.VisitedLinkColor = panelColor;
            }

            panelColorCode = FrontPageColors.descriptionTextColor;
            if (!String.IsNullOrEmpty(panelColorCode) && panelColorCode.Contains("#"))
            {
                panelColor = ColorTranslator.FromHtml(panelColorCode);

                lblDescription.ForeColor = panelColor;
            }
        }

        #endregion

        #region Private Functions

        private void ReleaseResources()
        {
            // Each disposal sits in its own try block, so an exception from the URL controller
            // does not stop the service container from being disposed; exceptions are discarded.
            try
            {
                if (urlMgr != null)
                    urlMgr.Dispose();
            }
            catch
            {}

            try
            {
                if(services != null)
                    services.Dispose();
            }
            catch
            {}
        }

        private void FrontPageDescriptionPanel_SizeChanged(object sender, EventArgs e)
        {
            if (layoutMgr == null)
                return;

            // The layout controller recomputes all bounds from the new panel size; the title label
            // and the link receive the same bounds, so the link keeps covering the label.
            layoutMgr.UpdateAllPanelsDimensions(Width, Height);

            UpdatePanelDimension(lblTitle, layoutMgr.TitlePanelInfo);
            UpdatePanelDimension(lnkTitle, layoutMgr.TitlePanelInfo);
            UpdatePanelDimension(lblDescription, layoutMgr.DescriptionPanelInfo);
        }

        private void lblTitle_SizeChanged(object sender, EventArgs e)
        {
            if (layoutMgr == null)
                return;

            // Measures the current title at the label's width and lets the layout controller
            // resize the title area, and the description below it, to fit.
            var actualTitleHeight = GetTextHeight(lblTitle, title);

            layoutMgr.AdjustPanelsDimensionsByTitleTextHeight(actualTitleHeight);

            UpdatePanelDimension(lblTitle, layoutMgr.TitlePanelInfo);
            UpdatePanelDimension(lnkTitle, layoutMgr.TitlePanelInfo);
            UpdatePanelDimension(lblDescription, layoutMgr.DescriptionPanelInfo);
        }

        /// <summary>
        /// SuspendLayout and ResumeLayout bracket the four bound changes, and the finally block
        /// ensures layout resumes even if a setter throws.
        /// </summary>
        private void UpdatePanelDimension(Control control, PanelInfo panelInfo)
        {
            try
            {
                control.SuspendLayout();

                control.Left = panelInfo.Left;
                control.Top = panelInfo.Top;
                control.Width = panelInfo.Width;
                control.Height = panelInfo.Height;

            }
            finally
            {
                control.ResumeLayout();
            }
        }

        #endregion

        #region Public Functions

        /// <summary>
        /// Chains a new service container to the parent provider; until this is called, the
        /// explicit GetService below returns null.
        /// </summary>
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

        /// <summary>
        /// The description label has AutoEllipsis set, so text taller than the label is cut with an
        /// ellipsis; for example, text measuring 104 pixels in the 89-pixel designer label returns
        /// true.
        /// </summary>
        public bool IsEllipsisShown()
        {
            var actualDescriptionHeight = GetTextHeight(lblDescription, descriptionContent);
            
            return actualDescriptionHeight > lblDescription.Height;
        }

        /// <summary>
        /// Returns the spare vertical space below the description text. With the designer height of
        /// 89 and text measuring 52, the result is 37; the result turns negative when the text
        /// overflows, for example 89 - 104 = -15.
        /// </summary>
        public int GetEmptyDescriptionHeight()
        {
            var defaultDescriptionHeight = lblDescription.Height;
            var actualDescriptionHeight = GetTextHeight(lblDescription, descriptionContent);
            
            var emptyDescriptionHeight = defaultDescriptionHeight - actualDescriptionHeight;

            return emptyDescriptionHeight;
        }

        /// <summary>
        /// MeasureString wraps at the control's width, so the height reflects the number of wrapped
        /// lines in the control's font. Rounding up (17.2 becomes 18) keeps the result from falling
        /// one pixel short.
        /// </summary>
        private int GetTextHeight(Control control, string content)
        {
            var panelWidth = control.Width;
            var textFont = control.Font;
            
            using (Graphics gfx = this.CreateGraphics())
            {
                var textSize = gfx.MeasureString(content, textFont, panelWidth);
                var textHeight = (int)Math.Ceiling(textSize.Height);   // for greater or equal integer
                
                return textHeight;
            }
        }

        #endregion

        #region Protected functions

        /// <summary>
        /// The designer components are disposed only on an explicit dispose, while the URL
        /// controller and service container are released in either case before the base control is
        /// disposed.
        /// </summary>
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

        #region Windows Forms UI Functions

        /// <summary>
        /// The title label and link share the bounds (3, 3, 232, 23), and the description starts at
        /// y = 26, directly below them. The link is added to Controls first, which places it in
        /// front of the title label.
        /// </summary>
        private void InitializeComponent()
        {
            this.lblTitle = new System.Windows.Forms.Label();
            this.lblDescription = new System.Windows.Forms.Label();
            this.lnkTitle = new System.Windows.Forms.LinkLabel();
            this.SuspendLayout();
            // 
            // lblTitle
            // 
            this.lblTitle.Font = new System.Drawing.Font("Segoe UI", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, 0);
            this.lblTitle.Location = new System.Drawing.Point(3, 3);
            this.lblTitle.Name = "lblTitle";
            this.lblTitle.Size = new System.Drawing.Size(232, 23);
            this.lblTitle.TabIndex = 0;
            this.lblTitle.Text = "ElvaRia [...]";
            this.lblTitle.TextAlign = System.Drawing.ContentAlignment.BottomLeft;
            this.lblTitle.SizeChanged += new System.EventHandler(this.lblTitle_SizeChanged);
            // 
            // lblDescription
            // 
            this.lblDescription.AutoEllipsis = true;
            this.lblDescription.Font = new System.Drawing.Font("Segoe UI", 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
            this.lblDescription.Location = new System.Drawing.Point(3, 26);
            this.lblDescription.Name = "lblDescription";
            this.lblDescription.Size = new System.Drawing.Size(232, 89);
            this.lblDescription.TabIndex = 2;
            this.lblDescription.Text = "[label text]";
            // 
            // lnkTitle
            // 
            this.lnkTitle.ActiveLinkColor = System.Drawing.SystemColors.ControlDarkDark;
            this.lnkTitle.Font = new System.Drawing.Font("Segoe UI", 9.75F, System.Drawing.FontStyle.Bold);
            this.lnkTitle.ForeColor = System.Drawing.SystemColors.ControlDarkDark;
            this.lnkTitle.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline;
            this.lnkTitle.LinkColor = System.Drawing.SystemColors.ControlDarkDark;
            this.lnkTitle.Location = new System.Drawing.Point(3, 3);
            this.lnkTitle.Name = "lnkTitle";
            this.lnkTitle.Size = new System.Drawing.Size(232, 23);
            this.lnkTitle.TabIndex = 3;
            this.lnkTitle.TabStop = true;
            this.lnkTitle.Text = "ElvaRia [...]";
            this.lnkTitle.TextAlign = System.Drawing.ContentAlignment.BottomLeft;
            this.lnkTitle.VisitedLinkColor = System.Drawing.SystemColors.ControlDarkDark;
            // 
            // FrontPageDescriptionPanel
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.lnkTitle);
            this.Controls.Add(this.lblDescription);
            this.Controls.Add(this.lblTitle);
            this.Name = "FrontPageDescriptionPanel";
            this.Size = new System.Drawing.Size(235, 115);
            this.SizeChanged += new System.EventHandler(this.FrontPageDescriptionPanel_SizeChanged);
            this.ResumeLayout(false);

        }

        #endregion
    }
}
