/*
 * Fills a collection view model with four fixed media-store indicator items when it is built; each
 * item's own constructor sets defaults first, and the object initializer then overwrites them.
 */
namespace ElvaRia.Library.DownloadService.Ui.Logic
{
    public class RecordItemCollectionIndicatorCollectionViewDemo : RecordItemCollectionIndicatorCollectionViewModel
    {
        public RecordItemCollectionIndicatorCollectionViewDemo()
        {
            // Number 0 with ShowNumber false is the hidden-count case; the other three show counts
            // of one, two and three digits.
            Items.Add(new RecordItemCollectionIndicatorViewDemo { Number = 0, Option = RecordItemCollectionIndicatorOptions.MediaStore, ShowNumber = false });
            Items.Add(new RecordItemCollectionIndicatorViewDemo { Number = 1, Option = RecordItemCollectionIndicatorOptions.MediaStore, ShowNumber = true });
            Items.Add(new RecordItemCollectionIndicatorViewDemo { Number = 11, Option = RecordItemCollectionIndicatorOptions.MediaStore, ShowNumber = true });
            Items.Add(new RecordItemCollectionIndicatorViewDemo { Number = 111, Option = RecordItemCollectionIndicatorOptions.MediaStore, ShowNumber = true });
        }
    }
}
