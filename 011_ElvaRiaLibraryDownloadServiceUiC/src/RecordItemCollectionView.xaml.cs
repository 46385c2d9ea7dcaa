/*
 * A list view that gets its view model from a controller in the shared service provider when it is
 * constructed, and keeps the Tab key from moving focus inside its list box.
 */
namespace ElvaRia.Library.DownloadService.Ui.Classic
{
    using System.Windows.Controls;
    using System.Windows.Input;
    using ElvaRia.Library.DownloadService.Ui.Logic;
    using ElvaRia.Upload.Components;
    /// <summary>
    /// Interaction logic for RecordItemCollectionView.xaml
    /// </summary>
    public partial class RecordItemCollectionView : UserControl
    {
        public RecordItemCollectionView()
        {
            this.InitializeComponent();
            this.InitializeDataContext();
        }

        /// <summary>
        /// DataContext is set only when the provider, the controller and the view model are all
        /// non-null. Otherwise the inherited value stays.
        /// </summary>
        private void InitializeDataContext()
        {
            if (UiServiceProvider.Services != null)
            {
                var controller = UiServiceProvider.Services.GetService<RecordItemCollectionViewModelController>();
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

        /// <summary>
        /// Marking the tunnelling preview event as handled stops Tab, with or without Shift, from
        /// reaching the list box, so Tab does not move focus between its items.
        /// </summary>
        private void ListBox_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Tab)
            {
                e.Handled = true;
            }
        }
    }
}
