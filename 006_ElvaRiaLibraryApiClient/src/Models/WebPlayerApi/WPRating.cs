/*
 * A web player rating held as a numeric id, a code and a country code, with no defaults.
 */
namespace ElvaRia.Library.Api.Client.Models.WebPlayerApi
{
    public class WPRating
    {
        #region Public Properties

        public short RatingId { get; set; }

        public string RatingCode { get; set; }

        public string CountryCode { get; set; }

        #endregion
    }
}
