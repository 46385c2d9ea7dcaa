/*
 * The web player's view of a video, keeping rating and thumbnail as small objects and producer,
 * distributor, series and year as plain strings.
 */
using System;
using System.Collections.Generic;

namespace ElvaRia.Library.Api.Client.Models.WebPlayerApi
{
  /// <summary>
  /// WPVideo
  /// </summary>
  public class WPVideo
  {
    #region Public Properties

    /// <summary>
    /// A Guid here, where BaseVideo uses a string Id.
    /// </summary>
    public Guid Id { get; set; }

    public string Title { get; set; }

    public string Checksum { get; set; }

    public string CustomerId { get; set; }

    public string TrackingCode { get; set; }

    public WPRating Rating { get; set; }

    public string Description { get; set; }

    public string ProductionYear { get; set; }

    public string Distributor { get; set; }

    public string ItemCode { get; set; }

    public WPThumbnail WebPlayerThumbnail { get; set; }

    public string Source { get; set; }

    public string Producer { get; set; }

    public string SeriesName { get; set; }

    public string AlternativeServer { get; set; }

    public long Duration { get; set; }

    /// <summary>
    /// No constructor fills this, so it is null until set, unlike BaseVideo.Chapters.
    /// </summary>
    public List<WPChapter> Chapters { get; set; }

    #endregion Public Properties
  }
}
