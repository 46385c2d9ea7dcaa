using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Threading;
using CaptureAndConvert;
using CaptureAndConvert.Graphs;
using CaptureAndConvert.Utilities;
using Microsoft.Win32;
using Xunit;

namespace ElvaRia.Tests.CaptureAndConvertPart
{
    public class CaptureAndConvertTests
    {
        [Fact]
        public void RegistryEditorKeepsApplicationAndTunerValuesApartAndReadsTheStreamingPort()
        {
            string name = "Test" + Guid.NewGuid().ToString("N");
            const int tuner = 97;
            try
            {
                Assert.Null(RegistryEditor.Instance.Read(name));
                RegistryEditor.Instance.Write(name, "app");
                RegistryEditor.Instance.Write(tuner, name, "tuner");
                RegistryEditor.Instance.Write(tuner, RegistryEditor.REG_LIVE_STREAMING_PORT, "9123");

                Assert.Equal("app", RegistryEditor.Instance.Read(name));
                Assert.Equal("tuner", RegistryEditor.Instance.Read(tuner, name));
                Assert.Equal((ushort)9123, RegistryEditor.Instance.ReadLiveStreamingPort(tuner, RegistryEditor.Instance.ReadLiveStreamingPort_default(tuner)));
                Assert.Equal((ushort)(8080 + 96), RegistryEditor.Instance.ReadLiveStreamingPort(96, RegistryEditor.Instance.ReadLiveStreamingPort_default(96)));
            }
            finally
            {
                using (RegistryKey key = Registry.LocalMachine.OpenSubKey(RegistryEditor.DVR_KEY, true))
                {
                    key.DeleteValue(name, false);
                    key.DeleteSubKeyTree("Source" + tuner, false);
                }
            }
        }

        [Fact]
        public void LoggerWritesStampedLinesToAddedListenersUntilTheyAreRemoved()
        {
            var text = new StringWriter();
            var listener = new TextWriterTraceListener(text);
            Logger.AddLogFile(listener);
            Logger.LnLog("first");
            Logger.LogLn("second");
            Logger.CloseLogFileAndRemoveFromTraceListener(listener);
            Logger.Log("after close");

            string log = text.ToString();
            Assert.StartsWith(Environment.NewLine + "[", log);
            Assert.Contains("] first", log);
            Assert.Contains("] second" + Environment.NewLine, log);
            Assert.DoesNotContain("after close", log);
        }

        [Fact]
        public void ThreadFactoryHandsOutUnstartedThreadsAndQueuesWork()
        {
            Thread thread = ThreadFactory.CreateThread(new ThreadStart(() => { }));
            Assert.Equal(System.Threading.ThreadState.Unstarted, thread.ThreadState);

            var done = new ManualResetEvent(false);
            object seen = null;
            Assert.True(ThreadFactory.QueueUserWorkItem(s => { seen = s; done.Set(); }, "state"));
            Assert.True(done.WaitOne(5000));
            Assert.Equal("state", seen);
        }

        [Fact]
        public void OperatingSystemDetectorReportsAnUnknownWindowsVersionOffWindows()
        {
            var detector = new OperatingSystemDetector();
            detector.ShowLogMsg = false;
            detector.QueryForProperties();
            bool onWindows = Environment.OSVersion.Platform == PlatformID.Win32NT;
            Assert.Equal(!onWindows, detector.IsUnknownWindowsVersion);
            if (!onWindows)
                Assert.False(detector.IsWindowsXP || detector.IsWindowsVista || detector.IsWindows2000 || detector.IsWindowsServer2003 || detector.IsWindowsServer2008);
        }

        [Fact]
        public void MpegHelperKnowsProgramAndTransportStreamsByTheirHeaders()
        {
            string dir = Path.Combine(Path.GetTempPath(), "mpeg" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            try
            {
                string ps = Path.Combine(dir, "a.mpg"), ts = Path.Combine(dir, "b.ts"), badTs = Path.Combine(dir, "c.ts"), other = Path.Combine(dir, "d.mp4");
                File.WriteAllBytes(ps, new byte[] { 0, 0, 1, 0xBA, 0x44, 0, 4, 0 });
                byte[] packets = new byte[188 * 3];
                packets[0] = packets[188] = packets[376] = 0x47;
                File.WriteAllBytes(ts, packets);
                packets[188] = 0x00;
                File.WriteAllBytes(badTs, packets);
                File.WriteAllBytes(other, new byte[] { 0, 0, 0, 0x18, (byte)'f', (byte)'t', (byte)'y', (byte)'p' });

                Assert.True(MpegHelper.IsMpegFile(ps));
                Assert.True(MpegHelper.IsMpegFile(ts));
                Assert.False(MpegHelper.IsMpegFile(badTs));
                Assert.False(MpegHelper.IsMpegFile(other));
                Assert.False(MpegHelper.IsMpegFile(Path.Combine(dir, "missing.ts")));
            }
            finally
            {
                Directory.Delete(dir, true);
            }
        }

        [Fact]
        public void GetDVBNetworkListReadsTheChannelListAndLinksServicesToTheirNetwork()
        {
            string file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + DirectShowUtils.DTT_CHANNELS_FILE_SUFFIX);
            File.WriteAllText(file,
                "<DTTChannels>" +
                " <DvbNetwork OriginalNetworkID='4116' TransportStreamID='1' Frequency='226500'>" +
                "  <DvbService ServiceID='1089' ServiceName='Channel One' LCN='2' AudioPID='651' IsVisible='true'><Video PID='650' IsHighDefVideo='false'/></DvbService>" +
                "  <DvbService ServiceID='1090' ServiceName='Channel One HD' LCN='20' IsVisible='false'><Video PID='700' IsHighDefVideo='true'/></DvbService>" +
                " </DvbNetwork>" +
                "</DTTChannels>");
            try
            {
                List<DvbNetwork> networks = DirectShowUtils.Instance.GetDVBNetworkList(file, false);

                DvbNetwork network = Assert.Single(networks);
                Assert.Equal((ushort)4116, network.OriginalNetworkID);
                Assert.Equal(2, network.DvbServices.Count);
                DvbService sd = network.DvbServices[0], hd = network.DvbServices[1];
                Assert.Equal("Channel One", sd.ChannelName);
                Assert.Equal((ushort)650, sd.Video.PID);
                Assert.Same(network, hd.DVBNetwork);
                Assert.Equal(226500, hd.Frequency);
                Assert.True(hd.Video.IsHighDefVideo && !hd.IsVisible);
                Assert.Null(DirectShowUtils.Instance.GetDVBNetworkList(file + ".missing", false));
            }
            finally
            {
                File.Delete(file);
            }
        }

        [Fact]
        public void EpgEntriesAreTheSameProgrammeByIdAndCridsAndSortByStopTime()
        {
            var late = new EPG { ID = "P1", CRIDItem = "crid://a/1", CRIDSeries = "crid://a/s", StopTime = new DateTime(2024, 1, 1, 22, 0, 0) };
            var early = new EPG { ID = "P2", StopTime = new DateTime(2024, 1, 1, 21, 0, 0) };
            var sameAsLate = new EPG { ID = "p1", CRIDItem = "CRID://A/1", CRIDSeries = "crid://a/s" };

            Assert.True(late.Equals(sameAsLate));
            Assert.False(late.Equals(new EPG { ID = "P1", CRIDItem = "crid://a/2", CRIDSeries = "crid://a/s" }));
            var list = new List<EPG> { late, early };
            list.Sort();
            Assert.Equal(new[] { early, late }, list);
        }

        [Fact]
        public void ProgressTimeEvaluatorEstimatesTheRestFromTheRateSinceStart()
        {
            var evaluator = new ProgressTimeEvaluator { Maximum = 100 };
            int changes = 0;
            evaluator.Changed += (s, e) => changes++;
            evaluator.Value = 20;
            evaluator.Start();
            Assert.Equal(TimeSpan.Zero, evaluator.TimeRemain); // no progress since Start yet

            Thread.Sleep(1000);
            evaluator.Value = 30; // 10 in about 1 s: the 70 left take about 7 s
            Assert.InRange(evaluator.TimeRemain.TotalSeconds, 7, 9);
            Assert.Equal(2, changes);
        }
    }
}
