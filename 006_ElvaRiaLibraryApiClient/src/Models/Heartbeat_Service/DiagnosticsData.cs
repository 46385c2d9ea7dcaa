/*
 * A heartbeat snapshot: version, data path with its free and total space, last and next sync
 * times, server IP and file counts.
 */
using System;

namespace ElvaRia.Library.Api.Client.Models.Heartbeat_Service
{
  public class DiagnosticsData
  {
    public int CrmId { get; set; }

    public string CurrentVersion { get; set; } 

    public string DataPath { get; set; }

    /// <summary>
    /// Nullable, so an unknown figure stays distinct from zero.
    /// </summary>
    public ulong? DataPathFreeSpaceMB { get; set; }

    public ulong? DataPathTotalSpaceMB { get; set; }

    public DateTime? LastSyncDate { get; set; }

    public DateTime? NextSyncDate { get; set; }

    public string ServerIP { get; set; } 

    public uint? TotalFiles { get; set; }

    public uint? TotalVideoFiles { get; set; }

    public uint? TotalAudioFiles { get; set; }

    public uint? TotalImageFiles { get; set; }
  }
}
