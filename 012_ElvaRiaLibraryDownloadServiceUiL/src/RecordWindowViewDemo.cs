/*
 * Adds nothing to RecordWindowViewModel; its constructor only calls the base one.
 */
namespace ElvaRia.Library.DownloadService.Ui.Logic
{
    public class RecordWindowViewDemo : RecordWindowViewModel
    {
        public RecordWindowViewDemo()
            : base()
        {
        }
    }
}
