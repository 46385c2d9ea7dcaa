using System;
using System.Windows.Forms;
using System.Xml.Linq;

namespace ElvaRia.Wizard
{
    /// <summary>
    /// Base of the wizard pages: a title and content area above a row of buttons. A page ends by
    /// calling OnClosed with the page to go to (a WellknownPages token or a page name).
    /// </summary>
    public partial class WizardPageTemplate : UserControl, IWizardPage, IObjectWithSite
    {
        public WizardPageTemplate()
        {
            InitializeComponent();
        }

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

        /// <summary>
        /// The wizard's service container.
        /// </summary>
        protected IServiceProvider Services
        {
            get { return _services; }
        }

        public string FollowingPage { get; set; }

        public Control Control
        {
            get { return this; }
        }

        public virtual void LoadSettings(XElement settings)
        {
        }

        public virtual void LoadData(IWizardData data)
        {
        }

        /// <summary>
        /// True unless a page decides from its data that it is not shown.
        /// </summary>
        public virtual bool IsEnlist
        {
            get { return true; }
        }

        public virtual void OnActive()
        {
        }

        public virtual void OnInactive()
        {
        }

        public event EventHandler Closed;

        /// <summary>
        /// Sets FollowingPage and raises Closed, on which the wizard service moves on.
        /// </summary>
        protected virtual void OnClosed(string followingPage)
        {
            FollowingPage = followingPage;
            if (Closed != null)
            {
                Closed(this, EventArgs.Empty);
            }
        }
    }
}
