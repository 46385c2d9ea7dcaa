/*
 * Hosts a WPF notification menu bar in a WinForms ElementHost along the top of a container, and
 * mirrors the root record collection set's ItemAvailable flag into the notification bar view
 * model. The constructor subscribes to the root model's PropertyChanged, and ItemAvailable changes
 * then toggle the notification icon. CreateView builds the host at most once under a lock.
 * CreateViewIfItemAvailable and CreateNotificationBarView both go through CreateView, and
 * DisposeView clears the host so a later CreateView builds a fresh one. ContainerContext and
 * CollectionSetPanelHeight must be set before CreateView, which reads them without checks.
 */
using System;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Drawing;
using System.Windows.Controls;
using System.Windows.Forms;
using System.Windows.Forms.Integration;
using System.Windows.Threading;
using ElvaRia.Library.DownloadService.Client;
using ElvaRia.Library.DownloadService.Ui.Logic;
using ElvaRia.Upload.Components;
using ElvaRia.Library.DownloadService.Ui.Classic.Properties;

namespace ElvaRia.Library.DownloadService.Ui.Classic
{
    public sealed class RecordItemCollectionSetViewController : IDisposable, IServiceProvider
    {
        /// <summary>
        /// Set once by Dispose(bool), so repeated Dispose calls or the finalizer skip the teardown.
        /// </summary>
        private bool disposed = false;

        /// <summary>
        /// Child container chained to the parent provider given to the constructor; all GetService
        /// requests are answered from it.
        /// </summary>
        private ServiceContainer services;

        /// <summary>
        /// Serialises creation and disposal of collectionSetHost so two callers cannot each add a
        /// host to the container.
        /// </summary>
        private object accessLock;
        /// <summary>
        /// Null until CreateView runs and again after DisposeView; non-null means the bar is in the
        /// container.
        /// </summary>
        private ElementHost collectionSetHost;

        #region IDisposable interface

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Only the service container is released; any exception from it is swallowed so the
        /// disposed flag is still set.
        /// </summary>
        private void Dispose(bool disposing)
        {
            if (!(this.disposed))
            {
                try
                {
                    services.Dispose();
                }
                catch
                {
                }
                disposed = true;
            }
        }

        #endregion

        #region IServiceProvider interface

        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
                return services.GetService(serviceType);

            return null;
        }

        #endregion

        #region Public Properties

        public ContainerContext ContainerContext { get; set; }

        public int CollectionSetPanelGap { get; set; }
        /// <summary>
        /// Height in pixels given to the host as is; width is not taken from here but from the
        /// container.
        /// </summary>
        public int CollectionSetPanelHeight { get; set; }

        /// <summary>
        /// Looks up the view model on every access instead of caching it; reads give false and
        /// writes are dropped when no controller or view model is available.
        /// </summary>
        public bool BackIconVisibility
        {
            get
            {
                NotificationBarViewModelController controller = 
                    UiServiceProvider.Services.GetService<NotificationBarViewModelController>();

                if (controller != null)
                {
                    NotificationBarViewModel model = controller.GetViewModel();
                    if (model != null)
                        return model.BackIconVisible;
                }
                return false;
            }
            set
            {
                NotificationBarViewModelController controller =
                    UiServiceProvider.Services.GetService<NotificationBarViewModelController>();

                if (controller != null)
                {
                    NotificationBarViewModel model = controller.GetViewModel();
                    if (model != null)
                        model.BackIconVisible = value;
                }
            }
        }

        /// <summary>
        /// Same lookup pattern as BackIconVisibility; itemCollectionSet_PropertyChanged is the
        /// writer inside this class.
        /// </summary>
        public bool NotificationIconVisibility
        {
            get
            {
                NotificationBarViewModelController controller = 
                    UiServiceProvider.Services.GetService<NotificationBarViewModelController>();

                if (controller != null)
                {
                    NotificationBarViewModel model = controller.GetViewModel();
                    if (model != null)
                        return model.NotificationIconVisible;
                }
                return false;
            }
            set
            {
                NotificationBarViewModelController controller =
                    UiServiceProvider.Services.GetService<NotificationBarViewModelController>();

                if (controller != null)
                {
                    NotificationBarViewModel model = controller.GetViewModel();
                    if (model != null)
                        model.NotificationIconVisible = value;
                }
            }
        }

        #endregion

        public RecordItemCollectionSetViewController(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
            this.accessLock = new object();

            // The model controller must already be registered, since GetModel is called on the
            // lookup result without a null check.
            RecordItemCollectionSetModelController modelController = UiServiceProvider.Services.GetService<RecordItemCollectionSetModelController>();
            RecordItemCollectionSet rootModel = modelController.GetModel();
            rootModel.PropertyChanged += new PropertyChangedEventHandler(itemCollectionSet_PropertyChanged);
        }

        ~RecordItemCollectionSetViewController()
        {
            Dispose(false);
        }

        #region Public method

        public void CreateView()
        {
            lock (accessLock)
            {
                // Repeated calls while a host exists do nothing, so the view and its command
                // bindings are created once per host.
                if (collectionSetHost == null)
                {
                    int height = CollectionSetPanelHeight;

                    var containerContext = this.ContainerContext;
                    var container = containerContext.Container;
                    var margin = containerContext.Margin;

                    // Example: margin left 10, top 5, container width 800, height 40 gives a host
                    // at (10,5) sized 800x40; the right margin is not subtracted.
                    int left = margin.Left;
                    int top = margin.Top;
                    int width = container.Width;

                    ElementHost host = new ElementHost()
                    {
                        Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right
                    };

                    container.Controls.Add(host);

                    host.Location = new Point(left, top);
                    host.Size = new Size(width, height);

                    var view = new NotificationMenuBarView();
                    host.Child = view;

                    // Binds the view's UI action commands through UiServiceProvider;
                    // RecordItemCollectionViewController listens for UiActionPerformed.
                    UiServiceProvider.BindUiActionCommands(view);

                    // Puts the bar above sibling controls already in the container, which would
                    // otherwise draw over it.
                    host.BringToFront();
                    collectionSetHost = host;
                }
            }
        }

        public void CreateViewIfItemAvailable()
        {
            RecordItemCollectionSetModelController rootModelController =
                UiServiceProvider.Services.GetService<RecordItemCollectionSetModelController>();
            RecordItemCollectionSet rootModel = rootModelController.GetModel();

            // With no items nothing is created, and the PropertyChanged handler later only toggles
            // the icon, it never creates the view.
            if (rootModel.ItemAvailable)
                CreateView();
        }

        /* create notification bar view */
        public void CreateNotificationBarView(string appName)
        {
            NotificationBarViewModel viewModel = null;

            // Unlike CreateViewIfItemAvailable, the host is created whether or not items exist.
            CreateView();

            // read model
            RecordItemCollectionSetModelController modelController =
                UiServiceProvider.Services.GetService<RecordItemCollectionSetModelController>();
            RecordItemCollectionSet rootModel = modelController.GetModel();

            NotificationBarViewModelController controller =
                UiServiceProvider.Services.GetService<NotificationBarViewModelController>();
            if (controller != null)
            {
                viewModel = controller.GetViewModel();
                if (viewModel != null)
                {
                    viewModel.ApplicationName = appName;
                    viewModel.Caption = appName;
                    // Caption margin 8 with back icon hidden matches the main state set by
                    // RecordItemCollectionViewController.UpdateNotificationBarView(true).
                    viewModel.CaptionMargin = new System.Windows.Thickness(8, 0, 0, 0);
                    viewModel.BackIconVisible = false;
                    
                    // A null root model is treated the same as no available items.
                    if (rootModel != null && rootModel.ItemAvailable)
                    {
                        viewModel.ItemAvailable = true;
                        viewModel.NotificationIconVisible = true;
                    }
                    else
                    {
                        viewModel.ItemAvailable = false;
                        viewModel.NotificationIconVisible = false;
                    }
                }
            }
        }

        public void DisposeView()
        {
            lock (accessLock)
            {
                if (collectionSetHost != null)
                {
                    collectionSetHost.Dispose();
                    // Cleared so the next CreateView passes its null check and builds a new host.
                    collectionSetHost = null;
                }
            }
        }

        #endregion

        #region RecordItemCollection Event

        private void itemCollectionSet_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // The cast relies on the only subscription being the root RecordItemCollectionSet made
            // in the constructor.
            RecordItemCollectionSet itemCollectionSet = (RecordItemCollectionSet)sender;

            // Other property changes are ignored; only ItemAvailable drives the notification icon.
            if (e.PropertyName == "ItemAvailable")
            {
                if (itemCollectionSet.ItemAvailable)
                {
                    // The visibility write is wrapped in an Action and run through Dispatch()
                    // rather than set inline.
                    new Action(() =>
                    {
                        this.NotificationIconVisibility = true;
                    }).Dispatch();
                }
                else
                {
                    new Action(() =>
                    {
                        this.NotificationIconVisibility = false;
                    }).Dispatch();
                }
            }
        }

        #endregion
    }
}
