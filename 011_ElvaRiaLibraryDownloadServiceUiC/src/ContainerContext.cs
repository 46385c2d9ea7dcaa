namespace ElvaRia.Library.DownloadService.Ui.Classic
{
    using System.Windows.Forms;

    /// <summary>
    /// The WinForms control that the download views are hosted in, and the margin they keep inside it.
    /// </summary>
    public class ContainerContext
    {
        public Control Container { get; set; }

        public Padding Margin { get; set; }
    }
}
