/*
 * A rating with id, code and country code; each new instance starts with the defaults its
 * constructor sets.
 */
namespace ElvaRia.Library.Api.Client
{
    public class Rating
    {
        #region Constructors

        public Rating()
        {
            RatingId = 7;
            RatingCode = "Unrated";
            CountryCode = "AUS";
        }

        #endregion

        #region Public Properties

        public short RatingId { get; set; }

        public string RatingCode { get; set; }

        public string CountryCode { get; set; }

        #endregion
    }
}
