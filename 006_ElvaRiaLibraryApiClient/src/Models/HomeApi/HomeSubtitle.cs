/*
 * Describes one subtitle file by Guid checksum, language and extension, tied to a chapter checksum
 * and a CrmId.
 */
using System;

namespace ElvaRia.Library.Api.Client.Models.HomeApi
{
  public class HomeSubtitle
  {
    public Guid Checksum { get; set; }

    public string Language { get; set; }

    public string Extension { get; set; }

    public string TrackingCode { get; set; }

    public Guid ChapterChecksum { get; set; }

    public int CrmId { get; set; }
  }
}
