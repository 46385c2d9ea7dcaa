/*
 * An image media object with a URL; ThumbnailImage has the same shape under its own type.
 */
using System;

namespace ElvaRia.Library.Api.Client.Models
{
  public class Image : BaseMediaObject
  {
    #region Constructors

    public Image()
    {
      // Name starts empty, not null.
      Name = string.Empty;
    }
    #endregion Constructors

    #region Properties

    public string Url { get; set; }

    public override DateTime DateCreated { get; set; }
    #endregion Properties

  }

    public class ThumbnailImage : Image
    {
    }
}
