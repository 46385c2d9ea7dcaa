using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Threading.Tasks;
using ElvaRia.Library.Api.Client;
using ElvaRia.LocalCache.Manager.Controllers;
using ElvaRia.LocalCache.Manager.Models;
using ElvaRia.LocalCache.Manager.Models.ControllerDataModels;
using ElvaRia.Stubs.Online;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Components.Controller.Files;
using ElvaRia.Upload.Components.Data;
using ElvaRia.Upload.Components.Net.Download;
using ElvaRia.Upload.Components.Scheduler;
using ElvaRiaPackageUtil.CvReader;
using Microsoft.Win32;
using Newtonsoft.Json.Linq;
using Xunit;

namespace ElvaRia.Tests.LocalCacheManager
{
    /// <summary>
    /// The download job and its manager. Mono cannot compile VideoDownloadJob.DoDownloadWork or the manager's
    /// queue methods (they set WPF Visibility on the node view model), so the job's own steps run here one by
    /// one, in the order DoDownloadWork calls them, against the webplayer stand-in.
    /// </summary>
    public class DownloadJobTests
    {
        private static object Call(object target, string method, params object[] args)
        {
            try { return target.GetType().GetMethod(method, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(target, args); }
            catch (TargetInvocationException ex) { throw ex.InnerException; }
        }

        private static VideoDownloadJob Job(string cacheRoot)
        {
            var online = OnlineStandIn.Shared;
            ElvaRia.Library.Api.Client.Properties.Settings.Default["WebplayerApiServiceHostUri"] = online.BaseUri;
            online.Offline = false;
            var services = new ServiceContainer();
            services.AddService(typeof(IWebplayerApiClient), WebplayerApiServiceClientFactory.CreateServiceClient(services));
            return new VideoDownloadJob(services) { LocalCacheDataRootPath = cacheRoot };
        }

        private static string NewDir()
        {
            var dir = Path.Combine(Path.GetTempPath(), "lcm051_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            return dir;
        }

        [Fact]
        public void DownloadsTheChapterAtTheCommonResolutionIntoTheCacheEncrypted()
        {
            var files = NewDir();
            var plain = new byte[70000];
            new Random(51).NextBytes(plain);
            File.WriteAllBytes(Path.Combine(files, "ab12_720.mp4"), plain);
            OnlineStandIn.Shared.Reset(new OnlineData
            {
                FilesDirectory = files,
                Videos = JArray.Parse("[{TrackingCode:'TC1',Title:'Coral',Chapters:["
                    + "{CheckSum:'ab12',Has1080p:true,Url1080p:'~/files/ab12_1080.mp4',Has720p:true,Url720p:'~/files/ab12_720.mp4'},"
                    + "{CheckSum:'cd34',Has1080p:true,Has720p:true,Url720p:'~/files/cd34_720.mp4'}]}]")
            });
            var cacheRoot = NewDir();
            var cacheDir = FilePathFinder.GetCachedFileDirPath(cacheRoot);
            Directory.CreateDirectory(cacheDir);
            File.WriteAllText(Path.Combine(cacheDir, "CV_ab12_MP4_480.cache"), "older copy");
            var job = Job(cacheRoot);

            var video = (Video)Call(job, "GetOnlineVideo", "TC1");
            // cd34 has no 1080p link, so 720p is the highest resolution every chapter offers.
            var resolution = (DataLocations)Call(job, "GetHighestOnlineResolution", video);
            Assert.Equal(DataLocations.MP4_720, resolution);
            var cached = ((IEnumerable<LocalCacheVideo>)Call(job, "GetLocalCacheFiles", video)).Single();
            Assert.Equal(DataLocations.MP4_480, cached.ChapterResolution);

            // Checksums match without regard to case; the temp name loses ".download" in the cache.
            var link = (string)Call(job, "GetDownloadLink", "AB12", video, resolution);
            var temp = Path.Combine((string)Call(job, "GetCacheDownloadRootTempDirPath"), "CV_ab12_MP4_720.cache.download");
            new VideoDownloader(link, temp) { ConnectionTimeout = 300 }.Execute();
            var cacheFile = Path.Combine((string)Call(job, "GetLocalCacheDirPath"), Path.GetFileNameWithoutExtension(temp));
            var copier = new FileCopierAsync(temp, cacheFile);
            copier.FileCopyFinished += (EventHandler)Delegate.CreateDelegate(typeof(EventHandler), job, "FileCopierAsync_FileCopyFinished");
            copier.ExecuteFileCopy();

            Assert.False(File.Exists(temp));
            Assert.NotEqual(plain, File.ReadAllBytes(cacheFile));
            using (var decrypted = new CvDecryptedFileStream(cacheFile))
            {
                var read = new MemoryStream();
                decrypted.CopyTo(read);
                Assert.Equal(plain, read.ToArray());
            }
        }

        [Fact]
        public void WhatMakesTheJobAbort_GivesNoVideoNoResolutionOrNoLink()
        {
            OnlineStandIn.Shared.Reset(new OnlineData
            {
                Videos = JArray.Parse("[{TrackingCode:'TC2',Title:'Mixed',Chapters:[{CheckSum:'a1',Has720p:true,Url720p:'~/files/a1.mp4'},{CheckSum:'b2',Has480p:true,Url480p:'~/files/b2.mp4'}]}]")
            });
            var job = Job(NewDir());
            Assert.Null(Call(job, "GetOnlineVideo", ""));
            Assert.Null(Call(job, "GetOnlineVideo", "TC404"));
            var video = (Video)Call(job, "GetOnlineVideo", "TC2");
            Assert.Equal(DataLocations.None, Call(job, "GetHighestOnlineResolution", video));
            Assert.Null(Call(job, "GetDownloadLink", "zz99", video, DataLocations.MP4_720));
        }

        [Fact]
        public void ACacheFolderThatCannotBeMadeAbortsTheJob()
        {
            var cacheRoot = NewDir();
            var cacheDir = FilePathFinder.GetCachedFileDirPath(cacheRoot).TrimEnd('/', '\\');
            Directory.CreateDirectory(Path.GetDirectoryName(cacheDir));
            File.WriteAllText(cacheDir, "a file where the cache folder goes");
            var job = Job(cacheRoot);
            JobAbortedEventArgs aborted = null;
            job.DownloadAborted += (s, e) => aborted = e;

            Call(job, "VideoDownloader_DownloadFinished", new VideoDownloader("http://127.0.0.1/", Path.Combine(NewDir(), "CV_ab12_MP4_720.cache.download")), EventArgs.Empty);

            Assert.Equal(JobState.Aborted, job.CurrentState);
            Assert.Equal("File copy error", aborted.Message);
        }

        [Fact]
        public void StopCancelsTheRunningDownloadAndDropsItsTempFile()
        {
            // A server that takes the request and never answers keeps the download running.
            var server = new TcpListener(IPAddress.Loopback, 28051);
            server.Start();
            try
            {
                var job = Job(NewDir());
                var cancelled = false;
                job.DownloadCancelled += (s, e) => cancelled = true;
                var temp = Path.Combine(NewDir(), "CV_ef56_MP4_720.cache.download");
                var downloader = new VideoDownloader("http://127.0.0.1:28051/files/ef56.mp4", temp) { ConnectionTimeout = 300 };
                downloader.DownloadCancelled += (EventHandler)Delegate.CreateDelegate(typeof(EventHandler), job, "VideoDownloader_DownloadCancelled");
                typeof(VideoDownloadJob).GetField("_currentDownloader", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(job, downloader);
                var run = Task.Run(() => downloader.Execute());
                using (server.AcceptTcpClient())
                {
                    job.Stop();
                    Assert.True(run.Wait(10000));
                }
                Assert.True(cancelled);
                Assert.Equal(JobState.Cancelled, job.CurrentState);
                Assert.False(File.Exists(temp));
            }
            finally
            {
                server.Stop();
            }
        }
    }

    [Collection("ElvaRiaLibraryRegistry")]
    public class DownloadScheduleTests
    {
        [Fact]
        public void TheManagerStartsWithTheScheduleLastChosen()
        {
            Registry.LocalMachine.DeleteSubKeyTree(@"SOFTWARE\ElvaRia\Scheduler", false);
            using (var manager = new VideoDownloadManager(null))
                Assert.Equal(ScheduleType.Continuous, manager.GetCurrentScheduleType());
            // The manager's UpdateSchedule stores it so, then retitles queued nodes (WPF: not compiled by Mono).
            SchedulerUtility.UpdateSchedule(ScheduleApplicationName.ElvaRiaLC_DownloadManager, SchedulerUtility.InitializeSchedule(ScheduleType.Nightly));
            using (var manager = new VideoDownloadManager(null))
                Assert.Equal(ScheduleType.Nightly, manager.GetCurrentScheduleType());
        }
    }
}
