/*
 * Describes one released build: identifier, checksum, version string, release date, channel and
 * download URL.
 */
using System;

namespace ElvaRia.LocalCache.Common.Updater.Models
{
    public class VersionBuild
    {
        public uint Id { get; set; }
        public string Checksum { get; set; }
        public string Version { get; set; }
        public DateTime DateReleased { get; set; }
        public string Channel { get; set; }
        public string FileUrl { get; set; }
    }
}
