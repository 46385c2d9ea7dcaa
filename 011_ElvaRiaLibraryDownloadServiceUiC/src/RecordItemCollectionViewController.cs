/*
 * Keeps one WPF RecordItemCollectionView, hosted in a WinForms ElementHost, per
 * RecordItemCollectionTypes value, opened and closed by UI actions and closed when its item list
 * empties. The constructor records each collection's item list by type, subscribes to those lists'
 * CollectionChanged, and subscribes to UiServiceProvider.UiActionPerformed. A UI action for a type
 * that has a host disposes it; for a type without one it switches the notification bar to the
 * detail caption with a back icon and creates the view. When a tracked list drops to zero items,
 * the matching host is disposed and the bar returns to the application caption. collectionHostList
 * is checked before and again inside the lock, so each type gets at most one host.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel.Design;
using System.Drawing;
using System.Linq;
using System.Windows.Controls;
using System.Windows.Forms;
using System.Windows.Forms.Integration;
using ElvaRia.Library.DownloadService.Client;
using ElvaRia.Library.DownloadService.Ui.Logic;
using ElvaRia.Upload.Components;

namespace ElvaRia.Library.DownloadService.Ui.Classic
{
    public sealed class RecordItemCollectionViewController : IDisposable, IServiceProvider
    {
        /// <summary>
        /// Set once by Dispose(bool) so teardown runs only on the first call.
        /// </summary>
        private bool disposed = false;

        private ServiceContainer services;

        /// <summary>
        /// Guards additions to and removals from collectionHostList.
        /// </summary>
        private object accessLock;
        /// <summary>
        /// Live hosts by collection type; a present key means that collection's view is in the
        /// container.
        /// </summary>
        private Dictionary<RecordItemCollectionTypes, ElementHost> collectionHostList;
        /// <summary>
        /// Filled only in the constructor and searched by reference in Items_CollectionChanged to
        /// map a changed list back to its type.
        /// </summary>
        private Dictionary<RecordItemCollectionTypes, ObservableCollection<RecordItem>> collectionItemList;

        #region IDisposable Interface

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Releases only the service container; exceptions are swallowed so the disposed flag is
        /// still set.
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

        #region IServiceProvider Interface

        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
                return services.GetService(serviceType);

            return null;
        }
        #endregion

        #region Public properties

        public ContainerContext ContainerContext { get; set; }
        #endregion

        public RecordItemCollectionViewController(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
            this.accessLock = new object();
            this.collectionHostList = new Dictionary<RecordItemCollectionTypes, ElementHost>();
            this.collectionItemList = new Dictionary<RecordItemCollectionTypes, ObservableCollection<RecordItem>>();

            UiServiceProvider.UiActionPerformed += new EventHandler<UiActionEventArgs>(UiServiceProvider_UiActionPerformed);

            RecordItemCollectionSetModelController modelController = UiServiceProvider.Services.GetService<RecordItemCollectionSetModelController>();
            RecordItemCollectionSet rootModel = modelController.GetModel();
            rootModel.ItemCollections.CollectionChanged += new System.Collections.Specialized.NotifyCollectionChangedEventHandler(ItemCollections_CollectionChanged);

            // Only collections present at construction are tracked, because
            // ItemCollections_CollectionChanged does nothing; a repeated ItemType would make Add
            // throw.
            foreach (RecordItemCollection collection in rootModel.ItemCollections)
            {
                RecordItemCollectionTypes collectionType = collection.ItemType;
                ObservableCollection<RecordItem> itemCollection = collection.Items;

                /* collection change */
                itemCollection.CollectionChanged += new System.Collections.Specialized.NotifyCollectionChangedEventHandler(Items_CollectionChanged);
                collectionItemList.Add(collectionType, itemCollection);
            }
        }

        ~RecordItemCollectionViewController()
        {
            Dispose(false);
        }

        #region Public method

        public void CreateView(RecordItemCollectionTypes collectionType)
        {
            // Without a container there is nothing to host into; the call returns without bringing
            // an existing host forward either.
            if (this.ContainerContext == null)
                return;

            if (!collectionHostList.ContainsKey(collectionType))
            {
                lock (accessLock)
                {
                    if (!collectionHostList.ContainsKey(collectionType))
                    {
                        var containerContext = this.ContainerContext;
                        var container = containerContext.Container;
                        var margin = containerContext.Margin;

                        // Example: an 800x600 container with 10 px margins gives 800-10-10-2 = 778
                        // wide and 600-10-10 = 580 high, while the location stays fixed at (1,6).
                        int width = container.Width - margin.Left - margin.Right - 2;
                        int height = container.Height - margin.Top - margin.Bottom;

                        ElementHost host = new ElementHost()
                        {
                            Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right
                        };

                        container.Controls.Add(host);

                        host.Location = new Point(1, 6);
                        host.Size = new Size(width, height);

                        var view = new RecordItemCollectionView();
                        host.Child = view;

                        // Collection views get process commands, whereas the notification bar
                        // binds UI action commands.
                        UiServiceProvider.BindProcessCommands(view);

                        collectionHostList.Add(collectionType, host);
                    }
                }
            }

            // Runs for both new and existing hosts, so a repeated request just raises the view
            // above its siblings.
            if (collectionHostList.ContainsKey(collectionType))
            {
                ElementHost host = collectionHostList[collectionType];
                host.BringToFront();
            }
        }

        public void DisposeView(RecordItemCollectionTypes collectionType)
        {
            if (!collectionHostList.ContainsKey(collectionType))
                return;

            lock (accessLock)
            {
                if (!collectionHostList.ContainsKey(collectionType))
                    return;

                ElementHost host = collectionHostList[collectionType];
                // Removed from the dictionary before Dispose, so the type is free for a new view
                // even if Dispose throws.
                collectionHostList.Remove(collectionType);
                
                host.Dispose();
            }
        }

        /// <summary>
        /// Uses the back icon as the sign that a collection page is open, since
        /// UpdateNotificationBarView(false) shows it on open; any lookup failure reports false.
        /// </summary>
        public bool IsNotificationPageShown()
        {
            bool ret = false;
            try
            {
                NotificationBarViewModelController controller =
                    UiServiceProvider.Services.GetService<NotificationBarViewModelController>();
                if (controller != null)
                {
                    NotificationBarViewModel model = controller.GetViewModel();
                    if (model != null)
                        ret = model.BackIconVisible;
                }
            }
            catch (Exception)
            {
                /* noop */
            }
            return ret;
        }

        #endregion

        #region RecordItemCollection Event

        private void ItemCollections_CollectionChanged(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
        }

        /// <summary>
        /// Acts as a toggle per type; the caption switch runs inline before the view creation is
        /// dispatched.
        /// </summary>
        private void UiServiceProvider_UiActionPerformed(object sender, UiActionEventArgs e)
        {
            {
                RecordItemCollectionTypes collectionType = e.CollectionType;

                if (collectionHostList.ContainsKey(collectionType))
                {
                    new Action(() =>
                    {
                        DisposeView(collectionType);
                    }).Dispatch();
                }
                else
                {
                    UpdateNotificationBarView(false);

                    new Action(() =>
                    {
                        CreateView(collectionType);
                    }).Dispatch();
                }
            }
        }

        private void Items_CollectionChanged(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            ObservableCollection<RecordItem> items = sender as ObservableCollection<RecordItem>;
            // Only a list that has become empty matters; additions and partial removals are
            // ignored.
            if (items == null || items.Count > 0)
                return;

            // An untracked list gives the default RecordItemCollectionTypes value, and DisposeView
            // then acts on that type if it has a host.
            var collectionType
                = (from p in collectionItemList
                   where p.Value == items
                   select p.Key).FirstOrDefault();

            new Action(() =>
            {
                DisposeView(collectionType);

                UpdateNotificationBarView(true);
            }).Dispatch();
        }

        #endregion

        #region Private method

        /// <summary>
        /// true restores the application caption at margin 8 with the back icon hidden; false shows
        /// _caption at margin 34 with the back icon; the notification icon is hidden in both, and
        /// errors are ignored.
        /// </summary>
        private void UpdateNotificationBarView(bool backToMain)
        {
            try
            {
                NotificationBarViewModelController controller =
                    UiServiceProvider.Services.GetService<NotificationBarViewModelController>();
                if (controller != null)
                {
                    NotificationBarViewModel model = controller.GetViewModel();
                    if (model != null)
                    {
                        if (backToMain)
                        {
                            model.Caption = model.ApplicationName;
                            model.CaptionMargin = new System.Windows.Thickness(8, 0, 0, 0);
                            model.BackIconVisible = false;
                            model.NotificationIconVisible = false;
                        }
                        else
                        {
                            model.Caption = _caption;
                            model.CaptionMargin = new System.Windows.Thickness(34, 0, 0, 0);
                            model.BackIconVisible = true;
                            model.NotificationIconVisible = false;
                        }
                    }
                }
            }
            catch (Exception)
            {
                /* noop */
            }
        }
        #endregion

        #region Private static field

        /// <summary>
        /// Caption shown while a collection view is open; UpdateNotificationBarView(true) replaces
        /// it with the application name.
        /// </summary>
        private static string _caption = "Content Download Notification";
        #endregion
    }
}
