/*
 * Holds the common fields of a video record together with its list of chapters; Video builds on
 * it.
 */
using System.Collections.Generic;

namespace ElvaRia.Library.Api.Client
{
    public class BaseVideo
    {
        #region Public Properties

        public BaseVideo()
        {
            // Chapters starts empty, not null, so callers can add to it at once.
            Chapters = new List<Chapter>();
        }

        public string Id { get; set; }

        public string Title { get; set; }

        public string CheckSum { get; set; }

        public string CustomerId { get; set; }

        public string TrackingCode { get; set; }

        public List<Chapter> Chapters { get; set; }

        public string AlternativeServer { get; set; }

        #endregion Public Properties
    }
}
