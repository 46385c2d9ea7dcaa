/*
 * A view that gets its view model from a controller in the shared service provider when it is
 * constructed, after its XAML content has been built.
 */
namespace ElvaRia.Library.DownloadService.Ui.Classic
{
    using System.Windows.Controls;
    using ElvaRia.Library.DownloadService.Ui.Logic;
    using ElvaRia.Upload.Components;
    /// <summary>
    /// Interaction logic for RecordItemCollectionStatusView.xaml
    /// </summary>
    public partial class RecordItemCollectionStatusView : UserControl
    {
        public RecordItemCollectionStatusView()
        {
            this.InitializeComponent();
            this.InitializeDataContext();
        }

        /// <summary>
        /// Each step of the lookup is checked for null. If the provider, the controller or its view
        /// model is missing, DataContext is left unset and the control keeps whatever value it
        /// inherits from its parent.
        /// </summary>
        private void InitializeDataContext()
        {
            if (UiServiceProvider.Services != null)
            {
                var controller = UiServiceProvider.Services.GetService<RecordItemCollectionStatusViewModelController>();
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
        
    }
}
