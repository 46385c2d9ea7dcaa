/*
 * Extends BaseVideo with rating, category, description, year as text and series name.
 */
namespace ElvaRia.Library.Api.Client
{
    public class Video : BaseVideo
    {
        #region ctor

        public Video()
        {
            // Rating and Category start as default objects, so neither is null on a new Video.
            Rating = new Rating();
            Category = new Category();
        }

        #endregion

        #region Public Properties

        public Rating Rating { get; set; } 
        
        public Category Category { get; set; }

        public string Description { get; set; }

        public string ProductionYear { get; set; }

        public string SeriesName { get; set; }

        #endregion Public Properties
    }
}
