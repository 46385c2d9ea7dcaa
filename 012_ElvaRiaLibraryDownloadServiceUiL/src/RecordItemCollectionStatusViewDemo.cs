/*
 * A progress message view model whose constructor presets a fixed sample message, leaving Progress
 * at 0.
 */
namespace ElvaRia.Library.DownloadService.Ui.Logic
{
    public class RecordItemCollectionStatusViewDemo : ProgressMessageViewModel
    {
        public RecordItemCollectionStatusViewDemo()
            : base()
        {
            this.Message = "6 videos available for download";
        }
    }
}
