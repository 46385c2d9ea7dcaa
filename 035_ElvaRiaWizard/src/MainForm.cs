/*
 * The wizard's main window, which is also a service with a site. InitializeService hands that site
 * to the navigator and the page host, initializes each, and raises Initialize. It then follows the
 * wizard service's NavigatableChanged event to grey or restore the window's close box through the
 * system menu. The site must be set before InitializeService, which reads it right away.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace ElvaRia.Wizard
{
    public partial class MainForm : Form, ElvaRia.ServiceModel.IService, IObjectWithSite
    {
        /// <summary>
        /// Mirrors whether the close box is enabled. It starts true, matching a new window whose
        /// system menu has Close enabled.
        /// </summary>
        bool _closeButton = true;

        [System.Runtime.InteropServices.DllImport("user32")]
        static extern IntPtr GetSystemMenu(IntPtr hWnd, bool revert);

        [System.Runtime.InteropServices.DllImport("user32")]
        static extern int DrawMenuBar(IntPtr hWnd);

        [System.Runtime.InteropServices.DllImport("user32")]
        static extern bool EnableMenuItem(IntPtr hMenu, int idEnabledItem, int enabled);

        const int MF_BYCOMMAND = 0;
        const int MF_GRAYED = 1;
        const int MF_DISABLED = 2;
        const int SC_CLOSE = 0xF060;

        /// <summary>
        /// 初始化 MainForm 类的新实例。
        /// </summary>
        public MainForm()
        {
            InitializeComponent();
            // Font and titles are set after InitializeComponent so they replace the designer's
            // values. The titles come from application settings.
            this.WizardNameLabel.Font = new Font("Myriad Pro", 20, GraphicsUnit.Pixel);
            this.navigator.BorderStyle = BorderStyle.None;
            this.Text = Properties.Settings.Default.WizardWindowTitle;
            this.WizardNameLabel.Text = Properties.Settings.Default.WizardTitle;
            this.wizardPageHost.BorderStyle = BorderStyle.None;
        }

        #region Service Members

        #region IObjectWithSite 成员

        IServiceProvider _services;

        IServiceProvider IObjectWithSite.Site
        {
            get
            {
                return _services;
            }
            set
            {
                _services = value;
            }
        }

        #endregion

        public void InitializeService()
        {
            ((IObjectWithSite)this.navigator).Site = _services;
            // The navigator's Initialize reads services through its site, so the site is handed
            // over before the call.
            this.navigator.Initialize();

            ((IObjectWithSite)this.wizardPageHost).Site = _services;
            this.wizardPageHost.Initialize();

            if (Initialize != null)
            {
                Initialize(this, EventArgs.Empty);
            }
            // From here on the close box follows NavigatableChanged. Its state is not synced to
            // the current Navigatable value at this point.
            _services.GetRequiredService<IWizardService>().NavigatableChanged += WizardNavigatableChanged;
        }

        public bool CloseButton
        {
            get
            {
                return _closeButton;
            }
            set
            {
                // Only a real change touches the system menu, so setting the same value twice does
                // nothing.
                if (_closeButton != value)
                {
                    _closeButton = value;
                    if (_closeButton)
                    {
                        EnableCloseButton();
                    }
                    else
                    {
                        DisableCloseButton();
                    }
                }
            }
        }

        protected override void OnResize(EventArgs e)
        {
            if (!_closeButton)
            {//保持关闭按钮不可用
                this.DisableCloseButton();
            }
            base.OnResize(e);
        }

        void EnableCloseButton()
        {
            // With revert false, GetSystemMenu returns the window's own system menu for changing.
            // Close is found by its command id SC_CLOSE, and MF_BYCOMMAND alone, which is zero,
            // enables it again.
            IntPtr closeMenu = GetSystemMenu(this.Handle, false);
            EnableMenuItem(closeMenu, SC_CLOSE, MF_BYCOMMAND);
            DrawMenuBar(this.Handle);
        }

        void DisableCloseButton()
        {
            IntPtr closeMenu = GetSystemMenu(this.Handle, false);
            EnableMenuItem(closeMenu, SC_CLOSE, MF_GRAYED | MF_DISABLED);
            // DrawMenuBar repaints the frame so the close box shows its new state at once.
            DrawMenuBar(this.Handle);
        }

        void WizardNavigatableChanged(object sender, EventArgs e)
        {
            // Closing the window is allowed only while the wizard allows navigation. The close
            // box is greyed through Windows' own user32; elsewhere it stays as it is.
            if (Environment.OSVersion.Platform != PlatformID.Win32NT)
                return;
            this.CloseButton = _services.GetRequiredService<IWizardService>().Navigatable;
        }

        public void UninitializeService()
        {
            if (Uninitialize != null)
            {
                Uninitialize(this, EventArgs.Empty);
            }
        }

        public event EventHandler Initialize;

        public event EventHandler Uninitialize;

        #endregion
    }
}
