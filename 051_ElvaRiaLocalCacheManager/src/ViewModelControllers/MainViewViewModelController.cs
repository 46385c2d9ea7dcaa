/*
 * Builds the main-view view model from a Parameter. The result holds an error-message view model,
 * a notification-message view model, and the library content view model created by
 * LibraryContentViewModelController from the parameter's category and download and cancel
 * commands. Each message view model is registered with the MessageViewModelDisplayer and mapped to
 * its message model. When a model's Message changes, the matching view model is looked up and the
 * displayer shows the new text.
 */
using System;
using System.Collections.Generic;
using ElvaRia.LocalCache.Manager.Interfaces;
using System.ComponentModel.Design;
using ElvaRia.LocalCache.Manager.Commands;
using ElvaRia.LocalCache.Manager.ViewModels;
using ElvaRia.LocalCache.Manager.Models;
using System.ComponentModel;
using System.Windows;
using System.Windows.Input;
using ElvaRia.Upload.Components;

using Object = System.Object;
using Action = System.Action;
using Nullable = System.Nullable;
using ElvaRia.LocalCache.Manager.ModelControllers;

namespace ElvaRia.LocalCache.Manager.ViewModelControllers
{
  internal class MainViewViewModelController : IDisposable, IServiceProvider, IViewModelController
  {
    #region Constructors

    public MainViewViewModelController(IServiceProvider parentProvider)
    {
      services = new ServiceContainer(parentProvider);
      _notificationMessageViewModels = new Dictionary<NotificationMessage, MessageViewModel>();
      _errorMessageViewModels = new Dictionary<ErrorMessage, MessageViewModel>();
    }

    #endregion

    #region Destructors

    ~MainViewViewModelController()
    {
      Dispose(false);
    }

    #endregion
    #region IDisposable Members

    public void Dispose()
    {
      Dispose(true);
      GC.SuppressFinalize(this);
    }

    #endregion

    #region Protected Methods

    protected virtual void Dispose(bool disposing)
    {
      if (!disposed)
      {
        try
        {
          services.Dispose();
        }
        catch { }
        disposed = true;
      }
    }

    #endregion
    #region IServiceProvider Members

    object IServiceProvider.GetService(Type serviceType)
    {
      if (services != null)
      {
        return services.GetService(serviceType);
      }

      return null;
    }

    #endregion

    #region Private/Protected/Internal Fields

    private bool disposed = false;
    private ServiceContainer services = null;

    private MainViewViewModel _mainViewViewModel = null;
    /// <summary>
    /// Message models are the keys, and each maps to the view model that shows its text.
    /// </summary>
    private Dictionary<NotificationMessage, MessageViewModel> _notificationMessageViewModels = null;
    private Dictionary<ErrorMessage, MessageViewModel> _errorMessageViewModels = null;

    #endregion

    #region Public Methods

    #region IViewModelController Members

    /// <summary>
    /// Each call builds a new main view model and replaces the stored one. Passing a message model
    /// already used in an earlier call makes Dictionary.Add throw ArgumentException.
    /// </summary>
    ViewModelBase IViewModelController.CreateViewModel(object parameter)
    {
      Parameter para = (Parameter)parameter;

      _mainViewViewModel = CreateViewModel(para);
      return _mainViewViewModel;
    }

    /// <summary>
    /// Ignores the parameter and returns the last created view model, or null before any creation.
    /// </summary>
    ViewModelBase IViewModelController.GetViewModel(object parameter)
    {
      return _mainViewViewModel;
    }

    /// <summary>
    /// Does nothing; the main view model is never removed through this interface.
    /// </summary>
    void IViewModelController.RemoveViewModel(object parameter)
    {
      return;
    }

    #endregion

    #endregion

    #region Private/Protected/Internal Methods

    private MainViewViewModel CreateViewModel(Parameter para)
    {
      MainViewViewModel mainViewModel = new MainViewViewModel()
      {
        ErrorMessageViewModel = CreateErrorMessageViewModel(para.ErrorMsg),
        MainLibraryContentViewModel = CreateLibraryContentViewModel(para),
        NotificationViewModel = CreateNotificationMessageViewModel(para.NotificationMsg),
      };

      return mainViewModel;
    }

    private LibraryContentViewModel CreateLibraryContentViewModel(Parameter para)
    {
      LibraryContentViewModelController.Parameter p = new LibraryContentViewModelController.Parameter()
      {
        CancelCommand = para.CancelAllDownloadCommand,
        Category = para.Category,
        DownloadCommand = para.DownloadSelectedVideosCommand,
      };

      // The controller's result is cast to LibraryContentViewModel, which throws
      // InvalidCastException for any other type.
      return (LibraryContentViewModel)((IViewModelController)services.GetService<LibraryContentViewModelController>()).CreateViewModel(p);
    }

    private MessageViewModel CreateNotificationMessageViewModel(NotificationMessage model)
    {
      // Starts hidden; the displayer makes it visible once text arrives.
      MessageViewModel viewModel = new MessageViewModel()
      {
        MessageVisibility = Visibility.Collapsed,
      };
      services.GetService<MessageViewModelDisplayer>().Register(viewModel);

      _notificationMessageViewModels.Add(model, viewModel);
      // The handler is attached after the dictionary entry exists, so its lookup always finds the
      // view model.
      model.PropertyChanged += new PropertyChangedEventHandler(NotificationMessage_PropertyChanged);

      return viewModel;
    }

    private void NotificationMessageViewModelHandler_MessageChanged(NotificationMessage model)
    {
      services.GetService<MessageViewModelDisplayer>().DisplayMessage(_notificationMessageViewModels[model], model.Message);
    }

    /// <summary>
    /// Only "Message" changes trigger a display; other properties are ignored.
    /// </summary>
    private void NotificationMessage_PropertyChanged(object sender, PropertyChangedEventArgs e)
    {
      NotificationMessage source = (NotificationMessage)sender;

      switch (e.PropertyName)
      {
        case "Message":
          {
            NotificationMessageViewModelHandler_MessageChanged(source);
            break;
          }
        default:
          {
            break;
          }
      }
    }

    private MessageViewModel CreateErrorMessageViewModel(ErrorMessage model)
    {
      MessageViewModel viewModel = new MessageViewModel()
      {
        MessageVisibility = Visibility.Collapsed,
      };
      services.GetService<MessageViewModelDisplayer>().Register(viewModel);

      _errorMessageViewModels.Add(model, viewModel);
      model.PropertyChanged += new PropertyChangedEventHandler(ErrorMessage_PropertyChanged);

      return viewModel;
    }

    private void ErrorMessageViewModelHandler_MessageChanged(ErrorMessage model)
    {
      services.GetService<MessageViewModelDisplayer>().DisplayMessage(_errorMessageViewModels[model], model.Message);
    }

    private void ErrorMessage_PropertyChanged(object sender, PropertyChangedEventArgs e)
    {
      ErrorMessage source = (ErrorMessage)sender;

      switch (e.PropertyName)
      {
        case "Message":
          {
            ErrorMessageViewModelHandler_MessageChanged(source);
            break;
          }
        default:
          {
            break;
          }
      }
    }

    #endregion

    #region Nested Classes

    /// <summary>
    /// Carries everything needed to build the main view: the category for the library content, both
    /// message models, and the download and cancel commands.
    /// </summary>
    public class Parameter
    {
      public LibraryCategory Category { get; set; }

      public ErrorMessage ErrorMsg { get; set; }

      public NotificationMessage NotificationMsg { get; set; }

      public ICommand DownloadSelectedVideosCommand { get; set; }

      public ICommand CancelAllDownloadCommand { get; set; }
    }

    #endregion
  }
}
