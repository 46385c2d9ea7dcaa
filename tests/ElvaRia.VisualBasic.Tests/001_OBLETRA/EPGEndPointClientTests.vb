Imports System.IO
Imports System.Net
Imports Cloud247
Imports CaptureAndConvert.Graphs
Imports ElvaRia.Cloud247.QueueClient.DataModels
Imports OBLETRA
Imports OBLETRA.Utility
Imports Xunit

Namespace OBLETRATests

    ''' <summary>EPG reporting against the cloud stand-in: its queue at the registry's end point, its monitor as the proxy.</summary>
    <Collection("ElvaRia registry")>
    Public Class EPGEndPointClientTests

        <Fact>
        Public Sub ReportedProgrammeReachesQueueAndRequeueItemComesBack()
            Using scope As New Scope247(), cloud As New Cloud247Server()
                cloud.Start()
                CV247Utility.Instance.Write247RegistryValue("CloudEndpointEPG", cloud.Address)
                Dim client = EPGEndPointClient.Instance()

                Assert.True(client.ReportEPG(New Programme With {.ProgramId = "P1", .ChannelName = "ABC TV"}, 801, Guid.Empty, {ConversionProfile.MP4}))
                Assert.Equal("P1", CStr(cloud.Enqueued.Single().SelectToken("Programme.ProgramId")))
                Assert.Equal(801, CInt(cloud.Enqueued.Single()("CaptionCompositePageId")))

                Dim id = Guid.NewGuid()
                cloud.AddRequeueItem("SYD", New RequeueItem With {.Id = id, .ProgramId = "P2", .RegionCode = "SYD", .FileName = "p2.wtv"})
                Dim item = client.GetEPGRequeueItem(Cloud247DataCentre.SYD)
                Assert.Equal(id, item.Id)
                Assert.Equal("p2.wtv", item.FileName)
                Assert.Empty(client.GetEPGRequeueList("SYD"))
            End Using
        End Sub

        <Fact>
        Public Sub MissingEpgIsReportedOnceAndListedFromLocalGuide()
            Dim oldProxy = WebRequest.DefaultWebProxy
            Using scope As New Scope247(), cloud As New Cloud247Server()
                cloud.Start()
                CV247Utility.Instance.Write247RegistryValue("CloudEndpointEPG", cloud.Address)
                WebRequest.DefaultWebProxy = New WebProxy(cloud.Address)
                Dim watchFile = CV247Utility.Instance.GetWatchXMLCloudEmailEvent(CV247Utility.Instance.GetCV247FileWatchDirectory_HL().FullName)
                Try
                    Assert.True(EPGEndPointClient.Instance().ReportEPG(New Programme With {.ProgramId = "P1"}, 0, Guid.Empty, {ConversionProfile.MP4}))
                    ' P4 was reported before: the watch file names it.
                    If watchFile.Exists Then watchFile.Delete()
                    CV247Utility.Instance.ReportCloudAlertEmailEvent(CV247Events.MissingEPG, "ID: P4, ", 0)

                    Dim local As New List(Of EPG) From {
                        New EPG With {.ID = "P1", .StopTime = #9:00:00 PM#},
                        New EPG With {.ID = "P4", .StopTime = #8:30:00 PM#},
                        New EPG With {.ID = "P3", .StopTime = #9:30:00 PM#}}
                    Dim missing As List(Of EPG) = Nothing
                    Assert.True(EPGEndPointClient.Instance().GetLocalEPGMissingList(local, {"P1", "P3", "P4", "P9"}, "ABC TV (Unavailable)", missing))

                    Assert.Equal({"P4", "P3"}, missing.Select(Function(e) e.ID))
                    Assert.Contains(cloud.Requests, Function(r) r = "POST http://monitor-au.example:6628/programs/notfound")
                    Dim alerts = CV247Utility.Instance.ReadXml247EventWatch(watchFile)
                    Assert.Equal(2, alerts.Count)
                    Assert.Equal(CV247Events.MissingEPG, alerts(1).EventName)
                    Assert.StartsWith("ABC TV" & vbNewLine, alerts(1).Description)
                    Assert.Contains("P3", alerts(1).Description)
                    Assert.Contains("P9", alerts(1).Description)
                    Assert.DoesNotContain("P4", alerts(1).Description)
                Finally
                    WebRequest.DefaultWebProxy = oldProxy
                    watchFile.Delete()
                End Try
            End Using
        End Sub

        <Fact>
        Public Sub MonitorPageThatIsNotJsonCountsAsAFailedCompare()
            Dim free As New Sockets.TcpListener(IPAddress.Loopback, 0)
            free.Start()
            Dim url = "http://127.0.0.1:" & DirectCast(free.LocalEndpoint, IPEndPoint).Port & "/"
            free.Stop()
            Using monitor As New HttpListener()
                monitor.Prefixes.Add(url)
                monitor.Start()
                Dim answer = Threading.Tasks.Task.Run(Sub()
                                                          Dim context = monitor.GetContext()
                                                          Dim page = Text.Encoding.UTF8.GetBytes("<html><body>502 Bad Gateway</body></html>")
                                                          context.Response.StatusCode = 502
                                                          context.Response.OutputStream.Write(page, 0, page.Length)
                                                          context.Response.Close()
                                                      End Sub)
                Dim missing As EPGMissing = Nothing
                Assert.False(EPGEndPointClient.Instance().Post(url, "programs/notfound", New EPGExpected With {.ProgramIds = {"P1"}}, missing))
                Assert.Null(missing)
                Assert.True(answer.Wait(5000))
            End Using
        End Sub

    End Class

End Namespace
