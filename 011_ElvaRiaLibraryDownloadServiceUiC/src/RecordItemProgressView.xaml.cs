/*
 * A progress-state control that sends mouse releases on its images and labels to process commands.
 * Each command gets the data context as parameter and the clicked element as target.
 */
namespace ElvaRia.Library.DownloadService.Ui.Classic
{
    using System.Windows.Controls;
    using System.Windows.Input;
    using ElvaRia.Library.DownloadService.Ui.Logic;
    /// <summary>
    /// Interaction logic for RecordItemProgressView.xaml
    /// </summary>
    public partial class RecordItemProgressView : UserControl
    {
        public RecordItemProgressView()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Calls Execute directly, as do the ignore and details handlers. Of these handlers, only
        /// cancel asks CanExecute first.
        /// </summary>
        private void imgAddRecord_MouseUp(object sender, MouseButtonEventArgs e)
        {
            ProcessCommands.DownloadRecord.Execute(this.DataContext, imgAddRecord);
        }

        private void imgIgnoreRecord_MouseUp(object sender, MouseButtonEventArgs e)
        {
            ProcessCommands.IgnoreRecord.Execute(this.DataContext, imgIgnoreRecord);
        }

        private void lblMoreDetails_MouseUp(object sender, MouseButtonEventArgs e)
        {
            ProcessCommands.MoreDetails.Execute(this.DataContext, lblMoreDetails);
        }

        /// <summary>
        /// Cancel runs only when CanExecute agrees for this data context and label.
        /// </summary>
        private void lblCancelDownload_MouseUp(object sender, MouseButtonEventArgs e)
        {
            if (ProcessCommands.CancelDownload.CanExecute(this.DataContext, lblCancelDownload))
            {
                ProcessCommands.CancelDownload.Execute(this.DataContext, lblCancelDownload);
            }
        }
    }
}
