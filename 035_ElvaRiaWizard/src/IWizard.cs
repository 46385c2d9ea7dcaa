/*
 * Defines the contracts between the wizard shell and its parts. A service holds an ordered list of
 * wizards, each with ordered pages and one data object, and tracks which wizard and page are
 * active. A page signals that it is done by raising Closed. The service then reads the page's
 * FollowingPage to choose the next page, loads the wizard data into it and activates it. Listeners
 * can veto a switch through the Changing events.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;
using System.Xml.Linq;

namespace ElvaRia.Wizard {
    public interface IWizard {
        string Name { get; set; }
        IList<IWizardPage> Pages { get; }
        IWizardData Data { get; }
    }

    public interface IWizardPage {
        string FollowingPage { get; set; }       
        void LoadSettings(XElement settings);
        void LoadData(IWizardData data);
        event EventHandler Closed;
        Control Control { get; }
        bool IsEnlist { get; }
        string Name { get; set; }
        void OnActive();
        void OnInactive();
    }

    public interface IWizardData {
        bool IsDirty { get; }
        bool Cancelled { get; }
        /// <summary>
        /// True once the wizard's work has been carried out (the activation wizard: its licences
        /// applied); the shell exits with 0 only then.
        /// </summary>
        bool Applied { get; }
    }

    public interface IWizardService {
        IWizard ActiveWizard { get; set; }
        event EventHandler ActiveWizardChanged;
        event CancelEventHandler ActiveWizardChanging;
        IWizardPage ActivePage { get; }
        event EventHandler ActivePageChanged;
        event CancelEventHandler ActivePageChanging;
        IList<IWizard> Wizards { get; }
        void Exit();
        void RunAs();
        bool MayUnderUAC { get; }
        bool Navigatable { get; set; }
        event EventHandler NavigatableChanged;
    }
}
