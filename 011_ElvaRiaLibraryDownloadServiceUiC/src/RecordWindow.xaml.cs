/*
 * A window that passes itself to UiServiceProvider.BindProcessCommands after its XAML content has
 * been built.
 */
namespace ElvaRia.Library.DownloadService.Ui.Classic
{
    using System.Windows;
    using ElvaRia.Library.DownloadService.Ui.Logic;
    /// <summary>
    /// Interaction logic for RecordWindow.xaml
    /// </summary>
    public partial class RecordWindow : Window
    {
        public RecordWindow()
        {
            this.InitializeComponent();
            InitializeCommandBindings();
        }

        private void InitializeCommandBindings()
        {
            UiServiceProvider.BindProcessCommands(this);
        }
    }
}
