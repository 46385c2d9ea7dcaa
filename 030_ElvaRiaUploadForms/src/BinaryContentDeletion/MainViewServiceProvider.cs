/*
 * Builds the service container for the binary content deletion main view and wires its parts
 * together in a fixed order. The displayers, the deletion process monitor and the data model
 * controller are registered first, then the model controllers and then the commands. The main
 * model is created from modelId only after all of those are in the container. Next come the
 * view-model controllers, after which the main view model is built from that model and added as a
 * target of both the message and the error message displayers. The filled container, chained to
 * parentProvider, is returned.
 */
using System;
using System.ComponentModel.Design;
using ElvaRia.Upload.Components;

namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
    static class MainViewServiceProvider
    {
        /// <summary>
        /// Create service directory
        /// </summary>
        public static ServiceContainer CreateServices(IServiceProvider parentProvider, string modelId)
        {
            // Every service below receives this container rather than parentProvider, so each can
            // look up its siblings and still fall back to the parent for anything not registered
            // here.
            ServiceContainer services = new ServiceContainer(parentProvider);

            // initialize services

            // UI services
            MessageDisplayer msgDisplayer = new MessageDisplayer(services);
            // Registered with no targets yet; the view model is added as its target at the end.
            services.AddService(typeof(IDisplayer), msgDisplayer);


            // Error Message Displayer
            ErrorMessageDisplayer errorMsgDisplayer = new ErrorMessageDisplayer(services);
            services.AddService(typeof(IErrorMessageDisplayer), errorMsgDisplayer);

            // Monitor
            DeletionProcessMonitor monitor = new DeletionProcessMonitor(services);
            services.AddService(typeof(IProcessMonitor), monitor);

            // Content (view data) Refresh Controller
            LibraryDataModelController refreshController = new LibraryDataModelController(services);
            // This one LibraryDataModelController instance is registered as IDataModelController
            // and also handed to the refresh command and to the main view and record list
            // view-model controllers below.
            services.AddService(typeof(IDataModelController), refreshController);

            // Models and their controllers
            MainModelController mainModelController = new MainModelController(services);
            services.AddService(typeof(MainModelController), mainModelController);
            // Registered under its own type and under IModelController, so both lookups return the
            // same instance.
            services.AddService(typeof(IModelController), mainModelController);
            // Here only the main model controller and the record model controller are given the
            // monitor.
            mainModelController.RegisterProcessMonitor(monitor);

            CategoryModelController categoryModelController = new CategoryModelController(services);
            services.AddService(typeof(CategoryModelController), categoryModelController);

            RecordModelController recordModelController = new RecordModelController(services);
            services.AddService(typeof(RecordModelController), recordModelController);
            recordModelController.RegisterProcessMonitor(monitor);

            ChapterModelController chapterModelController = new ChapterModelController(services);
            services.AddService(typeof(ChapterModelController), chapterModelController);

            FileStatusModelController fileStatusModelController = new FileStatusModelController(services);
            services.AddService(typeof(FileStatusModelController), fileStatusModelController);

            // Commands
            RefreshRecordListsCommand refreshRecordListsCommand = new RefreshRecordListsCommand(services);
            services.AddService(typeof(RefreshRecordListsCommand), refreshRecordListsCommand);
            refreshRecordListsCommand.RegisteryDataModelController(refreshController);

            CloseCommand closeCommand = new CloseCommand(services);
            services.AddService(typeof(CloseCommand), closeCommand);

            RequestDeleteSingleRecordCommand requestDelSigRecCommand = new RequestDeleteSingleRecordCommand(services);
            services.AddService(typeof(RequestDeleteSingleRecordCommand), requestDelSigRecCommand);

            RetryFailedRecordsCommand retryFailedRecordCommand = new RetryFailedRecordsCommand(services);
            services.AddService(typeof(RetryFailedRecordsCommand), retryFailedRecordCommand);

            // Start Initial models
            ModelBase model = ((IModelController)mainModelController).CreateModel(modelId);

            // ViewModels and their controllers
            MainViewViewModelController mainViewViewModelController = new MainViewViewModelController(services);
            services.AddService(typeof(MainViewViewModelController), mainViewViewModelController);
            // Like the main model controller, this instance is reachable by its own type and by
            // IViewModelController.
            services.AddService(typeof(IViewModelController), mainViewViewModelController);
            mainViewViewModelController.RegisteryDataModelController(refreshController);

            RecordListViewViewModelController recordListViewViewModelController = new RecordListViewViewModelController(services);
            services.AddService(typeof(RecordListViewViewModelController), recordListViewViewModelController);
            recordListViewViewModelController.RegisteryDataModelController(refreshController);

            CategoryViewViewModelController categoryViewViewModelController = new CategoryViewViewModelController(services);
            services.AddService(typeof(CategoryViewViewModelController), categoryViewViewModelController);

            RecordViewViewModelController recordViewViewModelController = new RecordViewViewModelController(services);
            services.AddService(typeof(RecordViewViewModelController), recordViewViewModelController);

            ChapterViewViewModelController chapterViewViewModelController = new ChapterViewViewModelController(services);
            services.AddService(typeof(ChapterViewViewModelController), chapterViewViewModelController);

            FileStatusViewViewModelController fileStatusViewViewModelController = new FileStatusViewViewModelController(services);
            services.AddService(typeof(FileStatusViewViewModelController), fileStatusViewViewModelController);

            // build up the view models
            ViewModelBase viewModel = ((IViewModelController)mainViewViewModelController).CreateViewModel(model);

            // register view and error message displayer to the displayer service
            msgDisplayer.AddDisplayer((IDisplayer)viewModel);
            // The cast above and this one need the built view model to implement IDisplayer and
            // IErrorMessageDisplayer; otherwise an InvalidCastException ends the build and no
            // container is returned.
            errorMsgDisplayer.AddDisplayer((IErrorMessageDisplayer)viewModel);

            // Nothing here disposes the container; it is returned with every service registered
            // above.
            return services;
        }
    }
}
