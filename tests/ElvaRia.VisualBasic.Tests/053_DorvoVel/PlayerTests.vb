Imports System.IO
Imports System.Threading
Imports DorvoVel
Imports DorvoVel.PlayerControl
Imports ElvaRia.Components.FootpedalLibrary
Imports HidLibrary
Imports Xunit

Namespace DorvoVelTests

    ''' <summary>The editor's player on the CVEditPlayer stand-in (ffprobe reads the duration of a clip ffmpeg makes).</summary>
    Public Class PlayerTests

        Friend Shared Function MakeClip(dir As String) As String
            Dim clip As String = Path.Combine(dir, "clip.mp4")
            Dim psi As New ProcessStartInfo("ffmpeg", "-y -loglevel error -f lavfi -i testsrc=duration=5:size=160x120:rate=5 -pix_fmt yuv420p """ & clip & """")
            psi.UseShellExecute = False
            Using p As Process = Process.Start(psi)
                p.WaitForExit(60000)
            End Using
            Return clip
        End Function

        <Fact>
        Public Sub FootPedal_PlaysWhileHeldAndSectionPlaybackStopsAtSectionEnd()
            Dim dir As String = Path.Combine(Path.GetTempPath(), "dv53p_" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(dir)
            Dim pedal As New HidDevice(&H5F3, &HFF)
            HidDevices.Connect(pedal)
            Dim player As New CvPlayer()
            Dim section As New PlaybackController()
            Try
                player.SourceMovie = MakeClip(dir)
                player.Open()
                Assert.Equal(TimeSpan.FromSeconds(5).Ticks, player.DurationIn100NanoSec, TimeSpan.FromMilliseconds(500).Ticks)

                ' Start/stop pedal held: plays; released: pauses. Fast-forward pedal: plays fast (reported as Playing).
                pedal.Push(2, 0)
                Assert.Equal(CvPlayer.PlayerState.Playing, player.State)
                pedal.Push(0, 0)
                Assert.Equal(CvPlayer.PlayerState.Paused, player.State)
                pedal.Push(4, 0)
                Assert.Equal(CvPlayer.PlayerState.Playing, player.State)
                pedal.Push(0, 0)
                Assert.Equal(CvPlayer.PlayerState.Paused, player.State)
                ' Rewind pedal held: the position steps back (paused); released: stays paused.
                player.CurrentPositionIn100NanoSec = TimeSpan.FromSeconds(3).Ticks
                pedal.Push(1, 0)
                Assert.True(WaitFor(Function() player.CurrentPositionIn100NanoSec < TimeSpan.FromSeconds(2).Ticks))
                pedal.Push(0, 0)
                Assert.Equal(CvPlayer.PlayerState.Paused, player.State)

                ' Section 0.2 s .. 0.6 s: the controller asks for a pause when the position passes its end.
                Dim finished As New ManualResetEvent(False)
                Dim requested As Object = Nothing
                AddHandler section.RequestPlayerStateUpdate, Sub(s, v) requested = v
                AddHandler section.FinishSectionPlayback, Sub(s, e) finished.Set()
                section.MainPlayer = player
                section.SelectedSectionStart = TimeSpan.FromSeconds(0.2).Ticks
                section.SelectedSectionLength = TimeSpan.FromSeconds(0.4).Ticks
                player.CurrentPositionIn100NanoSec = section.SelectedSectionStart
                section.StartMonitoring()
                player.Play()
                Assert.True(finished.WaitOne(5000))
                Assert.Equal(CInt(CvPlayer.PlayerState.Paused), CInt(requested))
            Finally
                section.Dispose()
                player.Dispose()
                Footpedals.DeregisterAll()
                HidDevices.Disconnect(pedal)
                Directory.Delete(dir, True)
            End Try
        End Sub

        <Fact>
        Public Sub LiveCaption_ShowsTheCueAtThePlayerPosition()
            Dim dir As String = Path.Combine(Path.GetTempPath(), "dv53c_" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(dir)
            Dim player As New CvPlayer()
            Dim preview As New SubtitlePreviewController()
            Try
                player.SourceMovie = MakeClip(dir)
                player.Open()
                Dim data As New CvSubtitleSet()
                For Each cue As Double() In {New Double() {1, 2}, New Double() {3, 4}}
                    Dim row As CvSubtitleSet.CvSubtitleItemRow = data.CvSubtitleItem.NewCvSubtitleItemRow()
                    row.StartTime = TimeSpan.FromSeconds(cue(0)).Ticks
                    row.EndTime = TimeSpan.FromSeconds(cue(1)).Ticks
                    row.Content = "cue " & cue(0)
                    data.CvSubtitleItem.AddCvSubtitleItemRow(row)
                Next
                preview.Data = data
                preview.MainPlayer = player
                preview.StartMonitoring()

                player.CurrentPositionIn100NanoSec = TimeSpan.FromSeconds(3.5).Ticks
                Assert.True(WaitFor(Function() preview.State.Message = "cue 3"))
                ' In the gap between two cues the caption is cleared.
                player.CurrentPositionIn100NanoSec = TimeSpan.FromSeconds(2.5).Ticks
                Assert.True(WaitFor(Function() preview.State.Message = ""))
            Finally
                preview.StopMonitoring()
                preview.Dispose()
                player.Dispose()
                Directory.Delete(dir, True)
            End Try
        End Sub

        Private Shared Function WaitFor(cond As Func(Of Boolean)) As Boolean
            Dim until As DateTime = DateTime.Now.AddSeconds(5)
            While DateTime.Now < until
                If cond() Then Return True
                Thread.Sleep(50)
            End While
            Return False
        End Function

    End Class

End Namespace
