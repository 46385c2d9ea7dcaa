/*
 * Models a master video and two richer forms of it. MasterVideo adds descriptive fields and linked
 * objects (rating, series, channel, thumbnail, organisations, and paginated audiences and tags) to
 * media objects. MasterVideoAsset adds chapters, resources, a country code and IsMaster, and its
 * copy constructor fills these fields from a MasterVideo. MasterWorkspaceVideoAsset does the same
 * and also records a workspace id and a category name.
 */
using ElvaRia.Library.Api.Client.Models.WebPlayerApi;
using System;
using System.Collections.Generic;

namespace ElvaRia.Library.Api.Client.Models
{
    public class MasterVideo : BaseMediaObject
    {
        #region Properties

        public override string Name { get; set; }
        public long Duration { get; set; }

        public string Description { get; set; }

        public string TrackingCode { get; set; }

        public DateTime? DateBroadcast { get; set; }

        public short? ProductionYear { get; set; }

        public VideoOrigin Origin { get; set; }

        public VideoMetadata Metadata { get; set; }

        public override DateTime DateCreated { get; set; }

        /// <summary>
        /// Hides the byte Status from BaseGraphObject; a MasterVideo reference reads this
        /// CurationStatus.
        /// </summary>
        public CurationStatus Status { get; set; }
        
        public VideoRating Rating { get; set; }

        public VideoSeries Series { get; set; }

        public MediaChannel Channel { get; set; }

        public ThumbnailImage Thumbnail { get; set; }

        public Organisation Producer { get; set; }

        public Organisation Distributor { get; set; }

        public Organisation Publisher { get; set; }

        public PaginatedAudience Audiences { get; set; }

        public PaginatedTag Tags { get; set; }

                #endregion Properties

    }

    public class MasterVideoAsset : MasterVideo {
        #region Constructors

        /// <summary>
        /// Leaves IsMaster false and every added list null.
        /// </summary>
        public MasterVideoAsset()
        {
        }

        /// <summary>
        /// Copies by assignment, so linked objects such as Metadata, Thumbnail, Audiences and Tags
        /// are shared with baseAsset, not cloned. A null baseAsset throws NullReferenceException on
        /// the first read. Chapters, Resources and CountryCode are not touched and stay null.
        /// </summary>
        public MasterVideoAsset(MasterVideo baseAsset)
        {
            IsMaster = true;
            Publisher = baseAsset.Publisher;
            Name = baseAsset.Name;
            Duration = baseAsset.Duration;
            Description = baseAsset.Description;
            TrackingCode = baseAsset.TrackingCode;
            DateBroadcast = baseAsset.DateBroadcast;
            ProductionYear = baseAsset.ProductionYear;
            Origin = baseAsset.Origin;
            Metadata = baseAsset.Metadata;
            DateCreated = baseAsset.DateCreated;
            // Resolves to the CurationStatus member on both sides; the inherited byte Status keeps
            // its default.
            Status = baseAsset.Status;
            this.Rating = baseAsset.Rating;
            Series = baseAsset.Series;
            Channel = baseAsset.Channel;
            Thumbnail = baseAsset.Thumbnail;
            Producer = baseAsset.Producer;
            Distributor = baseAsset.Distributor;
            Audiences = baseAsset.Audiences;
            Tags = baseAsset.Tags;
            DateModified = baseAsset.DateModified;
            DateDeleted = baseAsset.DateDeleted;
            Type = baseAsset.Type;
            Id = baseAsset.Id;
            Deleted = baseAsset.Deleted;
            TypeId = baseAsset.TypeId;
        }
        #endregion Constructors

        #region Properties

        public List<WPChapter> Chapters { get; set; }

        public List<Resource> Resources { get; set; }

        public string CountryCode { get; set; }

        /// <summary>
        /// True for assets built from a MasterVideo and false for those from the parameterless
        /// constructors.
        /// </summary>
        public bool IsMaster { get; set; }
        #endregion Properties
    }

    public class MasterWorkspaceVideoAsset : MasterVideoAsset
    {
        #region Constructors

        public MasterWorkspaceVideoAsset()
        {
        }

        /// <summary>
        /// Runs the empty base constructor rather than the copying one, so it sets each field
        /// itself; as above, the copied values share references with baseAsset.
        /// </summary>
        public MasterWorkspaceVideoAsset(MasterVideo baseAsset)
        {
            IsMaster = true;
            Name = baseAsset.Name;
            Duration = baseAsset.Duration;
            Description = baseAsset.Description;
            TrackingCode = baseAsset.TrackingCode;
            DateBroadcast = baseAsset.DateBroadcast;
            ProductionYear = baseAsset.ProductionYear;
            Origin = baseAsset.Origin;
            Metadata = baseAsset.Metadata;
            DateCreated = baseAsset.DateCreated;
            Status = baseAsset.Status;
            this.Rating = baseAsset.Rating;
            Series = baseAsset.Series;
            Channel = baseAsset.Channel;
            Thumbnail = baseAsset.Thumbnail;
            Producer = baseAsset.Producer;
            Distributor = baseAsset.Distributor;
            Audiences = baseAsset.Audiences;
            Tags = baseAsset.Tags;
            DateModified = baseAsset.DateModified;
            DateDeleted = baseAsset.DateDeleted;
            Type = baseAsset.Type;
            Id = baseAsset.Id;
            Deleted = baseAsset.Deleted;
            TypeId = baseAsset.TypeId;
            // Takes the id as decimal text, so Id 42 gives WorkspaceId "42".
            WorkspaceId = baseAsset.Id.ToString();
        }
        #endregion Constructors

        #region Properties

        public string WorkspaceId { get; set; }
        /// <summary>
        /// CategoryName is left null by both constructors.
        /// </summary>
        public string CategoryName { get; set; }
        #endregion Properties
    }
}
