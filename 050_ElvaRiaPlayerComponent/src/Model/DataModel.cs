/*
 * Component that holds the current data source provider and announces every assignment through
 * DataProviderChanged. The setter is limited to subclasses and same-assembly code. It has no
 * equality check, so assigning the same provider, or null twice, still raises the event. Dispose
 * releases the designer container.
 */
using System;
using System.ComponentModel;

namespace ElvaRia.PlayerComponent.Model
{
    public class DataModel : Component
    {
        #region Events

        public event EventHandler<PlayerDataProviderChanged> DataProviderChanged;

        #endregion

        #region Properties

        private IDataSourceProvider dataSource;
        public virtual IDataSourceProvider DataProvider
        {
            get { return dataSource; }
            protected internal set
            {
                this.dataSource = value;
                this.OnDataSourceChanged(new PlayerDataProviderChanged() { DataSource = value });
            }
        }

        private IContainer components = null;

        #endregion


        #region Constructors

        public DataModel()
            : base()
        {
            InitializeComponent();
            // The field is already null by default; this only makes the empty starting state
            // explicit.
            this.dataSource = null;
        }

        public DataModel(IContainer container)
        {
            // The container will dispose this model with itself; a null container throws here.
            container.Add(this);

            InitializeComponent();
        }

        #endregion


        #region Methods

        protected virtual void OnDataSourceChanged(PlayerDataProviderChanged e)
        {
            if (this.DataProviderChanged != null)
            {
                this.DataProviderChanged(this, e);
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
