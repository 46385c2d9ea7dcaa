/*
 * Builds one main view model for each service Guid and caches it. Each main view model is made of
 * an error message view model, a notification message view model and a content view model that
 * holds four record lists. CreateViewModel, called through IViewModelController, returns the
 * cached instance for a Guid if there is one, and otherwise builds and registers a new one.
 * RemoveViewModel drops the cache entry and the content view model. The record-list controller,
 * the message displayer and the record list manager are looked up in a ServiceContainer chained to
 * the parent provider. Message changes on the models go to the displayer, and the content view
 * model's selected list type goes to the record list manager.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModels;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModelControllers
{
    internal class MainViewViewModelController : IDisposable, IServiceProvider, IViewModelController
    {
        #region Fields (3)

        private bool disposed = false;
        /// <summary>
        /// This is a child container. A service that it does not hold itself is looked up in
        /// parentProvider.
        /// </summary>
        private System.ComponentModel.Design.ServiceContainer services;
        /// <summary>
        /// Main view models, keyed by service Guid. The key is unique because Register is called
        /// only after GetViewModel finds no entry for the Guid.
        /// </summary>
        private Dictionary<Guid, MainViewViewModel> viewModels;

        #endregion Fields

        #region Constructors (2)

        public MainViewViewModelController(IServiceProvider parentProvider)
        {
            services = new System.ComponentModel.Design.ServiceContainer(parentProvider);
                      
            viewModels = new Dictionary<Guid, MainViewViewModel>();

        }

        ~MainViewViewModelController()
        {
            Dispose(false);
        }

        #endregion Constructors

        #region Classes (1)

        /// <summary>
        /// Input for the IViewModelController calls. ServiceGuid is the cache key. GetViewModel and
        /// RemoveViewModel read only ServiceGuid, and the other properties are used only when a
        /// view model is first built.
        /// </summary>
        public class Parameter
        {
            public Guid ServiceGuid { get; set; }
            public LibraryCategoryModel LibraryCategoryModel { get; set; }
            public ErrorMessageModel ErrorMessageModel { get; set; }
            public NotificationMessageModel NotificationMessageModel { get; set; }
            public System.Windows.Input.ICommand RemoveSelectedCommand { get; set; }
            public System.Windows.Input.ICommand CancelRemovalProcessCommand { get; set; }
        }

        #endregion Classes

        #region Methods (9)

        // Public Methods (2)

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Looks up services through the child container, so the parent provider's services can
        /// also be reached.
        /// </summary>
        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
            {
                return services.GetService(serviceType);
            }
            return null;
        }

        // Protected Methods (1)

        protected virtual void Dispose(bool disposing)
        {
            // A second Dispose does nothing. An exception from disposing the container is
            // swallowed, so disposed is still set to true.
            if (!disposed)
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

        // private Methods (6)

        private MainViewViewModel CreateDemoViewModel()
        {
            return new MainViewViewModelDesignTime();
        }

        /// <summary>
        /// Asks the record-list controller for four list view models that share the same category
        /// model, commands and Guid. They are added in the order All, Failed, Pending, Removed, and
        /// that order is the order of RecordListViewViewModels. The content view model is then
        /// stored under the Guid and watched for changes to its selected list type.
        /// </summary>
        private MainContentViewViewModel CreateMainContentViewViewModel(Parameter para)
        {
            Guid serviceGuid = para.ServiceGuid;
            LibraryCategoryModel libraryCategoryModel = para.LibraryCategoryModel;
            System.Windows.Input.ICommand RemoveSelectedCommand = para.RemoveSelectedCommand;
            System.Windows.Input.ICommand CancelRemovalProcessCommand = para.CancelRemovalProcessCommand;

            var mainContentViewViewModels = this.mainContentViewViewModels;
            var recordListViewViewModelController = services.GetService<RecordListViewViewModelController>();

            RecordListViewViewModel recordListViewViewModel = null;
            var viewModel = new MainContentViewViewModel();

            recordListViewViewModel = (RecordListViewViewModel)((IViewModelController)recordListViewViewModelController).CreateViewModel(new RecordListViewViewModelController.Parameter { CancelRemovalProcessCommand = CancelRemovalProcessCommand, LibraryCategoryModel = libraryCategoryModel, RecordListType = RecordListTypes.All, RemoveSelectedCommand = RemoveSelectedCommand, ServiceGuid = serviceGuid });
            viewModel.RecordListViewViewModels.Add(recordListViewViewModel);

          
            recordListViewViewModel = (RecordListViewViewModel)((IViewModelController)recordListViewViewModelController).CreateViewModel(new RecordListViewViewModelController.Parameter { CancelRemovalProcessCommand = CancelRemovalProcessCommand, LibraryCategoryModel = libraryCategoryModel, RecordListType = RecordListTypes.Failed, RemoveSelectedCommand = RemoveSelectedCommand, ServiceGuid = serviceGuid });
            viewModel.RecordListViewViewModels.Add(recordListViewViewModel);
            
            recordListViewViewModel = (RecordListViewViewModel)((IViewModelController)recordListViewViewModelController).CreateViewModel(new RecordListViewViewModelController.Parameter { CancelRemovalProcessCommand = CancelRemovalProcessCommand, LibraryCategoryModel = libraryCategoryModel, RecordListType = RecordListTypes.Pending, RemoveSelectedCommand = RemoveSelectedCommand, ServiceGuid = serviceGuid });
            viewModel.RecordListViewViewModels.Add(recordListViewViewModel);

            recordListViewViewModel = (RecordListViewViewModel)((IViewModelController)recordListViewViewModelController).CreateViewModel(new RecordListViewViewModelController.Parameter { CancelRemovalProcessCommand = CancelRemovalProcessCommand, LibraryCategoryModel = libraryCategoryModel, RecordListType = RecordListTypes.Removed, RemoveSelectedCommand = RemoveSelectedCommand, ServiceGuid = serviceGuid });

            viewModel.RecordListViewViewModels.Add(recordListViewViewModel);

            // Add throws if this Guid already has a content view model. Unregister removes the
            // entry, so the Guid can be built again after it is removed.
            mainContentViewViewModels.Add(serviceGuid, viewModel);
            viewModel.PropertyChanged += new System.ComponentModel.PropertyChangedEventHandler(viewModel_PropertyChanged);
            return viewModel;
        }

        /// <summary>
        /// The message view models are built first, then the content view model. A message model
        /// instance can back only one main view model: its entry is never removed from the message
        /// dictionaries, so passing the same instance again makes the Add in the create method
        /// throw.
        /// </summary>
        private MainViewViewModel CreateViewModel(Parameter para)
        {
            Guid serviceGuid = para.ServiceGuid;
            ErrorMessageModel errorMessageModel = para.ErrorMessageModel;
            NotificationMessageModel notificationMessageModel = para.NotificationMessageModel;
            LibraryCategoryModel libraryCategoryModel = para.LibraryCategoryModel;
            var errorMessageViewViewModel = CreateErrorMessageViewViewModel(errorMessageModel);
            var notificationViewViewModel = CreateNotificationMessageViewViewModel(notificationMessageModel);
            var mainContentViewViewModel = CreateMainContentViewViewModel(para);
            var viewModel = new MainViewViewModel
            {
                ErrorMessageViewViewModel = errorMessageViewViewModel,
                MainContentViewViewModel = mainContentViewViewModel,
                NotificationViewViewModel = notificationViewViewModel
            };
            return viewModel;

        }

        /// <summary>
        /// Returns null when no view model is cached for the Guid.
        /// </summary>
        private MainViewViewModel GetViewModel(Parameter para)
        {
            Guid serviceGuid = para.ServiceGuid;
            if (viewModels.ContainsKey(serviceGuid))
            {
                return viewModels[serviceGuid];
            }
            return null;
        }

        private void Register(Parameter para, MainViewViewModel viewModel)
        {
            Guid serviceGuid = para.ServiceGuid;
            viewModels.Add(serviceGuid, viewModel);
        }

        private void Unregister(Parameter para)
        {
            Guid serviceGuid = para.ServiceGuid;
            // An unknown Guid is ignored. This cache entry and the content view model for the Guid
            // are removed. The message view models stay in their own dictionaries.
            if (viewModels.ContainsKey(serviceGuid))
            {
                var viewModel = viewModels[serviceGuid];
                viewModels.Remove(serviceGuid);
                MainContentViewViewModel contentViewModel;
                if (mainContentViewViewModels.TryGetValue(serviceGuid, out contentViewModel))
                {
                    // The handler is detached before the entry is dropped, so changes to the old
                    // content view model no longer reach the record list manager.
                    contentViewModel.PropertyChanged -= viewModel_PropertyChanged;
                    mainContentViewViewModels.Remove(serviceGuid);
                }
            }
        }

        #endregion Methods

        #region IViewModelController Members

        /// <summary>
        /// This is a get-or-create. The first call with Guid G builds the view model and registers
        /// it. A later call with G returns that same instance and ignores the models and commands
        /// in the new Parameter.
        /// </summary>
        ViewModelBase IViewModelController.CreateViewModel(object parameter)
        {
            // A parameter that is not a Parameter makes this cast throw InvalidCastException. A
            // null parameter gets through the cast and then fails when ServiceGuid is read.
            var para = (Parameter)parameter;
            var viewModel = GetViewModel(para);
            if (viewModel == null)
            {
                viewModel = CreateViewModel(para);
                Register(para, viewModel);
            }
            return viewModel;
        }

        ViewModelBase IViewModelController.GetViewModel(object parameter)
        {
            var para = (Parameter)parameter;
            return GetViewModel(para);
        }

        void IViewModelController.RemoveViewModel(object parameter)
        {
            var para = (Parameter)parameter;
            // If the Guid is unknown, nothing is removed.
            if (GetViewModel(para) != null)
            {
                Unregister(para);
            }
        }

        #endregion

        #region IServiceProvider Members

        #region Fields (1)

        /// <summary>
        /// Content view models, keyed by service Guid. CreateMainContentViewViewModel fills this
        /// dictionary and Unregister empties it. It is separate from viewModels.
        /// </summary>
        private Dictionary<Guid, MainContentViewViewModel> mainContentViewViewModels = new Dictionary<Guid, MainContentViewViewModel>();

        #endregion Fields

        #endregion

        #region work

        #region Fields (2)

       /// <summary>
       /// Message view models keyed by their model instance. The PropertyChanged handlers use the
       /// sender to find the view model here.
       /// </summary>
       private Dictionary<NotificationMessageModel, MessageViewViewModel> notificationMessageViewViewModels = new Dictionary<NotificationMessageModel, MessageViewViewModel>();
        private Dictionary<ErrorMessageModel, MessageViewViewModel> errorMessageViewViewModels = new Dictionary<ErrorMessageModel, MessageViewViewModel>();

        #endregion Fields

        #region Methods (8)

        // private Methods (8)

        private MessageViewViewModel CreateErrorMessageViewViewModel(ErrorMessageModel model)
        {
            var errorMessageViewViewModels = this.errorMessageViewViewModels;
            var viewModelDisplayer = services.GetService<MessageViewViewModelDisplayer>();
            // The view model starts collapsed. It must be registered with the displayer before a
            // message is shown, because DisplayMessage ignores view models that were never
            // registered.
            var viewModel = new MessageViewViewModel { MessageVisibility = Visibility.Collapsed };
            viewModelDisplayer.Register(viewModel);
            errorMessageViewViewModels.Add(model, viewModel);
            // From here on, every change of Message on the model is shown through the displayer.
            model.PropertyChanged += new System.ComponentModel.PropertyChangedEventHandler(errorMessageModel_PropertyChanged);
            return viewModel;
        }

        private MessageViewViewModel CreateNotificationMessageViewViewModel(NotificationMessageModel model)
        {
            var notificationMessageViewViewModels = this.notificationMessageViewViewModels;
            var viewModelDisplayer = services.GetService<MessageViewViewModelDisplayer>();
            var viewModel = new MessageViewViewModel { MessageVisibility = Visibility.Collapsed };
            viewModelDisplayer.Register(viewModel);
            notificationMessageViewViewModels.Add(model, viewModel);
            model.PropertyChanged += new System.ComponentModel.PropertyChangedEventHandler(notificationMessageModel_PropertyChanged);
            return viewModel;
        }
        
        private void errorMessageModel_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            var model = (ErrorMessageModel)sender;
            switch (e.PropertyName)
            {
                // Only changes to Message are acted on, and other property names are ignored. The
                // notification handler below works the same way.
                case "Message":
                    UpdateErrorMessageViewViewModelAfterMessage(model);
                    break;

            }
        }

        private void notificationMessageModel_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            var model = (NotificationMessageModel)sender;
            switch (e.PropertyName)
            {
                case "Message":
                    UpdateNotificationMessageViewViewModelAfterMessage(model);
                    break;

            }
        }

        private void UpdateErrorMessageViewViewModelAfterMessage(ErrorMessageModel model)
        {
            // The indexer throws KeyNotFoundException for a model that never went through
            // CreateErrorMessageViewViewModel.
            var viewModel = errorMessageViewViewModels[model];
            var message = model.Message;
            var viewModelDisplayer = services.GetService<MessageViewViewModelDisplayer>();
            viewModelDisplayer.DisplayMessage(viewModel, message);
        }

        private void UpdateNotificationMessageViewViewModelAfterMessage(NotificationMessageModel model)
        {
            var viewModel = notificationMessageViewViewModels[model];
            var message = model.Message;
            var viewModelDisplayer = services.GetService<MessageViewViewModelDisplayer>();
            viewModelDisplayer.DisplayMessage(viewModel, message);
        }

        private void viewModel_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            var viewModel = (MainContentViewViewModel)sender;
            switch (e.PropertyName)
            {
                // Only a change of the selected list type is passed on.
                case "SelectedRecordListType":
                    UpdateAfterViewModelSelectedRecordListType(viewModel);
                    break;
            }
        }

        private void UpdateAfterViewModelSelectedRecordListType(MainContentViewViewModel viewModel)
        {
            // With RecordListManagerController as the manager, this raises RecordListSelected only
            // when the type really changes.
            services.GetService<IRecordListManager>().SelectedRecordListType = viewModel.SelectedRecordListType;
        }

        #endregion Methods

        #endregion
    }
}
