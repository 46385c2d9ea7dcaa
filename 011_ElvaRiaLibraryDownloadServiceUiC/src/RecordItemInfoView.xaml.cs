/*
 * A detail control whose images run the download and ignore commands, and whose comment icon shows
 * a popup while the pointer is over it. Each command gets the data context as parameter and the
 * clicked image as target, and runs only when CanExecute agrees.
 */
namespace ElvaRia.Library.DownloadService.Ui.Classic
{
    using System.Windows.Controls;
    using System.Windows.Input;
    using ElvaRia.Library.DownloadService.Ui.Logic;
    /// <summary>
    /// Interaction logic for RecordItemInfoView.xaml
    /// </summary>
    public partial class RecordItemInfoView : UserControl
    {
        public RecordItemInfoView()
        {
            this.InitializeComponent();
        }

        private void imgAddRecord_MouseUp(object sender, MouseButtonEventArgs e)
        {
            if (ProcessCommands.DownloadRecord.CanExecute(this.DataContext, imgAddRecord))
            {
                ProcessCommands.DownloadRecord.Execute(this.DataContext, imgAddRecord);
            }
        }

        private void imgIgnoreRecord_MouseUp(object sender, MouseButtonEventArgs e)
        {
            if (ProcessCommands.IgnoreRecord.CanExecute(this.DataContext, imgIgnoreRecord))
            {
                ProcessCommands.IgnoreRecord.Execute(this.DataContext, imgIgnoreRecord);
            }
        }

        /// <summary>
        /// StaysOpen is set to true so the popup stays up even after a click elsewhere while the
        /// pointer rests on the icon.
        /// </summary>
        private void imgComment_MouseEnter(object sender, MouseEventArgs e)
        {
            commentPopup.StaysOpen = true;
            commentPopup.IsOpen = true;
        }

        /// <summary>
        /// Clears StaysOpen and closes the popup, ending the hover display that mouse enter
        /// started.
        /// </summary>
        private void imgComment_MouseLeave(object sender, MouseEventArgs e)
        {
            commentPopup.StaysOpen = false;
            commentPopup.IsOpen = false;
        }
    }
}
