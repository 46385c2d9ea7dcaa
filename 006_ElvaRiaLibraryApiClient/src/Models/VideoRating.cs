/*
 * A rating held as a media object with a code, a numeric value and a description.
 */
namespace ElvaRia.Library.Api.Client.Models
{
    public class VideoRating : BaseMediaObject {
        #region Properties

        public string Code { get; set; }
        public int Value { get; set; }
        public string Description { get; set; }

        #endregion Properties

    }
}
