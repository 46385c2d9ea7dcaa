/*
 * A flat form of a master video: text fields and metadata, with categories, series and channel
 * held as plain numbers instead of the objects MasterVideo uses.
 */
using System;
using System.Collections.Generic;

namespace ElvaRia.Library.Api.Client.Models
{
    public class LSMasterVideo {
        #region Constructors

        #endregion Constructors

        #region Properties
        public string Name { get; set; }

        public ulong Rating { get; set; }

        public string Description { get; set; }

        public string TrackingCode { get; set; }

        public VideoMetadata Metadata { get; set; }

        public IEnumerable<UInt64> Categories { get; set; }

        public Int64 Duration { get; set; }

        /// <summary>
        /// Null when unset, as are Channel, ProductionYear and DateBroadcast.
        /// </summary>
        public UInt64? Series { get; set; }

        public UInt64? Channel { get; set; }

        public Int16? ProductionYear { get; set; }

        public DateTime? DateBroadcast { get; set; }
        #endregion Properties

    }
}
