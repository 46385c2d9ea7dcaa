using System;
using System.ComponentModel.Design;
using System.Windows;
using ElvaRia.LocalCache.Manager.Commands;
using ElvaRia.LocalCache.Manager.Controllers;
using ElvaRia.LocalCache.Manager.Interfaces;
using ElvaRia.LocalCache.Manager.ModelControllers;
using ElvaRia.LocalCache.Manager.Models;
using ElvaRia.LocalCache.Manager.ViewModelControllers;
using ElvaRia.Upload.Components;
using MahApps.Metro.Controls;

namespace ElvaRia.LocalCache.Manager
{
    /// <summary>
    /// Start of the local-cache manager: services, the library tree, the main view model in a MetroWindow.
    /// </summary>
    static class Program
    {
        [STAThread]
        static void Main()
        {
            Logger.Log(null, "Local cache manager started", "Program.Main");
            try
            {
                BasicServiceProvider.InitializeServices(null);
                var services = BasicServiceProvider.Services;

                var root = (LibraryCategory)((IModelController)services.GetService<LibraryCategoryController>()).CreateModel(
                    new LibraryCategoryController.Parameter { Id = Constants.ROOT_CATEGORY_ID, ParentId = Constants.ROOT_CATEGORY_PARENT_ID, Title = "Library" });
                services.GetService<ILibraryDataManager>().LoadLibraryData(new LibraryDataManagerParameter { RootLibraryCategoryModel = root });

                var viewModel = ((IViewModelController)services.GetService<MainViewViewModelController>()).CreateViewModel(
                    new MainViewViewModelController.Parameter
                    {
                        Category = root,
                        ErrorMsg = new ErrorMessage(),
                        NotificationMsg = new NotificationMessage(),
                        DownloadSelectedVideosCommand = services.GetService<DownloadCommand>(),
                        CancelAllDownloadCommand = services.GetService<CancelDownloadCommand>()
                    });

                BasicServiceProvider.RootWindow = new MetroWindow { Title = "ElvaRia Local Cache Manager", DataContext = viewModel };
                new Application().Run(BasicServiceProvider.RootWindow);
            }
            finally
            {
                BasicServiceProvider.StopAllServices();
                Logger.CloseLoggers();
            }
        }
    }
}
