/*
 * Holds an optional episode number and the file size.
 */
using System;

namespace ElvaRia.Library.Api.Client.Models
{
    public class VideoMetadata
    {
        public int? EpisodeNumber { get; set; }

        public UInt64 FileSize { get; set; }
    }
}
