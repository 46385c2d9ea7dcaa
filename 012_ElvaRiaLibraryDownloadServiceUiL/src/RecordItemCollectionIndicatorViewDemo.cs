/*
 * Sets one indicator view model to fixed sample values when built: count 100, shown, media store.
 */
namespace ElvaRia.Library.DownloadService.Ui.Logic
{
    public class RecordItemCollectionIndicatorViewDemo : RecordItemCollectionIndicatorViewModel
    {
        public RecordItemCollectionIndicatorViewDemo()
        {
            ShowNumber = true;
            Number = 100;
            Option = RecordItemCollectionIndicatorOptions.MediaStore;
        }
    }
}
