/*
 * Uploads chapter subtitle files to the home API and keeps a local record of what has been sent.
 * GetSubtitlePendingVideos picks videos with at least one subtitle chapter that lacks a stored
 * SubtitleSyncMetadata entry. Upload reads a tracking code from the video's HomeUrl and drops
 * chapters already stored; it then validates and checksums each subtitle file in parallel and
 * uploads the survivors. Each successful upload saves metadata under the chapter Id, the same key
 * both pending filters test, so later runs skip that chapter.
 */
using ElvaRia.Library.Api.Client.Interfaces;
using ElvaRia.Library.Api.Client.Models.HomeApi;
using ElvaRia.Upload.Components.DataStore;
using ElvaRia.Upload.Components.DataStore.Models;
using ElvaRiaPackageUtil;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using CvVideo = ElvaRia.Data.Local.Models.CvVideo;
using CvChapter = ElvaRia.Data.Local.Models.CvChapter;

namespace ElvaRia.Upload.Components.Net.Upload.Subtitles
{
    public class SubtitleUploader : IDisposable
    {
        /// <summary>
        /// 5 * 1024 * 1024 = 5,242,880 bytes; larger subtitle files are rejected in
        /// PrepareSubtitleFile.
        /// </summary>
        private const long MaxSubtitleFileSize = 5 * 1024 * 1024; //5MB

        /// <summary>
        /// Owned by this instance and disposed in Dispose(bool).
        /// </summary>
        private readonly CvCalculator _calculator;
        private readonly int _crmId;
        private readonly IHomeApiClient _homeApiClient;
        private readonly IDataStore _dataStore;
        private readonly bool _forceVerifyChecksum;
        private bool _disposed;

        public SubtitleUploader(int crmId, IHomeApiClient homeApiClient, IDataStore dataStore)
        {
            _crmId = crmId;
            _homeApiClient = homeApiClient;
            _dataStore = dataStore;
            _calculator = new CvCalculator();
        }

        #region IDisposable

        public void Dispose()
        {
            Dispose(true);
        }

        #endregion

        public List<CvVideo> GetSubtitlePendingVideos(IEnumerable<CvVideo> videos)
        {
            // Null input gives null rather than an empty list.
            if (videos == null) return null;

            var videosWithSubtitles = videos.Where(v =>
                v.Chapters != null && v.Chapters.Count > 0 && v.Chapters.Any(c =>
                    c.SubtitleAvailable && c.SubtitleFile != null)).ToList();

            if (_forceVerifyChecksum) return videosWithSubtitles.ToList();

            var metadataSet = _dataStore.GetAll<SubtitleSyncMetadata>();

            // A video stays pending unless every subtitle chapter's Id matches, ignoring case,
            // some stored metadata Id; with subtitle chapters A and B and only A stored, the video
            // is returned.
            return videosWithSubtitles.Where(v => !v.Chapters.Where(c => c.SubtitleAvailable && c.SubtitleFile != null)
                .All(sc => metadataSet.Any(mr => mr.Id.Equals(sc.Id.ToString(), StringComparison.OrdinalIgnoreCase)))).ToList();
        }

        public void Upload(CvVideo video)
        {
            // A missing URL, no tracking code or no chapters each end the call silently, uploading
            // nothing.
            if (string.IsNullOrWhiteSpace(video?.HomeUrl)) return;

            var trackingCode = GetTrackingCode(video.HomeUrl);

            if (string.IsNullOrWhiteSpace(trackingCode)) return;

            if (video.Chapters == null || video.Chapters.Count == 0) return;

            // Only chapters that have a subtitle file and, unless checksum verification is forced,
            // no data store entry remain.
            var preparedChapters = PreprocessSubtitles(video);

            if (preparedChapters == null || preparedChapters.Count == 0) return;

            // A ConcurrentBag accepts adds from the parallel workers; it keeps no order and holds
            // null for each rejected chapter, which the next loop filters out.
            var chapterQueue = new ConcurrentBag<CvChapter>();

            Parallel.ForEach(preparedChapters, chapter => { chapterQueue.Add(PrepareSubtitleFile(chapter)); });

            Parallel.ForEach(chapterQueue.Where(c => c != null), chapter =>
            {
                // Chapters upload independently; a failed one gets no metadata and no retry here,
                // so it stays pending for a later run.
                var uploaded = UploadSubtitle(trackingCode, chapter);

                if (uploaded)
                {
                    var metadata = new SubtitleSyncMetadata
                    {
                        Id = chapter.Id.ToString(),
                        Checksum = chapter.SubtitleFile.Checksum,
                        TrackingCode = trackingCode,
                        ChapterChecksum = chapter.Checksum,
                        Language = CultureInfo.CurrentCulture.ToString(),
                        FileSize = chapter.SubtitleFile.FileSize,
                        SyncDate = DateTime.UtcNow
                    };

                    try
                    {
                        // A store failure is only logged: the subtitle is online, but the chapter
                        // will be seen as pending and uploaded again.
                        _dataStore.Set(chapter.Id.ToString(), metadata);
                    }
                    catch (Exception e)
                    {
                        ElvaRiaPackageUtil.Log.LoggerManager<ElvaRiaPackageUtil.CvLogger>.RecordMessage(e,
                            $"Failed to save subtitle sync status to local data store for a chapter (Tracking Code: {trackingCode}; Chapter Id: {chapter.Id}).",
                            "{E1510FA1-322E-428B-BD6F-EA68F97FB842}");
                    }
                }
                else
                {
                    ElvaRiaPackageUtil.Log.LoggerManager<ElvaRiaPackageUtil.CvLogger>.RecordMessage(null,
                        $"Failed to upload subtitle at {chapter.SubtitleFile.Path} for video '{video.Title}'",
                        "{3D10C495-1BA8-4568-AA45-E2E6632D9933}");
                }
            });
        }

        private bool UploadSubtitle(string trackingCode, CvChapter chapter)
        {
            try
            {
                // Both checksums must parse as Guid text; otherwise the Guid constructor throws,
                // the catch below logs it and the method returns false.
                var subtitle = new HomeSubtitle
                {
                    Checksum = new Guid(chapter.SubtitleFile.Checksum),
                    Language = CultureInfo.CurrentCulture.ToString(),
                    Extension = chapter.SubtitleFile.Extension,
                    TrackingCode = trackingCode,
                    ChapterChecksum = new Guid(chapter.Checksum),
                    CrmId = _crmId
                };

                using (var reader = new BinaryReader(File.Open(chapter.SubtitleFile.Path, FileMode.Open, FileAccess.Read)))
                {
                    // FileSize was set by PrepareSubtitleFile and is at most 5,242,880, so the int
                    // cast cannot overflow.
                    var subtitleFileContent = reader.ReadBytes((int)chapter.SubtitleFile.FileSize);

                    return _homeApiClient.UploadSubtitle(subtitle, subtitleFileContent);
                }
            }
            catch (Exception e)
            {
                // A ThreadAbortException is not logged; every caught failure ends at return false.
                if (!(e is System.Threading.ThreadAbortException))
                {
                    ElvaRiaPackageUtil.Log.LoggerManager<ElvaRiaPackageUtil.CvLogger>.RecordMessage(e,
                        $"An error occurred while uploading a subtitle file for a video (Tracking Code: {trackingCode}) at {chapter.SubtitleFile.Path}.",
                        "{19CE3CC8-AE81-45E6-9353-5BC60457977E}");
                }
            }

            return false;
        }

        private List<CvChapter> PreprocessSubtitles(CvVideo video)
        {
            var chapters = video.Chapters
                .Where(c => c.SubtitleAvailable && c.SubtitleFile != null);

            if (_forceVerifyChecksum) return chapters.ToList();

            // Exists is keyed by the chapter Id, matching the key Upload stores metadata under.
            return chapters.Where(c => !_dataStore.Exists(c.Id.ToString())).ToList();
        }

        private CvChapter PrepareSubtitleFile(CvChapter chapter)
        {
            try
            {
                var fi = new FileInfo(chapter.SubtitleFile.Path);

                if (fi.Exists)
                {
                    // Zero-length and oversized files are logged and rejected with null; a missing
                    // file returns null with no log.
                    if (fi.Length == 0)
                    {
                        ElvaRiaPackageUtil.Log.LoggerManager<ElvaRiaPackageUtil.CvLogger>.RecordMessage(null,
                            $"Zero subtitle file size for a video (Id: {chapter.VideoId}) at {chapter.SubtitleFile.Path}",
                            "{66D496EF-3FBE-41DA-8E8E-4230350C7F60}");
                        return null;
                    }

                    if (fi.Length > MaxSubtitleFileSize)
                    {
                        ElvaRiaPackageUtil.Log.LoggerManager<ElvaRiaPackageUtil.CvLogger>.RecordMessage(null,
                            $"The subtitle file {chapter.SubtitleFile.Path} of a video (Id: {chapter.VideoId}) exceeds {MaxSubtitleFileSize / (1024 * 1024)} MB of size limit.",
                            "{6629A4B5-7050-43DB-A8BE-577075F90FED}");

                        return null;
                    }

                    var md5 = _calculator.MD5CalcFile(chapter.SubtitleFile.Path);

                    // With forced verification, a chapter is skipped when the stored subtitle and
                    // chapter checksums both match the current ones, ignoring case.
                    if (_forceVerifyChecksum &&
                        _dataStore.TryGetValue<SubtitleSyncMetadata>(chapter.Id.ToString(),
                            out var metadata) &&
                        metadata.Checksum.Equals(md5, StringComparison.OrdinalIgnoreCase) &&
                        metadata.ChapterChecksum.Equals(chapter.Checksum, StringComparison.OrdinalIgnoreCase))
                    {
                        return null;
                    }

                    // These writes change the caller's chapter object; UploadSubtitle and the
                    // stored metadata read FileSize and Checksum from it.
                    chapter.SubtitleFile.FileSize = fi.Length;
                    chapter.SubtitleFile.Checksum = md5;

                    return chapter;
                }
            }
            catch (Exception e)
            {
                ElvaRiaPackageUtil.Log.LoggerManager<ElvaRiaPackageUtil.CvLogger>.RecordMessage(e,
                    $"An error occurred while preparing the subtitle file for upload. Chapter Id: {chapter.Id}.",
                    "{1256BDDE-E3E0-4795-BCDE-632BD43B79C9}");
            }

            return null;
        }

        private string GetTrackingCode(string homeLink)
        {
            string trackingCode = null;

            if (!string.IsNullOrEmpty(homeLink))
            {
                // For a link ending in /?p=AB12 followed by a space, IndexOf finds the marker,
                // Substring(p + 4) skips its four characters and Trim gives AB12; a marker at
                // position 0, or no marker, yields null.
                var p = homeLink.IndexOf("/?p=", StringComparison.Ordinal);

                if (p > 0)
                {
                    trackingCode = homeLink.Substring(p + 4).Trim();
                }
            }

            return trackingCode;
        }

        //properly dispose of the object
        private void Dispose(bool disposing)
        {
            // Dispose(false) and any second call do nothing, so the calculator is disposed once.
            if (!disposing || _disposed) return;

            _calculator?.Dispose();

            _disposed = true;
        }
    }
}
