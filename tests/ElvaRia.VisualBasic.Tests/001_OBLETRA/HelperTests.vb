Imports System.Threading
Imports System.Windows.Forms
Imports OBLETRA
Imports OBLETRA.Utility
Imports Xunit

Namespace OBLETRATests

    <Collection("ElvaRia registry")>
    Public Class HelperTests

        <Fact>
        Public Sub ScheduledJobFiresOnceAtItsStartTime()
            Dim fired As New List(Of RecordingEvents)
            Dim done As New ManualResetEvent(False)
            Dim handler As RecordEvent = Sub(kind)
                                             fired.Add(kind)
                                             done.Set()
                                         End Sub
            Using job As New ScheduleEventWrapper()
                job.AddScheduledJobToTimer(handler, Now.AddMilliseconds(300), RecordingEvents.Stop)
                Assert.False(done.WaitOne(100))
                job.StartTimer()
                Assert.True(done.WaitOne(5000))
                Thread.Sleep(300)
            End Using
            Assert.Equal(RecordingEvents.Stop, fired.Single())

            Dim a As New ScheduleEventWrapper(1, #8:00:00 PM#, ScheduleTimerType.MultipleEvent_Daily)
            Dim b As New ScheduleEventWrapper(2, #8:00:00 PM#, ScheduleTimerType.SingleEvent)
            Assert.True(a.Equals(b))
            Assert.True(a.CompareTo(New ScheduleEventWrapper(1, #9:00:00 PM#, ScheduleTimerType.SingleEvent)) < 0)
        End Sub

        <Fact>
        Public Sub CountryCultureGivesFormatsStatesAndFrequencies()
            Using New Scope247(61)
                Dim ci As New CV247CultureInfo()
                ci.SetCulture()
                Assert.Equal("en-AU", ci.DotNetCultureInfo.Name)
                Assert.Equal("AUS", ci.GetCountryAlphaName3())
                Dim regions As String() = Nothing
                Assert.Equal(CInt(AUSState.VIC), ci.GetStateRegions("VIC", regions))
                Assert.Equal("Melbourne", regions(0))
                Assert.Equal({177500, 177375, 177625}, ci.GetFrequencySet(177500))
                Assert.True(ci.IsDVBFrequencyEqual(177500, 177625))
                Assert.Equal(AUSState.VIC, CV247ExtensionModule.Parse(Of AUSState)("vic"))
                Assert.Equal(Cloud247DataCentre.SYD, CV247Utility.Instance.GetCV247Region())
                CV247Utility.Instance.CVCultureInfo.State = "VIC"
                CV247Utility.Instance.CVCultureInfo.Region = "Melbourne"
                Assert.Equal(Cloud247DataCentre.MEL, CV247Utility.Instance.GetCV247Region())
            End Using
        End Sub

        <Fact>
        Public Sub AssemblyInfoAndToolTipsAreReadBack()
            Dim json = GetType(Newtonsoft.Json.JsonConvert).Assembly
            Dim info As New AssemblyInfoReader(json.Location)
            Assert.StartsWith("Json.NET", info.AssemblyTitle)
            Assert.Equal("Newtonsoft", info.AssemblyCompany)
            Assert.Equal(json.GetName().Version.ToString(), info.AssemblyVersion)
            Assert.Equal("", New AssemblyInfoReader("/no/such/file.dll").AssemblyInfo)

            Using box As New TextBox() With {.Name = "channelBox"}
                ToolTipHelper.SetToolTip(box, "Channel to record")
                Assert.Equal("Channel to record", ToolTipHelper.GetToolTipText(box))
            End Using
        End Sub

    End Class

End Namespace
