Imports System.IO
Imports System.Xml.Linq
Imports Microsoft.Web.Administration
Imports OBLETRA
Imports OBLETRA.Utility
Imports Xunit

Namespace OBLETRATests

    ''' <summary>Live smooth streaming set-up on the in-memory IIS stand-in; the .isml files for real.</summary>
    Public Class IISTests

        <Fact>
        Public Sub PublishingPointIsWrittenStartedAndShutDown()
            Dim folder = Path.Combine(Path.GetTempPath(), "isml_" & Guid.NewGuid().ToString("N"))
            Dim siteName = "PubPointSite_" & Guid.NewGuid().ToString("N")
            Using sm As New ServerManager()
                sm.Sites.Add(siteName, folder, 8081)
            End Using
            Try
                Dim management As New IISPublishPointManagement With {.DefaultWebSite = siteName, .TunerFriendlyID = 1}
                Dim point As New IISPublishingPoint With {.Name = "T1.isml", .SiteName = siteName, .VirtualPath = "/", .Title = "Tuner 1",
                                                          .ArchiveState = IISPublishingPoint.State.Stopped}

                Assert.True(management.StartPublishPoint(point))

                Dim isml = XDocument.Load(Path.Combine(folder, "T1.isml"))
                Dim smilNs As XNamespace = "http://www.w3.org/2001/SMIL20/Language"
                Assert.Equal(smilNs + "smil", isml.Root.Name)
                Assert.Empty(isml.Root.Attributes().Where(Function(a) a.IsNamespaceDeclaration AndAlso a.Name.LocalName <> "xmlns"))
                Dim meta = isml.Descendants(smilNs + "meta").ToDictionary(Function(m) CStr(m.Attribute("name")), Function(m) CStr(m.Attribute("content")))
                Assert.Equal("Tuner 1", meta("title"))
                Assert.Equal("liveSmoothStreaming", meta("module"))
                Assert.Equal("Push", meta("sourceType"))
                Assert.Equal("Fragments;Streams;Archives", meta("publishing"))
                Dim started = management.GetPublishingPoints().Single()
                Assert.Equal(IISPublishingPoint.PublishingPointState.Started, started.PubState)
                Assert.Equal(CV247Utility.Instance.GetTunerPublishingPointTitle(1), started.Title)

                Assert.True(management.StopAndShutdownPublishPoint(point))
                Assert.False(File.Exists(Path.Combine(folder, "T1.isml")))
                Assert.Empty(management.GetPublishingPoints())
            Finally
                If Directory.Exists(folder) Then Directory.Delete(folder, True)
            End Try
        End Sub

        <Fact>
        Public Sub TunerWebsiteIsAddedStartedBoundToItsPortAndPublishesFromItsFolder()
            Dim siteName = CV247Utility.Instance.GetTunerSmoothStreamingWebsiteName(6)
            Using website As New IISWebsiteManagement(siteName, 6)
                Assert.True(website.CheckAndAddWebsite())
                Assert.True(website.StartWebsite())
            End Using
            Using sm As New ServerManager()
                Dim site = sm.Sites(siteName)
                Assert.Equal(ObjectState.Started, site.State)
                Assert.Equal("CV247SmoothStreamingAppPool", site.Applications(0).ApplicationPoolName)
                Assert.Equal(CV247Utility.Instance.GetTunerSmoothStreamingWebsitePhysicalPath(6), site.Applications(0).VirtualDirectories(0).PhysicalPath)
                Assert.Equal({"*:8086:"}, site.Bindings.Select(Function(b) b.BindingInformation))
            End Using
            Using bindings As New IISWebsiteBindingManagement(siteName)
                Assert.True(bindings.CheckAndAddSiteBindings(9006))
            End Using
            Using website As New IISWebsiteManagement(siteName, 6)
                Assert.True(website.CheckAndAddWebsite())
                Assert.Equal(ObjectState.Stopped, website.WebSite.State)
                Assert.Equal({"*:8086:", "*:9006:"}, website.WebSite.Bindings.Select(Function(b) b.BindingInformation))
            End Using
            ' A publishing point on the tuner website's own folder (created on first use).
            Dim folder = CV247Utility.Instance.GetTunerSmoothStreamingWebsitePhysicalPath(6)
            Try
                Assert.True(New IISPublishPointManagement With {.DefaultWebSite = siteName, .TunerFriendlyID = 6}.StartPublishPoint(New IISPublishingPoint With {.Name = "T6.isml", .SiteName = siteName, .VirtualPath = "/"}))
            Finally
                Directory.Delete(folder, True)
            End Try
        End Sub

        <Fact>
        Public Sub SmoothStreamingAppPoolIsAddedOnceStartedAndStopped()
            Dim poolName = "CV247SmoothStreamingAppPool_" & Guid.NewGuid().ToString("N")
            Using pools As New IISApplicationPoolManagement(poolName)
                Assert.True(pools.CheckAndAddApplicationPool())
                Assert.False(pools.CV247SmoothStreamingAppPool.AutoStart)
                Assert.Equal(TimeSpan.Zero, pools.CV247SmoothStreamingAppPool.ProcessModel.IdleTimeout)
                Assert.True(pools.StartApplicationPool())
                Assert.True(pools.StopApplicationPool(poolName))
                Assert.False(pools.StopApplicationPool("NoSuchPool"))
            End Using
        End Sub

    End Class

End Namespace
