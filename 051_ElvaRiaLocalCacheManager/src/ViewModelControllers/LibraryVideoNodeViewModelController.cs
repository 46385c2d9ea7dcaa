/*
 * Creates and caches one video-node view model per video id and keeps it in step with its
 * LibraryVideo model in both directions. Register hooks the model's and the view model's
 * PropertyChanged events. A model "Selected" change flows into the view model's IsChecked.
 * IsChecked, IsCheckable and IsVisible changes on the view model flow back to the model and up to
 * the parent category node. Download requests find the cached view model by id and hand it to the
 * VideoDownloadManager taken from the service container.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.ComponentModel;
using ElvaRia.LocalCache.Manager.ViewModels;
using ElvaRia.LocalCache.Manager.Interfaces;
using System.ComponentModel.Design;
using System.Windows;

using Nullable = System.Nullable;
using ElvaRia.LocalCache.Manager.Models;
using Action = System.Action;
using Object = System.Object;
using ElvaRia.LocalCache.Manager.Commands;
using ElvaRia.Upload.Components;
using ElvaRia.LocalCache.Manager.ModelControllers;
using ElvaRia.LocalCache.Manager.Controllers;

namespace ElvaRia.LocalCache.Manager.ViewModelControllers
{
  public class LibraryVideoNodeViewModelController : IDisposable, IServiceProvider, IViewModelController
  {
    #region Constructors

    public LibraryVideoNodeViewModelController(IServiceProvider parentProvider)
    {
      // Services not added to this container are looked up through parentProvider.
      services = new ServiceContainer(parentProvider);
      _videoNodeViewModels = new Dictionary<int, LibraryVideoNodeViewModel>();
      _registeredVideos = new HashSet<LibraryVideo>();
    }

    #endregion

    #region Destructors

    ~LibraryVideoNodeViewModelController()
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

    /// <summary>
    /// Runs at most once, also from the finalizer. An exception from disposing the container is
    /// swallowed, so the flag is still set.
    /// </summary>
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
    /// <summary>
    /// Keyed by LibraryVideo.Id, with one view model per id.
    /// </summary>
    private Dictionary<int, LibraryVideoNodeViewModel> _videoNodeViewModels = null;
    /// <summary>
    /// Records which model instances already carry VideoModel_PropertyChanged, so that handler is
    /// attached at most once per instance.
    /// </summary>
    private HashSet<LibraryVideo> _registeredVideos = null;

    #endregion

    #region Public Methods

    #region IViewModelController Members

    /// <summary>
    /// Get-or-create: returns the cached view model for the video's id, otherwise builds and
    /// registers a new one. The parameter must be a Parameter, or the cast throws
    /// InvalidCastException.
    /// </summary>
    ViewModelBase IViewModelController.CreateViewModel(object parameter)
    {
      Parameter para = (Parameter)parameter;

      LibraryVideoNodeViewModel vnViewModel = GetViewModel(para);
      if (vnViewModel == null)
      {
        vnViewModel = CreateViewModel(para);
        Register(para, vnViewModel);
      }

      return vnViewModel;
    }

    ViewModelBase IViewModelController.GetViewModel(object parameter)
    {
      Parameter para = (Parameter)parameter;

      return GetViewModel(para);
    }

    /// <summary>
    /// Removing a video whose id has no cached view model does nothing.
    /// </summary>
    void IViewModelController.RemoveViewModel(object parameter)
    {
      Parameter para = (Parameter)parameter;

      if (GetViewModel(para) != null)
      {
        Unregister(para);
      }
    }

    #endregion

    /// <summary>
    /// Throws KeyNotFoundException if no view model was created for videoId. The retry flag is
    /// passed through unchanged.
    /// </summary>
    public void AddToDownloadQueue(int videoId, bool retry)
    {
      services.GetService<VideoDownloadManager>().AddNewDownloadJob(_videoNodeViewModels[videoId], retry);
    }

    public void CancelDownloadJob(int videoId)
    {
      services.GetService<VideoDownloadManager>().CancelJob(_videoNodeViewModels[videoId]);
    }

    #endregion

    #region Private/Protected Methods

    private LibraryVideoNodeViewModel CreateViewModel(Parameter para)
    {
      LibraryVideo model = para.Video;
      ILibraryTreeNodeDisplayController controller = services.GetService<ILibraryTreeNodeDisplayController>();
      // A null answer leaves the node uncheckable (IsCheckable false), while the null itself is
      // what picks the checkbox visibility.
      bool? isCheckable = controller.IsCheckable(model);

      LibraryVideoNodeViewModel viewModel = new LibraryVideoNodeViewModel()
      {
        CheckboxVisibility = TextUtil.GetCheckboxVisibility(isCheckable),
        ErrorMessage = string.Empty,

        IsCheckable = (isCheckable.HasValue ? isCheckable.Value : false),
        IsChecked = false,

        IsEnabled = controller.IsEnabled(model),
        IsVideo = model.IsVideoObject,
        IsExpanded = false,
        IsVisible = controller.IsVisible(model),
        LibraryTreeNodeBaseData = model,
        Message = TextUtil.GetMessage(model),
        Progress = 0,
        ProgressVisibility = Visibility.Collapsed,
        Title = model.Title,
        CurrentState = JobState.None,

        ParentController = this,
      };


      viewModel.SortingTag = viewModel.GetSortingTag();
      return viewModel;
    }

    private LibraryVideoNodeViewModel GetViewModel(Parameter para)
    {
      LibraryVideo model = para.Video;
      int modelId = model.Id;

      if (_videoNodeViewModels.ContainsKey(modelId))
      {
        return _videoNodeViewModels[modelId];
      }
      else
      {
        return null;
      }
    }

    private void Register(Parameter para, LibraryVideoNodeViewModel vnViewModel)
    {
      LibraryVideo video = para.Video;
      int videoId = video.Id;
      // Dictionary.Add throws ArgumentException on a duplicate id. The create path avoids this by
      // checking GetViewModel first.
      _videoNodeViewModels.Add(videoId, vnViewModel);

      if (!_registeredVideos.Contains(video))
      {
        _registeredVideos.Add(video);
        video.PropertyChanged += new PropertyChangedEventHandler(VideoModel_PropertyChanged);
      }

      vnViewModel.PropertyChanged += new PropertyChangedEventHandler(VideoNodeViewModel_PropertyChanged);
    }

    private void Unregister(Parameter para)
    {
      LibraryVideo video = para.Video;
      int videoId = video.Id;
      // Removing with a new delegate works because delegate equality compares the target and the
      // method.
      _videoNodeViewModels[videoId].PropertyChanged -= new PropertyChangedEventHandler(VideoNodeViewModel_PropertyChanged);

      if (_registeredVideos.Contains(video))
      {
        video.PropertyChanged -= new PropertyChangedEventHandler(VideoModel_PropertyChanged);
        _registeredVideos.Remove(video);
      }

      _videoNodeViewModels.Remove(videoId);
    }

    /// <summary>
    /// Model to view model: only nodes that are visible, enabled and checkable mirror Selected;
    /// other nodes keep their IsChecked. After a change the parent category recomputes its checked
    /// state.
    /// </summary>
    private void UpdateAfterModelSelected(LibraryVideo model)
    {
      int modelId = model.Id;
      if (!_videoNodeViewModels.ContainsKey(modelId)) { return; }

      LibraryVideoNodeViewModel vnViewModel = _videoNodeViewModels[modelId];
      if (!vnViewModel.IsVisible) { return; }
      if (!vnViewModel.IsEnabled) { return; }
      if (!vnViewModel.IsCheckable) { return; }

      // If setting IsChecked raises VideoNodeViewModel_PropertyChanged, the write back to the
      // model is skipped because Selected already equals it, so the round trip ends.
      if (vnViewModel.IsChecked != model.Selected)
      {
        vnViewModel.IsChecked = model.Selected;
        services.GetService<LibraryCategoryNodeViewModelController>().RefreshCategoryNodeIsCheckedState(model.ParentId);
      }
    }

    private void VideoModel_PropertyChanged(object sender, PropertyChangedEventArgs e)
    {
      LibraryVideo source = (LibraryVideo)sender;

      switch (e.PropertyName)
      {
        case "Selected":
          {
            UpdateAfterModelSelected(source);
            break;
          }
        default:
          {
            break;
          }
      }
    }

    /// <summary>
    /// View model to model: Selected is written only when it differs. The model's resulting event
    /// then finds both sides equal and stops.
    /// </summary>
    private void UpdateAfterViewModelIsChecked(LibraryVideoNodeViewModel vnViewModel)
    {
      LibraryVideo model = (LibraryVideo)vnViewModel.LibraryTreeNodeBaseData;

      if (model.Selected != vnViewModel.IsChecked)
      {
        model.Selected = vnViewModel.IsChecked;
        services.GetService<LibraryCategoryNodeViewModelController>().RefreshCategoryNodeIsCheckedState(model.ParentId);
      }
    }

    /// <summary>
    /// IsCheckable is a bool converted to bool? here, so the null case of GetCheckboxVisibility is
    /// never reached from this path.
    /// </summary>
    private void VideoNodeViewModelHandler_IsCheckableChanged(LibraryVideoNodeViewModel vnViewModel)
    {
      bool? isCheckable = vnViewModel.IsCheckable;
      vnViewModel.CheckboxVisibility = TextUtil.GetCheckboxVisibility(isCheckable);

      int parentId = ((LibraryVideo)vnViewModel.LibraryTreeNodeBaseData).ParentId;
      services.GetService<LibraryCategoryNodeViewModelController>().RefreshCategoryNodeIsCheckableState(parentId);
    }

    /// <summary>
    /// The parent category's visibility follows its children. One visible child makes it visible;
    /// it is hidden only when no child is visible.
    /// </summary>
    private void VideoNodeViewModelHandler_IsVisibleChanged(LibraryVideoNodeViewModel vnViewModel)
    {
      LibraryCategoryController cateController = services.GetService<LibraryCategoryController>();
      IViewModelController cnController = services.GetService<LibraryCategoryNodeViewModelController>();

      int parentId = ((LibraryVideo)vnViewModel.LibraryTreeNodeBaseData).ParentId;
      // The parent category model and its view model must already exist for these lookups to give
      // a usable node.
      LibraryCategory category = (LibraryCategory)((IModelController)cateController).GetModel(new LibraryCategoryController.Parameter() { Id = parentId });
      LibraryCategoryNodeViewModel cnViewModel = (LibraryCategoryNodeViewModel)cnController.GetViewModel(new LibraryCategoryNodeViewModelController.Parameter() { Category = category });

      if (vnViewModel.IsVisible)
      {
        if (!cnViewModel.IsVisible)
        {
          cnViewModel.IsVisible = true;
        }
      }
      else
      {
        if (cnViewModel.IsVisible)
        {
          // The flag stays true only if no child is visible, and only then is the category hidden.
          // For example, with children [hidden, visible] the flag becomes false and the category
          // stays visible.
          bool isVisible = true;
          foreach (LibraryTreeNodeViewModel m in cnViewModel.LibraryTreeNodeViewModels)
          {
            if (m.IsVisible)
            {
              isVisible = false;
              break;
            }
          }
          if (isVisible)
          {
            cnViewModel.IsVisible = false;
          }
        }
      }
    }

    /// <summary>
    /// After a check change, refreshes the node's text and icons. The message is rebuilt only for
    /// videos not yet downloaded, the error is cleared, cancel and retry are hidden, and the
    /// download icon is recomputed.
    /// </summary>
    private void UpdateVideoNodeState(LibraryVideoNodeViewModel vnViewModel)
    {
      LibraryVideo model = (LibraryVideo)vnViewModel.LibraryTreeNodeBaseData;

      if (!model.Downloaded)
      {
        vnViewModel.Message = TextUtil.GetMessage(model);
      }

      vnViewModel.ErrorMessage = string.Empty;

      vnViewModel.CancelIconVisibility = Visibility.Collapsed;
      vnViewModel.RetryVisibility = Visibility.Collapsed;
      vnViewModel.DownloadIconVisibility = TextUtil.GetDownloadIconVisibility(model);;
    }

    private void VideoNodeViewModel_PropertyChanged(object sender, PropertyChangedEventArgs e)
    {
      LibraryVideoNodeViewModel source = (LibraryVideoNodeViewModel)sender;

      switch (e.PropertyName)
      {
        case "IsChecked":
          {
            // The guard skips the model write while this node is already updating.
            // UpdateVideoNodeState still runs even when the guard returned early.
            source.UpdateIsChecked(UpdateAfterViewModelIsChecked);
            UpdateVideoNodeState(source);
            break;
          }
        case "IsCheckable":
          {
            VideoNodeViewModelHandler_IsCheckableChanged(source);
            break;
          }
        case "IsVisible":
          {
            VideoNodeViewModelHandler_IsVisibleChanged(source);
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
    /// Passed as object through IViewModelController; only Video is read, and its Id is the cache
    /// key.
    /// </summary>
    public class Parameter
    {
      public LibraryVideo Video { get; set; }
    }

    #endregion
  }
}
