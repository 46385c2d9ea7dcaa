namespace ElvaRia.Library.DownloadService.Ui.Classic
{
    using System.Windows.Controls;
    using System.Windows.Input;
    using ElvaRia.ErrorDialogs;
    using ElvaRia.Library.DownloadService.Ui.Logic;
    using ElvaRia.Upload.Components;
    /// <summary>
    /// Interaction logic for NotificationMenuBarView.xaml
    /// </summary>
    public partial class NotificationMenuBarView : UserControl
    {
        public NotificationMenuBarView()
        {
            this.InitializeComponent();
            this.InitializeDataContext();
        }

        /// <summary>
        /// The bar shows the shared NotificationBarViewModel when the provider and its controller exist.
        /// </summary>
        private void InitializeDataContext()
        {
            if (UiServiceProvider.Services != null)
            {
                var controller = UiServiceProvider.Services.GetService<NotificationBarViewModelController>();
                if (controller != null)
                {
                    var viewModel = controller.GetViewModel();
                    if (viewModel != null)
                    {
                        this.DataContext = viewModel;
                    }
                }
            }
        }

        private void imgBack_MouseUp(object sender, MouseButtonEventArgs e)
        {
            if (UiActionCommands.BackToMainCommand.CanExecute(this.DataContext, imgBack))
            {
                UiActionCommands.BackToMainCommand.Execute(this.DataContext, imgBack);
            }
        }

        /// <summary>
        /// Shows the error that the bar's view model holds, as the service event classified it.
        /// </summary>
        private void imgError_MouseUp(object sender, MouseButtonEventArgs e)
        {
            NotificationBarViewModel model = this.DataContext as NotificationBarViewModel;
            if (model == null)
            {
                return;
            }

            new ErrorDialogForm(model.ErrorCode, model.ErrorTitle, model.ErrorMessage, model.TypeErrorDialogForm,
                model.URLKnowledgeBaseArticle, model.ApplicationName).ShowDialog();
        }
    }
}
