/*
 * Fills a record collection view model with 1024 sample items numbered from 1. The object
 * initializer runs after each demo item's constructor and overrides its series name, title and
 * description.
 */
namespace ElvaRia.Library.DownloadService.Ui.Logic
{
    public class RecordItemCollectionViewDemo : RecordItemCollectionViewModel
    {
        public RecordItemCollectionViewDemo()
            : base()
        {
            for (int i = 0, count = 1024; i < count; i++)
            {
                this.Items.Add(new RecordItemViewDemo()
                {
                    SeriesName = "Series " + (i + 1),
                    Title = "Title " + (i + 1),
                    Description = "This is test item " + (i + 1)
                });
            }
        }
    }
}
