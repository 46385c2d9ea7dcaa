using System;
using System.Collections.Generic;

namespace ElvaRia.Wizard
{
    /// <summary>
    /// A configured wizard: its pages in order and the data they share. DataType is the type
    /// WizardService creates a new Data from each time the wizard becomes active; the navigator
    /// lists the Title.
    /// </summary>
    public class Wizard : IWizard
    {
        private List<IWizardPage> _pages = new List<IWizardPage>();

        public string Name { get; set; }

        public string Title { get; set; }

        public Type DataType { get; set; }

        public IWizardData Data { get; set; }

        public IList<IWizardPage> Pages
        {
            get { return _pages; }
        }
    }
}
