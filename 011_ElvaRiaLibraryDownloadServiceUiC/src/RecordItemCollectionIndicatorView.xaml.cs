/*
 * Code-behind for a control whose grid sends a mouse press to the shared indicator command, with
 * the data context as parameter and the notification label as target.
 */
namespace ElvaRia.Library.DownloadService.Ui.Classic
{
    using System.Windows.Controls;
    using System.Windows.Input;
    using ElvaRia.Library.DownloadService.Ui.Logic;
    /// <summary>
    /// Interaction logic for RecordItemCollectionIndicatorView.xaml
    /// </summary>
    public partial class RecordItemCollectionIndicatorView : UserControl
    {
        public RecordItemCollectionIndicatorView()
        {
            InitializeComponent();
        }

        /// <summary>
        /// The command runs only if CanExecute agrees for the same parameter and target.
        /// </summary>
        private void Grid_MouseDown(object sender, MouseButtonEventArgs e)
        {
            if (UiActionCommands.IndicatorCommand.CanExecute(this.DataContext, lblNotificationIndicator))
            {
                UiActionCommands.IndicatorCommand.Execute(this.DataContext, lblNotificationIndicator);
            }
        }
    }
}
