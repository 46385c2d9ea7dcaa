/*
 * Runs the configured wizards as one sequence of pages. Initialization builds every wizard and
 * page from the wizardservice configuration section, picks the starting wizard from the w command
 * argument and activates that wizard's first enlisted page. After that, the pages drive control:
 * when the active page raises Closed, its FollowingPage is resolved to a page in the same wizard
 * or, at an edge, in a neighbouring wizard, and that page becomes active. Switching wizards gives
 * the new wizard fresh data, and either kind of switch can be vetoed through its Changing event.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.ComponentModel;
using System.Windows.Forms;
using System.Security.Principal;
using System.Diagnostics;
using System.Configuration;

namespace ElvaRia.Wizard {
    public class WizardService : ElvaRia.ServiceModel.AbstractService, IWizardService {
        #region Wizards
        /// <summary>
        /// Wizards are kept in configuration order; that order decides where Next, Previous and
        /// Skip cross wizard boundaries and which wizard is the fallback at startup.
        /// </summary>
        private List<IWizard> _wizards = new List<IWizard>();
        public IList<IWizard> Wizards {
            get { return _wizards; }
        }
        #endregion

        #region ActivePage
        private IWizardPage _activePage;
        public IWizardPage ActivePage {
            get { return _activePage; }
            // The old page is deactivated before the new one is activated, and the Closed
            // subscription moves with it, so only the active page drives navigation. A veto from
            // ActivePageChanging leaves everything untouched, and setting the same page again
            // fires nothing.
            set {
                if (_activePage != value) {
                    CancelEventArgs e = new CancelEventArgs();
                    OnActivePageChanging(e);
                    if (!e.Cancel) {
                        if (_activePage != null) {
                            _activePage.Closed -= ActivePage_Closed;
                            _activePage.OnInactive();
                        }
                        _activePage = value;
                        if (_activePage != null) {
                            _activePage.Closed += ActivePage_Closed;
                            _activePage.OnActive();
                        }
                        OnActivePageChanged(EventArgs.Empty);
                    }
                }
            }
        }

        /// <summary>
        /// Resolves the closing page's FollowingPage to a target page; when no target is found, the
        /// current page simply stays active.
        /// </summary>
        private void ActivePage_Closed (object sender, EventArgs e) {
            IWizardPage page = (IWizardPage)sender;
            IWizardPage nextPage = null;
            string followingPage = page.FollowingPage;
            switch (followingPage) {
                case WellknownPages.First:
                    nextPage = ActiveWizard.Pages.First();
                    break;
                case WellknownPages.Last:
                    nextPage = ActiveWizard.Pages.Last();
                    break;
                case WellknownPages.Next: 
                    // Example: with the active page at index 2 of 5, the search starts at 3. If
                    // pages 3 and 4 are not enlisted, it returns null, and navigation moves on to
                    // the following wizard's first enlisted page.
                    int nextPageIndex = ActiveWizard.Pages.IndexOf(ActivePage);
                    nextPage = GetNextPage(_activeWizard, nextPageIndex + 1);
                    // to next wizard
                    if (nextPage == null) {
                        int wizardIndex = Wizards.IndexOf(_activeWizard);
                        if (wizardIndex < Wizards.Count - 1) {
                            // Entering the next wizard gives it new data (when it has a data type)
                            // before its pages are loaded; if the switch is vetoed, nextPage stays
                            // null.
                            if (this.SetActiveWizard(Wizards[wizardIndex + 1])) {
                                nextPage = GetNextPage(_activeWizard, 0);
                            }
                        }
                    }
                    break;
                case WellknownPages.Previous:
                    int previousPageIndex = ActiveWizard.Pages.IndexOf(ActivePage);
                    // On the first page this index is -1, so the search finds nothing and falls
                    // through to the previous wizard, searched backwards from its last page.
                    nextPage = GetPreviousPage(_activeWizard, previousPageIndex - 1);
                    // to previous wizard
                    if (nextPage == null) {
                        int wizardIndex = Wizards.IndexOf(_activeWizard);
                        if (wizardIndex > 0) {
                            if (this.SetActiveWizard(Wizards[wizardIndex - 1])) {
                                nextPage = GetPreviousPage(_activeWizard, _activeWizard.Pages.Count - 1);
                            }
                        }
                    }
                    break;
                case WellknownPages.GlobalFirst:
                    // When the first wizard is already active, SetActiveWizard returns true
                    // without replacing its data, so this only returns to its first enlisted page.
                    if (this.SetActiveWizard(Wizards[0])) {
                        nextPage = GetNextPage(_activeWizard, 0);
                    }
                    break;
                case WellknownPages.GlobalLast:
                    if (this.SetActiveWizard(Wizards.Last())) {
                        nextPage = GetPreviousPage(_activeWizard, _activeWizard.Pages.Count - 1);
                    }
                    break;
                case WellknownPages.Skip:
                    {
                        int wizardIndex = Wizards.IndexOf(_activeWizard);
                        // Skip ignores any remaining pages of the current wizard; in the last
                        // wizard it finds no target and nothing changes.
                        if (wizardIndex < Wizards.Count - 1) {
                            if (this.SetActiveWizard(Wizards[wizardIndex + 1])) {
                                nextPage = GetNextPage(_activeWizard, 0);
                            }
                        }
                    }
                    break;
                default:
                    // Names match case-insensitively and only within the active wizard; an unknown
                    // name leaves nextPage null.
                    nextPage = ActiveWizard.Pages.FirstOrDefault(p => string.Equals(page.FollowingPage, p.Name, StringComparison.OrdinalIgnoreCase));
                    break;
            }
            // make sure nextPage is contained
            if (nextPage != null && ActiveWizard.Pages.IndexOf(nextPage) >= 0) {
                nextPage.LoadData(ActiveWizard.Data);
                // If the target is the page already active, the setter ignores it, so OnActive is
                // not called again.
                ActivePage = nextPage;
            }
        }

        public event EventHandler ActivePageChanged;
        protected virtual void OnActivePageChanged(EventArgs e) {
            if (ActivePageChanged != null) {
                ActivePageChanged(this, e);
            }
        }

        public event CancelEventHandler ActivePageChanging;
        protected virtual void OnActivePageChanging(CancelEventArgs e) {
            if (ActivePageChanging != null) {
                ActivePageChanging(this, e);
            }
        }
        #endregion

        #region ActiveWizard
        /// <summary>
        /// Returns true when the wizard is switched or was already active, and false only when
        /// ActiveWizardChanging cancels. The value must be a Wizard because of the cast. Each
        /// switch creates a new data object from DataType, so re-entering a wizard starts it with
        /// fresh data; with no DataType, the wizard's existing Data is kept.
        /// </summary>
        private bool SetActiveWizard (IWizard value) {
            CancelEventArgs e = new CancelEventArgs();
            if (_activeWizard != value) {
                OnActiveWizardChanging(e);
                if (!e.Cancel) {
                    _activeWizard = (Wizard)value;
                    if (_activeWizard != null && _activeWizard.DataType != null) {
                        _activeWizard.Data = (IWizardData)Activator.CreateInstance(_activeWizard.DataType);
                    }
                    OnActiveWizardChanged(EventArgs.Empty);
                }
            }
            return !e.Cancel;
        }

        private Wizard _activeWizard;
        public IWizard ActiveWizard {
            get { return _activeWizard; }
            set {
                // After a successful switch, the first enlisted page is activated; if the wizard
                // has none, ActivePage becomes null and the old page is deactivated.
                if (_activeWizard != value && SetActiveWizard(value)) {
                    ActivePage = GetNextPage(_activeWizard, 0);
                }
            }
        }

        /// <summary>
        /// Returns the first page at or after from whose IsEnlist is true, or null when from is
        /// past the end. Each inspected page receives the wizard's data first, so IsEnlist can
        /// depend on it. Example: with pages A (not enlisted) and B (enlisted) and from 0, A is
        /// loaded and skipped, and B is loaded and returned.
        /// </summary>
        private IWizardPage GetNextPage(Wizard wizard, int from) {
            IWizardPage theFirstPage = null;
            for (int i = from; i < wizard.Pages.Count; i++) {
                IWizardPage page = wizard.Pages[i];
                page.LoadData(wizard.Data);
                if (page.IsEnlist) {
                    theFirstPage = page;
                    break;
                }
            }
            return theFirstPage;
        }

        /// <summary>
        /// Mirrors GetNextPage, searching downwards from from to index 0; a from of -1 returns null
        /// at once.
        /// </summary>
        private IWizardPage GetPreviousPage(Wizard wizard, int from) {
            IWizardPage theFirstPage = null;
            for (int i = from; i >= 0; i--) {
                IWizardPage page = wizard.Pages[i];
                page.LoadData(wizard.Data);
                if (page.IsEnlist) {
                    theFirstPage = page;
                    break;
                }
            }
            return theFirstPage;
        }

        public event EventHandler ActiveWizardChanged;
        protected virtual void OnActiveWizardChanged(EventArgs e) {
            if (ActiveWizardChanged != null) {
                ActiveWizardChanged(this, e);
            }
        }

        public event CancelEventHandler ActiveWizardChanging;
        protected virtual void OnActiveWizardChanging(CancelEventArgs e) {
            if (ActiveWizardChanging != null) {
                ActiveWizardChanging(this, e);
            }
        }
        #endregion

        #region Initialization
        public WizardServiceSetting Settings { get; private set; }
        public override void InitializeService() {
            // The cast expects the section handler to yield a WizardServiceSetting.
            Settings = (WizardServiceSetting)ConfigurationManager.GetSection("wizardservice");
            CreateWizards();
            // RunAs passes the active wizard's name as /w:name when relaunching. A missing or
            // unknown name falls back to the first configured wizard, and with no wizards
            // configured that index throws.
            string initName = CommandArgumentsHelper.GetValue("w");
            IWizard initWizard = _wizards.Find(w => string.Equals(initName, w.Name, StringComparison.OrdinalIgnoreCase));
            if (initWizard == null) {
                initWizard = _wizards[0];
            }
            // Setting ActiveWizard creates its data and activates its first enlisted page before
            // the base initialization runs.
            this.ActiveWizard = initWizard;
            base.InitializeService();
        }

        /// <summary>
        /// Builds wizards and pages in configuration order. A page receives the site before its
        /// name and settings, so LoadSettings can already use it. Reading settings.DataType
        /// resolves the type name, so an unresolvable name makes startup throw.
        /// </summary>
        private void CreateWizards() {
            foreach (WizardSetting settings in Settings.Wizards) {
                Wizard wizard = new Wizard() { Name = settings.Name, Title = settings.Title };
                wizard.DataType = settings.DataType;
                foreach (WizardPageSetting pageSettings in settings.Pages) {
                    IWizardPage page = (IWizardPage)Activator.CreateInstance(pageSettings.Type);
                    if (page is IObjectWithSite) {
                        ((IObjectWithSite)page).Site = Site;
                    }
                    page.Name = pageSettings.Name;
                    // Pages without a settings element skip LoadSettings entirely.
                    if (pageSettings.Settings != null && pageSettings.Settings.Element != null) {
                        page.LoadSettings(pageSettings.Settings.Element);
                    }
                    wizard.Pages.Add(page);
                }
                this.Wizards.Add(wizard);
            }
        }

        public override void UninitializeService() {
            base.UninitializeService();
        }
        #endregion

        public void Exit() {
            // Closing the main form is how the wizard exits; RunAs relies on this to leave the
            // unelevated instance.
            Site.GetRequiredService<MainForm>().Close();
        }

        private bool? _mayUnderUAC;
        /// <summary>
        /// Computed once and cached. On Windows 6.0 (Vista) and later, it is true when the current
        /// Windows identity is not in the built-in Administrators role; on earlier versions it is
        /// always false.
        /// </summary>
        public bool MayUnderUAC {
            get {
                if (!_mayUnderUAC.HasValue) {
                    _mayUnderUAC = false;
                    if (Environment.OSVersion.Version.Major >= 6) {
                        WindowsPrincipal principal = new WindowsPrincipal(WindowsIdentity.GetCurrent());
                        _mayUnderUAC = !principal.IsInRole(WindowsBuiltInRole.Administrator);
                    }
                }
                return _mayUnderUAC.Value;
            }
        }

        /// <summary>
        /// Starts the entry assembly again with the runas verb, which asks Windows to launch it
        /// elevated, passing /w: with the active wizard name, and then exits this instance. Any
        /// failure, such as the user declining the elevation prompt, is swallowed, and this
        /// instance stays open.
        /// </summary>
        public void RunAs() {
            try {
                // run elevated
                Process elevated = new Process();
                elevated.StartInfo.FileName = System.Reflection.Assembly.GetEntryAssembly().Location;
                string arguments = string.Format("/w:{0}", ActiveWizard.Name);
                elevated.StartInfo.Arguments = arguments;
                elevated.StartInfo.Verb = "runas";
                elevated.Start();
                Exit();
            }
            catch {
            }
        }

        #region Navigatable
        /// <summary>
        /// Starts true; NavigatableChanged fires only when the value actually changes.
        /// </summary>
        private bool _navigatable = true;
        public bool Navigatable {
            get { return _navigatable; }
            set {
                if (_navigatable != value) {
                    _navigatable = value;
                    this.OnNavigatableChanged(EventArgs.Empty);
                }
            }
        }

        protected virtual void OnNavigatableChanged(EventArgs e) {
            if (NavigatableChanged != null) {
                NavigatableChanged(this, e);
            }
        }

        public event EventHandler NavigatableChanged;
        #endregion
    }
}
