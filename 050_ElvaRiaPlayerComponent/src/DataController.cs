/*
 * Holds two types. ActionExtension keeps one shared Form and runs Action delegates on that form's
 * thread through Invoke. DataController owns a DataModel and swaps its data provider: assigning a
 * different model raises DataModelChanged. LoadDataProvider clears the model's provider through
 * ResetModel before assigning the new one, and each assignment raises the model's
 * DataProviderChanged. Exceptions other than ThreadAbortException are written to the console and
 * not rethrown.
 */
using System;
using System.ComponentModel;
using ElvaRia.PlayerComponent.Model;

namespace ElvaRia.PlayerComponent
{
    public static class ActionExtension
    {
        #region Properties
        /// <summary>
        /// Static, so one form serves every caller in the process; the last SetBaseWindowsForm call
        /// wins.
        /// </summary>
        private static System.Windows.Forms.Form baseWindowsForm;

        #endregion

        #region Methods

        public static void SetBaseWindowsForm(System.Windows.Forms.Form baseForm)
        {
            ActionExtension.baseWindowsForm = baseForm;
        }

        public static void Dispatch(this Action action)
        {
            // Does nothing until a form is set. Invoke blocks the caller until the action has run
            // on the form's thread.
            if (ActionExtension.baseWindowsForm != null)
            {
                ActionExtension.baseWindowsForm.Invoke(action);
            }
        }

        #endregion

        #region Nested

        #endregion
    }

    public class DataController : Component, IDataController
    {
        #region Events

        /// <summary>
        /// Data model changed event.
        /// </summary>
        public event EventHandler DataModelChanged;

        #endregion

        #region Properties

        private DataModel dataModel = null;
        /// <summary>
        /// Gets or sets data model.
        /// </summary>
        public virtual Model.DataModel DataModel
        {
            get { return this.dataModel; }
            set
            {
                // Reference comparison: assigning the same instance again raises no event.
                if (this.dataModel != value)
                {
                    this.dataModel = value;
                    this.OnDataModelChanged(EventArgs.Empty);
                }
            }
        }

        private IContainer components = null;

        #endregion

        #region Constructors

        public DataController()
            : base()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Adds itself to the container so that disposing the container disposes this controller; a
        /// null container throws.
        /// </summary>
        public DataController(IContainer container)
        {
            container.Add(this);
            InitializeComponent();
        }

        #endregion

        #region Methods

        /// <summary>
        /// Load data provider.
        /// </summary>
        public virtual void LoadDataProvider(IDataSourceProvider dataProvider)
        {
            try
            {
                // A non-null provider first triggers a call with null, which resets the model and
                // stores null. For provider p the model then sees four assignments: null and null
                // from the inner call, then null and p from this one, each raising
                // DataProviderChanged.
                if (dataProvider != null)
                {
                    this.LoadDataProvider(null);
                }

                // Without a model the provider is dropped and nothing is stored.
                if (this.DataModel == null)
                {
                    return;
                }

                this.ResetModel();
                this.DataModel.DataProvider = dataProvider;
            }
            catch (System.Threading.ThreadAbortException)
            {
            }
            catch (Exception ex)
            {
                // The exception is only printed, so the caller sees a normal return.
                Console.WriteLine(ex.ToString());
            }
        }

        protected virtual void ResetModel()
        {
            try
            {
                if (this.DataModel == null)
                {
                    return;
                }

                // Reachable because the model's setter is protected internal and this class is in
                // the same assembly.
                this.DataModel.DataProvider = null;
            }
            catch (System.Threading.ThreadAbortException)
            {
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
            }
        }

        protected virtual void OnDataModelChanged(EventArgs e)
        {
            if (this.DataModelChanged != null)
            {
                this.DataModelChanged(this, e);
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            components = new System.ComponentModel.Container();
        }

        #endregion

        #region Nested

        #endregion
    }
}
