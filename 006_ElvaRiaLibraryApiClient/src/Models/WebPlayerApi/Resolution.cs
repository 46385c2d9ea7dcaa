/*
 * Groups the web player's five renditions of a chapter, each held as a nested Resolution with its
 * URL, display name and availability flag. The underscored property names are kept, with
 * code-analysis warning CA1720 suppressed on each.
 */
using System.Diagnostics.CodeAnalysis;

namespace ElvaRia.Library.Api.Client.Models.WebPlayerApi
    {

    /// <summary>
    /// All five properties start null, so readers must handle a null Resolution as well as one
    /// whose Available is false.
    /// </summary>
    public class WPResolutions
    {
        #region Types

        /// <summary>
        /// Nested, so code outside this class names it WPResolutions.Resolution.
        /// </summary>
        public sealed class Resolution
        {
            #region Public Properties

            /// <summary>
            /// A plain string that is not parsed or validated here.
            /// </summary>
            public string Url { get; set; }

            /// <summary>
            /// A free-text label carried alongside the URL.
            /// </summary>
            public string Name { get; set; }

            /// <summary>
            /// Set independently of Url; nothing here checks that an available rendition has a URL.
            /// </summary>
            public bool Available { get; set; }

            #endregion
        }

        #endregion

        #region Public Properties

        /// <summary>
        /// Gets or sets the _240p.
        /// </summary>
        [SuppressMessage("Microsoft.Naming", "CA1720:IdentifiersShouldNotContainTypeNames", MessageId = "240", Justification = "Reason for this warning is that it is stating that identifiers should not have type names in them.")]
        public Resolution _240p { get; set; }

        /// <summary>
        /// Gets or sets the _360p.
        /// </summary>
        [SuppressMessage("Microsoft.Naming", "CA1720:IdentifiersShouldNotContainTypeNames", MessageId = "360", Justification = "Reason for this warning is that it is stating that identifiers should not have type names in them.")]
        public Resolution _360p { get; set; }

        /// <summary>
        /// Gets or sets the _480p.
        /// </summary>
        [SuppressMessage("Microsoft.Naming", "CA1720:IdentifiersShouldNotContainTypeNames", MessageId = "480", Justification = "Reason for this warning is that it is stating that identifiers should not have type names in them.")]
        public Resolution _480p { get; set; }

        /// <summary>
        /// Gets or sets the _720p.
        /// </summary>
        [SuppressMessage("Microsoft.Naming", "CA1720:IdentifiersShouldNotContainTypeNames", MessageId = "720", Justification = "Reason for this warning is that it is stating that identifiers should not have type names in them.")]
        public Resolution _720p { get; set; }

        /// <summary>
        /// Gets or sets the _1080p.
        /// </summary>
        [SuppressMessage("Microsoft.Naming", "CA1720:IdentifiersShouldNotContainTypeNames", MessageId = "1080", Justification = "Reason for this warning is that it is stating that identifiers should not have type names in them.")]
        public Resolution _1080p { get; set; }

        #endregion
    }
}
