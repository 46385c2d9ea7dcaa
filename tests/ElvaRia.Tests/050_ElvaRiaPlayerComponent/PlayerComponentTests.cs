using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using ElvaRia.Player;
using ElvaRia.PlayerComponent;
using ElvaRia.PlayerComponent.Data;
using ElvaRia.PlayerComponent.Model;
using Xunit;

namespace ElvaRia.Tests.PlayerComponentPart
{
    /// <summary>
    /// The clip player as a host uses it: a SeamlessPlayerWithController on a form, fed through its
    /// data controller with a DefaultDataProvider, playing on the ElvaRia.Player stand-in.
    /// </summary>
    [Collection("WinForms")]
    public class PlayerComponentTests : IDisposable
    {
        private const long TICKS_PER_SECOND = 10000000L;
        private readonly string dir = Path.Combine(Path.GetTempPath(), "pc050_" + Guid.NewGuid().ToString("N"));
        private readonly Form form = new Form();
        private readonly SeamlessPlayerWithController player = new SeamlessPlayerWithController();

        public PlayerComponentTests()
        {
            Directory.CreateDirectory(dir);
            form.Controls.Add(player);
            form.Show();
            Application.DoEvents();
        }

        public void Dispose()
        {
            form.Dispose();
            try { Directory.Delete(dir, true); } catch (IOException) { }
        }

        private IVideoController Video => ((IVideoView)player).DataController;
        private IAudioController Audio => ((IAudioView)player).DataController;

        /// <summary>The stand-in player inside the control's wrapper.</summary>
        private SeamlessPlayer StandIn
        {
            get
            {
                var wrapper = typeof(SeamlessPlayerWithController).GetField("hdlPlayer", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(player);
                return (SeamlessPlayer)typeof(SeamlessPlayerWrapped).GetField("hdlPlayer", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(wrapper);
            }
        }

        private T Find<T>(string name) where T : Control => (T)player.Controls.Find(name, true).Single();

        private static void Pump(Func<bool> done, int ms = 10000)
        {
            var clock = Stopwatch.StartNew();
            while (!done() && clock.ElapsedMilliseconds < ms)
            {
                Application.DoEvents();
                System.Threading.Thread.Sleep(10);
            }
            Assert.True(done(), "timed out");
        }

        private static void Idle(int ms)
        {
            var clock = Stopwatch.StartNew();
            while (clock.ElapsedMilliseconds < ms)
                Application.DoEvents();
        }

        private string MakeAvi(string name, int seconds)
        {
            string path = Path.Combine(dir, name);
            using (var p = Process.Start(new ProcessStartInfo("ffmpeg.exe", $"-y -v error -f lavfi -i testsrc=size=64x48:rate=10 -t {seconds} -c:v mpeg4 \"{path}\"") { UseShellExecute = false }))
                Assert.True(p.WaitForExit(30000) && p.ExitCode == 0);
            return path;
        }

        private void Feed(params string[] clips)
        {
            var provider = new DefaultDataProvider();
            foreach (string clip in clips)
                provider.DataList.Add(new DataEntry { DataPath = clip });
            Video.LoadDataProvider(provider);
        }

        [Fact]
        public void FolderProvider_TakesTopLevelAviFilesOnly()
        {
            string a = MakeAvi("a.avi", 1);
            File.WriteAllText(Path.Combine(dir, "notes.txt"), "x");
            Directory.CreateDirectory(Path.Combine(dir, "sub"));
            File.Copy(a, Path.Combine(dir, "sub", "b.avi"));

            var fromFolder = new DefaultDataProvider(new DirectoryInfo(dir));
            var fromFile = new DefaultDataProvider(new FileInfo(a));

            Assert.Equal(new[] { a }, fromFolder.DataList.Select(d => d.DataPath));
            Assert.Equal(new[] { a }, fromFile.DataList.Select(d => d.DataPath));
            Assert.Throws<NullReferenceException>(() => new DefaultDataProvider((DirectoryInfo)null));
            Assert.Throws<NullReferenceException>(() => new DefaultDataProvider((FileInfo)null));
        }

        [Fact]
        public void Play_RaisesPlayingAndPositionEvents_AndShowsTheDuration()
        {
            MakeAvi("a.avi", 2);
            Video.LoadDataProvider(new DefaultDataProvider(new DirectoryInfo(dir)));
            var states = new List<PlayerWrappedState>();
            var positions = new List<long>();
            Video.DataModel.PlayerStateChanged += (s, e) => states.Add(e.State);
            Video.DataModel.PlayerPositionChanged += (s, e) => positions.Add(e.Position);

            Video.NavigateToClip(0);

            Pump(() => positions.Any(p => p > 0));
            Assert.Contains(PlayerWrappedState.Playing, states);
            Assert.Equal(CVPlayerState.Playing, StandIn.GetState());
            Assert.Equal(2 * TICKS_PER_SECOND, (long)Video.DataModel.Duration);
            Assert.True(Find<Panel>("pnlPlaybackControl").Enabled);
            Assert.NotNull(Find<Button>("btnPlay").Image);
        }

        [Fact]
        public void TransportButtonsAndSlider_DriveTheStandIn()
        {
            Feed(MakeAvi("a.avi", 4), MakeAvi("b.avi", 2));
            Video.NavigateToClip(0);
            Pump(() => StandIn.SegmentPosition > 0);

            Find<Button>("btnPause").PerformClick();
            Assert.Equal(CVPlayerState.Paused, StandIn.GetState());
            Find<Button>("btnPlay").PerformClick();
            Assert.Equal(CVPlayerState.Playing, StandIn.GetState());

            // While paused, a press at the middle of the seek slider seeks to half the clip.
            Find<Button>("btnPause").PerformClick();
            Idle(300);
            var slider = Find<Control>("sldProgress");
            var press = new MouseEventArgs(MouseButtons.Left, 1, slider.Width / 2, 5, 0);
            typeof(Control).GetMethod("OnMouseDown", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(slider, new object[] { press });
            typeof(Control).GetMethod("OnMouseUp", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(slider, new object[] { press });
            Assert.InRange(StandIn.SegmentPosition, 19 * TICKS_PER_SECOND / 10, 21 * TICKS_PER_SECOND / 10);
            Find<Button>("btnPlay").PerformClick();

            Find<Button>("btnStop").PerformClick();
            Assert.NotEqual(CVPlayerState.Playing, StandIn.GetState());
            Assert.Equal(0, StandIn.SegmentPosition);

            // Next rebuilds the player on clip b.
            Find<Button>("btnNextClip").PerformClick();
            Assert.Equal(1, Video.DataModel.SelectedClipIndex);
            Assert.Equal(2 * TICKS_PER_SECOND, (long)StandIn.GetCurrentClip().Duration);
            Assert.Equal(CVPlayerState.Playing, StandIn.GetState());
            Pump(() => Video.DataModel.Duration == 2 * TICKS_PER_SECOND);

            // Previous while playing goes on playing on the rebuilt player of clip a.
            Find<Button>("btnPreviousClip").PerformClick();
            Assert.Equal(4 * TICKS_PER_SECOND, (long)StandIn.GetCurrentClip().Duration);
            Assert.Equal(CVPlayerState.Playing, StandIn.GetState());
            Pump(() => Video.DataModel.Duration == 4 * TICKS_PER_SECOND);
        }

        [Fact]
        public void PreviousOnFirstAndNextOnLast_AreClampedByTheWrapper()
        {
            Feed(MakeAvi("a.avi", 3), MakeAvi("b.avi", 3));
            Video.NavigateToClip(0);

            Find<Button>("btnPreviousClip").PerformClick();
            Assert.Equal(0, Video.DataModel.SelectedClipIndex);

            Video.NavigateToClip(1);
            Find<Button>("btnNextClip").PerformClick();
            Assert.Equal(1, Video.DataModel.SelectedClipIndex);

            // The clip stays playable after the clamp.
            Find<Button>("btnPause").PerformClick();
            Find<Button>("btnPlay").PerformClick();
            Assert.Equal(CVPlayerState.Playing, StandIn.GetState());
        }

        [Fact]
        public void NegativeSeek_IsIgnored()
        {
            Feed(MakeAvi("a.avi", 3));
            Video.NavigateToClip(0);
            Pump(() => StandIn.SegmentPosition > 0);
            Find<Button>("btnPause").PerformClick();
            long position = StandIn.SegmentPosition;

            Video.SeekTo(-5);

            Assert.Equal(position, StandIn.SegmentPosition);
        }

        [Fact]
        public void MuteSilencesThePlayer_AndUnmuteRestoresTheFormerVolume()
        {
            Feed(MakeAvi("a.avi", 3));
            Video.NavigateToClip(0);
            Audio.ChangeVolume(0.1);
            Assert.Equal(-3000, StandIn.GetAudioVolume());

            var mute = Find<Button>("btnVolumeMute");
            mute.PerformClick();
            Assert.True(Audio.DataModel.Mute);
            Assert.Equal(-10000, StandIn.GetAudioVolume());

            mute.PerformClick();
            Assert.Equal(-3000, StandIn.GetAudioVolume());

            // Dragging the volume marker to the right end of the scale gives full volume.
            var anchor = Find<Button>("btnVolumeAnchor");
            var scale = Find<PictureBox>("picVolumeScale");
            int x = scale.Right + 5 - anchor.Left;
            typeof(Control).GetMethod("OnMouseMove", BindingFlags.NonPublic | BindingFlags.Instance)
                .Invoke(anchor, new object[] { new MouseEventArgs(MouseButtons.Left, 0, x, 5, 0) });
            Assert.Equal(1.0, Audio.DataModel.Volume);
            Assert.Equal(0, StandIn.GetAudioVolume());
        }

        [Fact]
        public void FailedPlayer_ShowsAsStopped()
        {
            string clip = MakeAvi("a.avi", 5);
            Feed(clip);
            var states = new List<PlayerWrappedState>();
            Video.DataModel.PlayerStateChanged += (s, e) => states.Add(e.State);
            Video.NavigateToClip(0);
            Pump(() => StandIn.SegmentPosition > 0);

            File.Delete(clip);

            Pump(() => states.Contains(PlayerWrappedState.Stopped));
            Assert.Equal(CVPlayerState.Failed, StandIn.GetState());
        }

        [Fact]
        public void ButtonStateImageManager_SwitchesUpAndDownImages()
        {
            var up = new Bitmap(4, 4);
            var down = new Bitmap(4, 4);
            using (var manager = new ButtonStateImageManager(null))
            using (var button = new ImageButton())
            {
                manager.Register(button, new ButtonStateImageManager.ButtonImage { UpImage = up, DownImage = down });
                Assert.Same(up, button.Image);

                MethodInfo raise = typeof(Control).GetMethod("OnMouseDown", BindingFlags.NonPublic | BindingFlags.Instance);
                raise.Invoke(button, new object[] { new MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0) });
                Assert.Same(down, button.Image);
                typeof(Control).GetMethod("OnMouseUp", BindingFlags.NonPublic | BindingFlags.Instance)
                    .Invoke(button, new object[] { new MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0) });
                Assert.Same(up, button.Image);
            }
        }
    }
}
