/*
 * A record control whose preview icon runs the video preview command on mouse release. The command
 * gets the data context as parameter and the preview image as target, and runs only when
 * CanExecute agrees.
 */
namespace ElvaRia.Library.DownloadService.Ui.Classic
{
    using System.Windows.Controls;
    using System.Windows.Input;
    using ElvaRia.Library.DownloadService.Ui.Logic;
    /// <summary>
    /// Interaction logic for RecordItemView.xaml
    /// </summary>
    public partial class RecordItemView : UserControl
    {
        public RecordItemView()
        {
            this.InitializeComponent();
        }

        private void previewIcon_MouseUp(object sender, MouseButtonEventArgs e)
        {
            if (ProcessCommands.PreviewVideo.CanExecute(this.DataContext, imgPreviewVideo))
            {
                ProcessCommands.PreviewVideo.Execute(this.DataContext, imgPreviewVideo);
            }
        }
    }
}
