/*
 * Declares eleven asynchronous calls toward the server. Eight of them return Task<bool>, while
 * GetBuild, GetDownloadLinks and SendDeviceUpdateStatus return typed results. The calls that
 * report download status, download progress, device update status and invalidation results also
 * take an expireOn time.
 */
using System;
using System.Net;
using System.Threading.Tasks;

using ElvaRia.LocalCache.Common.Updater.Models;
using ElvaRia.LocalCache.Sockets.Models.Download;
using ElvaRia.LocalCache.Sockets.Models.Enums;
using ElvaRia.LocalCache.Sockets.Models.Responses;

namespace ElvaRia.LocalCache.Sockets.Abstractions
{
    public interface IServerMessageSender
    {
        Task<bool>                      SendAuth();
        Task<bool>                      SendPing();
        Task<bool>                      SendStatistics(string       jsonReport);
        Task<bool>                      SendDisconnection();
        /// <summary>
        /// Both ports are ushort, so each must fit in 0 to 65535.
        /// </summary>
        Task<bool>                      SendLocalIp(IPAddress       ip, ushort         httpPort, ushort httpsPort);
        Task<VersionBuild>              GetBuild(string             versionLabel);
        Task<bool>                      SendDownloadStatus(ulong    downloadId, DownloadStatus status, DateTimeOffset expireOn);
        /// <summary>
        /// The progress value is a plain int, and the signature sets no range on it.
        /// </summary>
        Task<bool>                      SendDownloadProgress(ulong  downloadId, int            progress, DateTimeOffset expireOn);
        Task<DownloadUrlResponse>       GetDownloadLinks(ulong      downloadId);
        Task<DeviceUpdateStatusResultResponse> SendDeviceUpdateStatus(DeviceUpdateStatus    updateStatus, DateTimeOffset expireOn);
        Task<bool>                      SendInvalidateResult(string file,                 InvalidateResult result,     DateTimeOffset expireOn);
    }
}
