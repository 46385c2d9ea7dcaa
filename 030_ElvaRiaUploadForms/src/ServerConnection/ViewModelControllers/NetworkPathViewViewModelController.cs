/*
 * Creates one NetworkPathViewViewModel per NetworkPathModel, caches it, and keeps the two in step
 * in both directions. A create call returns the cached view model if there is one. Otherwise it
 * builds a text box inside an input wrapper with invalid and progress message views, adds a browse
 * button, and registers the result. Registering stores the view model and its text box in two
 * dictionaries keyed by the model, and subscribes to PropertyChanged on both the model and the
 * text box. Model changes to Path or NetworkPathStatus are pushed into the view model, and text
 * box edits are written back to the model's Path. Removing unsubscribes and drops both entries,
 * and the ServiceContainer chained to the parent provider is disposed with the controller.
 */
using System;
using System.ComponentModel.Design;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using ElvaRia.CvControls;
using ElvaRia.Upload.Forms.ServerConnection.Commands;
using ElvaRia.Upload.Forms.ServerConnection.Models;
using ElvaRia.Upload.Forms.ServerConnection.Resources;
using ElvaRia.Upload.Forms.ServerConnection.ViewModels;
using ElvaRia.Upload.Forms.ViewModels;

namespace ElvaRia.Upload.Forms.ServerConnection.ViewModelControllers
{
    partial class NetworkPathViewViewModelController : IViewModelController
    {
        /// <summary>
        /// Inputs for create, get and remove. Only NetworkPathModel is used as the lookup key. The
        /// other properties matter only when a new view model is built, so they are ignored if one
        /// already exists for the model.
        /// </summary>
        public class Parameter
        {
            #region Properties

            /// <summary>
            /// When true, the path text is editable and the browse button is shown. When false, the
            /// text is read-only and the button is collapsed.
            /// </summary>
            public bool LocalServer { get; set; }

            public string PathNameTitle { get; set; }

            public NetworkPathModel NetworkPathModel { get; set; }

            public ICommand BrowsePathCommand { get; set; }

            #endregion
        }
    }

    partial class NetworkPathViewViewModelController : IDisposable, IServiceProvider, IViewModelController
    {
        /// <summary>
        /// Set after the first disposal so that later Dispose calls do nothing.
        /// </summary>
        bool disposed;
        /// <summary>
        /// Resolves services for this controller and falls back to the parent provider passed to
        /// the constructor.
        /// </summary>
        ServiceContainer services;

        #region Implementation of IDisposable

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        #endregion

        #region Dispose pattern

        /// <summary>
        /// Runs at most once per instance. The container is disposed whether the call comes from
        /// Dispose or from the finalizer. Any exception it throws is swallowed, so the flag is
        /// still set.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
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

        #endregion

        #region Implementation of IServiceProvider

        /// <summary>
        /// Returns null only when no container exists. Otherwise the container answers, consulting
        /// its parent provider for types it does not hold itself.
        /// </summary>
        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
            {
                return services.GetService(serviceType);
            }
            else
            {
                return null;
            }
        }

        #endregion

        #region Implementation of IViewModelController

        /// <summary>
        /// Idempotent per model: a second call with the same NetworkPathModel returns the first
        /// view model unchanged, even if LocalServer, the title or the command differ.
        /// </summary>
        ViewModelBase IViewModelController.CreateViewModel(object parameter)
        {
            var para = parameter as Parameter;

            var viewModel = GetViewModel(para);

            if (viewModel == null)
            {
                viewModel = CreateViewModel(para);

                // Registration must follow creation, or the view model would never be found again
                // and would not react to model or text changes.
                Register(para, viewModel);
            }

            return viewModel;
        }

        /// <summary>
        /// Lookup only. Returns null when the model has not been registered.
        /// </summary>
        ViewModelBase IViewModelController.GetViewModel(object parameter)
        {
            var para = parameter as Parameter;

            return GetViewModel(para);
        }

        /// <summary>
        /// Removing a model that was never registered does nothing.
        /// </summary>
        void IViewModelController.RemoveViewModel(object parameter)
        {
            var para = parameter as Parameter;

            var viewModel = GetViewModel(para);

            if (viewModel != null)
            {
                Unregister(para, viewModel);
            }
        }

        #endregion
    }

    partial class NetworkPathViewViewModelController
    {
        #region General methods

        public NetworkPathViewViewModelController(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);

            viewModels = new System.Collections.Generic.Dictionary<NetworkPathModel, NetworkPathViewViewModel>();

            pathViewViewModels = new System.Collections.Generic.Dictionary<NetworkPathModel, TextBoxViewModel>();
        }

        ~NetworkPathViewViewModelController()
        {
            Dispose(false);
        }

        #endregion

        #region Customized methods

        #region Create view model

        /// <summary>
        /// Builds the view model without registering it. The placeholder and status messages are
        /// not set here; they are filled by UpdateAfterModelNetworkPathStatus when the model next
        /// raises a NetworkPathStatus change.
        /// </summary>
        NetworkPathViewViewModel CreateViewModel(Parameter para)
        {
            #region Parameters

            var localServer = para.LocalServer;
            var pathNameTitle = para.PathNameTitle;
            var networkPathModel = para.NetworkPathModel;
            // The whole path view starts disabled only for the Disabled status. Every other
            // status, including Unknown, starts enabled.
            var pathViewEnabled = networkPathModel.NetworkPathStatus != NetworkPathQueryingStatus.Disabled;
            var pathReadOnly = !localServer; // Specifies whether the path text control is read-only.
            var pathBrowseViewVisibility = localServer ? Visibility.Visible : Visibility.Collapsed; // Allow to be modified if the server is local server.
            var pathText = networkPathModel.Path;

            #endregion

            var pathViewViewModel = new InputWithValidationViewViewModel
                                    {
                                        ContentViewViewModel = new TextBoxViewModel
                                                               {
                                                                   ReadOnly = pathReadOnly,
                                                                   Text = pathText
                                                               },

                                        InvalidMessageViewViewModel = new MessageViewViewModel(),
                                        ProgressMessageViewViewModel = new MessageViewViewModel()
                                    };

            // The input wrapper itself is passed as the command parameter, so the browse command
            // receives the path input view model rather than the model.
            var pathBrowseViewViewModel = new ButtonViewModel
                                          {
                                              Command = para.BrowsePathCommand,
                                              CommandParameter = pathViewViewModel,
                                              Text = TextStrings.BrowseCommandText
                                          };

            var viewModel = new NetworkPathViewViewModel
                            {
                                PathBrowseViewViewModel = pathBrowseViewViewModel,
                                PathNameTitle = pathNameTitle,
                                PathViewEnabled = pathViewEnabled,
                                PathViewViewModel = pathViewViewModel,
                                PathBrowseViewVisibility = pathBrowseViewVisibility
                            };

            return viewModel;
        }

        #endregion

        #region Get view model

        /// <summary>
        /// Keyed by the model instance. A model that has not been registered yields null.
        /// </summary>
        NetworkPathViewViewModel GetViewModel(Parameter para)
        {
            var model = para.NetworkPathModel;

            if (viewModels.ContainsKey(model)) return viewModels[model];

            return null;
        }

        #endregion

        #region Register / unregister view model

        /// <summary>
        /// Dictionary.Add throws if the model is already present. CreateViewModel avoids this by
        /// calling Register only after GetViewModel returned null.
        /// </summary>
        void Register(Parameter para, NetworkPathViewViewModel viewModel)
        {
            var model = para.NetworkPathModel;

            // To update the status of the view model to reflect those of the corresponding model.
            viewModels.Add(model, viewModel);
            // From here on, Path and NetworkPathStatus changes on the model are routed through
            // model_PropertyChanged.
            model.PropertyChanged += model_PropertyChanged;

            // To update the path of the model to reflect that of the corresponding view model.
            var pathViewViewModel = viewModel.PathViewViewModel.ContentViewViewModel;
            pathViewViewModels.Add(model, pathViewViewModel);
            // From here on, Text edits in the box are routed through
            // PathViewViewModel_PropertyChanged back to the model.
            pathViewViewModel.PropertyChanged += PathViewViewModel_PropertyChanged;
        }

        /// <summary>
        /// Handlers are detached before the entries are removed, so a late event cannot look up a
        /// model that is already gone.
        /// </summary>
        void Unregister(Parameter para, NetworkPathViewViewModel viewModel)
        {
            var model = para.NetworkPathModel;

            // Update the status of the view model to reflect those of the corresponding model.
            model.PropertyChanged -= model_PropertyChanged;
            viewModels.Remove(model);

            // To update the path of the model to reflect that of the corresponding view model.
            var pathViewViewModel = viewModel.PathViewViewModel.ContentViewViewModel;
            pathViewViewModel.PropertyChanged -= PathViewViewModel_PropertyChanged;
            pathViewViewModels.Remove(model);
        }

        #endregion

        #region Update view model

        /// <summary>
        /// Maps the model's status to the enabled flag, placeholder, invalid state and the two
        /// messages, then runs status-driven actions. Statuses without a case, such as NotAllowed,
        /// keep the defaults below: enabled, no placeholder, no error, and no progress.
        /// </summary>
        void UpdateAfterModelNetworkPathStatus(NetworkPathModel model)
        {
            var viewModel = viewModels[model];

            var enabled = true;
            string holderText = null;

            var hasInvalidMessage = false;
            string invalidMessage = null;

            // Hidden keeps the message's layout space while it is invisible. Searching and
            // Validating switch to Collapsed instead, freeing that space for the progress message.
            var invalidMessageVisibility = Visibility.Hidden;

            string progressMessage = null;

            var progressMessageVisibility = Visibility.Collapsed;

            switch (model.NetworkPathStatus)
            {
                case NetworkPathQueryingStatus.Unknown :
                    holderText = NetworkPathText.UnknowPattern;
                    break;

                case NetworkPathQueryingStatus.Searching :
                    progressMessage = NetworkPathText.SearchingPattern;
                    progressMessageVisibility = Visibility.Visible;
                    invalidMessageVisibility = Visibility.Collapsed; // For clearing the previous error message (if any).
                    break;

                case NetworkPathQueryingStatus.Available :
                    holderText = NetworkPathText.AvailablePattern;
                    break;

                case NetworkPathQueryingStatus.NotAccessible :
                    hasInvalidMessage = true;
                    invalidMessage = NetworkPathText.NotAccessiblePattern;
                    invalidMessageVisibility = Visibility.Visible;
                    break;

                case NetworkPathQueryingStatus.NotFoundDirectory :
                    hasInvalidMessage = true;
                    invalidMessage = NetworkPathText.NotFoundDirectoryPattern;
                    invalidMessageVisibility = Visibility.Visible;
                    break;

                case NetworkPathQueryingStatus.NotFoundFile :
                    hasInvalidMessage = true;
                    invalidMessage = NetworkPathText.NotFoundFilePattern;
                    invalidMessageVisibility = Visibility.Visible;
                    break;

                case NetworkPathQueryingStatus.Disabled :
                    enabled = false;
                    holderText = NetworkPathText.DisabledPattern;
                    break;

                // Uses the plain error text when the model holds no exception, and otherwise
                // formats the exception message into the pattern.
                case NetworkPathQueryingStatus.ErrorOccurred :
                    hasInvalidMessage = true;
                    if (model.Error == null)
                    {
                        invalidMessage = NetworkPathText.ErrorOccurred;
                    }
                    else
                    {
                        invalidMessage = string.Format(NetworkPathText.ErrorOccurredPattern, model.Error.Message);
                    }
                    invalidMessageVisibility = Visibility.Visible;
                    break;

                case NetworkPathQueryingStatus.Found :
                    holderText = NetworkPathText.FoundPattern;
                    break;

                case NetworkPathQueryingStatus.Validating :
                    progressMessage = NetworkPathText.ValidatingPattern;
                    progressMessageVisibility = Visibility.Visible;
                    invalidMessageVisibility = Visibility.Collapsed; // For clearing the previous error message (if any).
                    break;
            }

            // All seven properties are written for every status, so leftovers from the previous
            // status are cleared. For example, NotAccessible followed by Available sets IsInvalid
            // back to false and the invalid message to null.
            viewModel.PathViewEnabled = enabled;
            viewModel.PathViewViewModel.ContentViewViewModel.IsInvalid = hasInvalidMessage;
            viewModel.PathViewViewModel.ContentViewViewModel.HolderText = holderText;
            viewModel.PathViewViewModel.InvalidMessageViewViewModel.Message = invalidMessage;
            viewModel.PathViewViewModel.InvalidMessageViewViewModel.MessageVisibility = invalidMessageVisibility;
            viewModel.PathViewViewModel.ProgressMessageViewViewModel.Message = progressMessage;
            viewModel.PathViewViewModel.ProgressMessageViewViewModel.MessageVisibility = progressMessageVisibility;

            // On a local server a missing directory is not only reported.
            // CreateNetworkShareCommand, resolved from services, is run with the model, but only
            // if CanExecute allows it.
            if (model.LocalServer)
            {
                var need = false;
                if (model.NetworkPathStatus == NetworkPathQueryingStatus.NotFoundDirectory)
                {
                    need = true;
                }

                if (need)
                {
                    var command = services.GetService<CreateNetworkShareCommand>();

                    if (command.CanExecute(model))
                    {
                        command.Execute(model);
                    }
                }
            }

            // On a remote server the binary directory and database file paths also update the
            // section description of the matching network access view. The local cache path does
            // not.
            if (!model.LocalServer)
            {
                if (model.NetworkPathType == NetworkPathTypes.BinaryDirPath ||
                    model.NetworkPathType == NetworkPathTypes.DatabaseFilePath)
                {
                    var networkAccessViewViewModelController = services.GetService<NetworkAccessViewViewModelController>();

                    var networkAccessModel = model.NetworkAccessModel;
                    // Uses GetViewModel rather than CreateViewModel, so it reads the network
                    // access view model already registered for this NetworkAccessModel.
                    var networkAccessViewViewModel = (NetworkAccessViewViewModel)((IViewModelController)networkAccessViewViewModelController).GetViewModel(new NetworkAccessViewViewModelController.Parameter
                                                                                                                                                   {
                                                                                                                                                       NetworkAccessModel = networkAccessModel
                                                                                                                                                   });

                    // NotAllowed selects the failure description, and every other status restores
                    // the normal remote server description.
                    if (model.NetworkPathStatus == NetworkPathQueryingStatus.NotAllowed)
                    {
                        networkAccessViewViewModel.NetworkPathSectionDescription = NetworkPathText.SectionDescriptionRemoteServerFailed;
                    }
                    else
                    {
                        networkAccessViewViewModel.NetworkPathSectionDescription = NetworkPathText.SectionDescriptionRemoteServer;
                    }
                }
            }
        }

        /// <summary>
        /// Copies the model's path into the text box. The resulting Text change reaches
        /// UpdateAfterViewModelText, where Path already equals the text, so Synchronized is left
        /// alone.
        /// </summary>
        void UpdateAfterModelPath(NetworkPathModel model)
        {
            var pathViewViewModel = pathViewViewModels[model];
            var path = model.Path;

            pathViewViewModel.Text = path;
        }

        void UpdateAfterViewModelText(TextBoxViewModel pathViewViewModel)
        {
            // Reverse lookup by a linear scan over the registered text boxes, comparing
            // references. It yields null when the box is not registered.
            var pathModel = pathViewViewModels.Where(p => p.Value == pathViewViewModel)
                                              .Select(p => p.Key)
                                              .FirstOrDefault();

            if (pathModel != null)
            {
                var text = pathViewViewModel.Text;

                // Synchronized is cleared only when the text really differs. For example, with
                // Path "a" and text "a" it stays as is, while text "b" clears it before Path
                // becomes "b".
                if (pathModel.Path != text)
                {
                    pathModel.Synchronized = false;
                }

                pathModel.Path = text;
            }
        }

        #endregion

        #endregion

        #region Models and view models

        /// <summary>
        /// Both dictionaries share the same keys. Register and Unregister add and remove an entry
        /// in each together.
        /// </summary>
        System.Collections.Generic.Dictionary<NetworkPathModel, NetworkPathViewViewModel> viewModels; // For view model lookup by a given model.
        System.Collections.Generic.Dictionary<NetworkPathModel, TextBoxViewModel> pathViewViewModels; // For lookup of a corresponding model by a given view model (for updating the model by the value of the view model).

        #endregion

        #region Model event handling

        /// <summary>
        /// Only Path and NetworkPathStatus changes are acted on. Every other property name is
        /// ignored.
        /// </summary>
        void model_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            var model = sender as NetworkPathModel;
            var propertyName = e.PropertyName;

            switch (propertyName)
            {
                case "Path" :
                    UpdateAfterModelPath(model);
                    break;

                case "NetworkPathStatus" :
                    UpdateAfterModelNetworkPathStatus(model);
                    break;
            }
        }

        #endregion

        #region View model event handling

        /// <summary>
        /// Only Text changes are forwarded to the model. Other text box properties, such as the
        /// IsInvalid and HolderText set by this controller, are ignored.
        /// </summary>
        void PathViewViewModel_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            var pathViewViewModel = sender as TextBoxViewModel;
            var propertyName = e.PropertyName;

            switch (propertyName)
            {
                case "Text" :
                    UpdateAfterViewModelText(pathViewViewModel);
                    break;
            }
        }

        #endregion
    }
}
