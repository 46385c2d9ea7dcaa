/*
 * A record item view model whose constructor fills the series name, title, description and message
 * with fixed sample text and sets Progress to 62. The base constructor runs first, so its defaults
 * stay in place.
 */
using System;

namespace ElvaRia.Library.DownloadService.Ui.Logic
{
    public class RecordItemViewDemo : RecordItemViewModel
    {
        public RecordItemViewDemo()
            : base()
        {
            this.SeriesName = "demo series name";
            this.Title = "demo title";
            this.Description = "demo description text. demo description text. demo description text. demo description text. demo description text. demo description text. demo description text. demo description text. ";
            this.Progress = 62;
            this.Message = "Downloading record...";
        }
    }
}
