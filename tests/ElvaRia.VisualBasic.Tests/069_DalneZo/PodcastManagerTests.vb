Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports DalneZo
Imports ElvaRia.VisualBasic.Tests.CalnoRexTests
Imports ElvaRia.VisualBasic.Tests.SelvoRaTests
Imports ElvaRiaPackageUtil
Imports Xunit
Imports ZalroNex

Namespace DalneZoTests

    ''' <summary>
    ''' The Podcast Manager's two windows (under Xvfb) against a podcast site on 127.0.0.1, on temp folders.
    ''' Jet is not implemented on Mono: the library steps end at their first database call, with the
    ''' program's own message; the library logic is run on in-memory ElvaRiaVideo data.
    ''' </summary>
    <Collection("ElvaRia registry")>
    Public Class PodcastManagerTests

        <Fact>
        Public Sub StartShowsBothWindowsAndReportsTheUnreadableLibrary()
            Using scope As New PodcastScope(), downloads = DownloadManager(scope), channels = ChannelManager(scope)
                channels.Show()
                Assert.True(PumpUntil(Function() scope.Boxes.Texts.Distinct().Count() = 2))
                Assert.Contains("Error Code : -5775", scope.Boxes.Texts.First())
                Assert.StartsWith("Podcast Manager encountered a problem while accessing the database.", scope.Boxes.Texts.Last())
                Assert.True(downloads.Visible AndAlso channels.Visible)
                Assert.True(File.Exists(Path.Combine(scope.CacheDir, "Channels.xml")) AndAlso File.Exists(Path.Combine(scope.CacheDir, "Downloadedepisodes.xml")))
            End Using
        End Sub

        <Fact>
        Public Sub AddedFeedIsKeptAndOnlyItsMp3EpisodesAreListed()
            Using scope As New PodcastScope(), form = DownloadManager(scope)
                Dim channel = AddFeed(scope, form)
                Assert.Equal({"School Radio", scope.Site.Url("/feed.xml")}, {channel.Text, channel.SubItems(1).Text})
                Dim saved As New DataSet()
                saved.ReadXml(Path.Combine(scope.CacheDir, "Channels.xml"))
                Assert.Equal({"School Radio", scope.Site.Url("/feed.xml")}, saved.Tables("Channels").Rows(0).ItemArray)

                Assert.Equal({"Ep1|2.9 KB|Stopped", "Ep4|N/A|Stopped"}, ListEpisodes(form, channel).Select(Function(i) i.Text & "|" & i.SubItems(1).Text & "|" & i.SubItems(4).Text))
            End Using
        End Sub

        <Fact>
        Public Sub QueuedEpisodeIsDownloadedUnderItsUrlHashAndImportStopsAtTheLibrary()
            Using scope As New PodcastScope(), form = DownloadManager(scope)
                Dim episode = ListEpisodes(form, AddFeed(scope, form))(0)
                Dim url = scope.Site.Url("/ep1.mp3")
                episode.Selected = True
                Click(form, "download_Click")

                Dim channelTree = Member(Of TreeViewMS.TreeViewMS)(form, "channelTreeView")
                Assert.True(PumpUntil(Function() Downloaded(scope).Contains(url) AndAlso channelTree.Nodes(0).Nodes.Count = 1))
                Assert.Equal(3000, New FileInfo(Path.Combine(scope.CacheDir, Encryption.MD5Encrypt(url) & ".mp3")).Length)
                Assert.Empty(Member(Of ListView)(form, "queueView").Items)

                channelTree.SelectedNodes.Add(channelTree.Nodes(0).Nodes(0))
                Dim folder As New CvCategoryNode(5, "Music")
                Member(Of TreeView)(form, "elvariaCategoriesView").Nodes.Add(folder)
                Member(Of TreeView)(form, "elvariaCategoriesView").SelectedNode = folder
                scope.Boxes.Texts.Clear()
                Click(form, "AssignButton_Click")
                Assert.StartsWith("Podcast Manager could not connect to ElvaRia database. Error: -5702", scope.Boxes.Texts.Distinct().Single())
                Assert.Empty(folder.Nodes)
            End Using
        End Sub

        <Fact>
        Public Sub DownloadIsGivenUpAfterThreeFailedTries()
            Using scope As New PodcastScope(), form = DownloadManager(scope)
                Dim episode = ListEpisodes(form, AddFeed(scope, form))(1)
                episode.Selected = True
                Click(form, "download_Click")

                Assert.True(PumpUntil(Function() scope.Boxes.Texts.Any(Function(t) t.Contains("after three attempts"))))
                Assert.Equal(3, scope.Site.HitCount("/ep4.mp3"))
                Assert.DoesNotContain(scope.Site.Url("/ep4.mp3"), Downloaded(scope))
            End Using
        End Sub

        <Fact>
        Public Sub DownloadThatSucceedsOnItsThirdTryIsListedAsDownloaded()
            Using scope As New PodcastScope(), form = DownloadManager(scope)
                Dim episode = ListEpisodes(form, AddFeed(scope, form))(1)
                Dim url = scope.Site.Url("/ep4.mp3")
                episode.Selected = True
                Click(form, "download_Click")

                ' The site sends the Content-Length from the third request on.
                Assert.True(PumpUntil(Function() scope.Site.HitCount("/ep4.mp3") = 2))
                scope.Site.Put("/ep4.mp3", New String("b"c, 1000))
                Assert.True(PumpUntil(Function() Downloaded(scope).Contains(url)))
                Assert.Equal(3, scope.Site.HitCount("/ep4.mp3"))
                Assert.Equal(1000, New FileInfo(Path.Combine(scope.CacheDir, Encryption.MD5Encrypt(url) & ".mp3")).Length)
            End Using
        End Sub

        <Fact>
        Public Sub EpisodeQueuedAfterThreeThatAreGoneFromTheSiteIsStillDownloaded()
            Using scope As New PodcastScope(), form = DownloadManager(scope)
                scope.Site.Put("/feed.xml", FeedServer.Rss("School Radio",
                    FeedServer.Item("Old1", "Mon, 01 Oct 2010 12:00:00 GMT", scope.Site.Url("/old1.mp3"), "100"),
                    FeedServer.Item("Old2", "Mon, 02 Oct 2010 12:00:00 GMT", scope.Site.Url("/old2.mp3"), "100"),
                    FeedServer.Item("Old3", "Mon, 03 Oct 2010 12:00:00 GMT", scope.Site.Url("/old3.mp3"), "100"),
                    FeedServer.Item("Ep1", "Tue, 05 Oct 2010 12:00:00 GMT", scope.Site.Url("/ep1.mp3"), "3000")))
                For Each episode In ListEpisodes(form, AddFeed(scope, form))
                    episode.Selected = True
                Next
                Click(form, "download_Click")

                Assert.True(PumpUntil(Function() Downloaded(scope).Contains(scope.Site.Url("/ep1.mp3"))))
                Assert.Equal(3, scope.Boxes.Texts.Where(Function(t) t.Contains("Error Code : -5752")).Count())
                Assert.DoesNotContain(scope.Boxes.Texts, Function(t) t.Contains("after three attempts"))
            End Using
        End Sub

        <Fact>
        Public Sub EpisodeQueuedDuringADownloadFollowsItWithTheQueueChangedOnlyOnTheFormThread()
            Using scope As New PodcastScope(), form = DownloadManager(scope)
                Dim episodes = ListEpisodes(form, AddFeed(scope, form))
                Dim queue As New ThreadNotingList()
                form.GetType().GetField("episodeQueue", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(form, queue)
                scope.Site.Put("/ep4.mp3", New String("b"c, 1000))
                SyncLock scope.Site.Files
                    scope.Site.Delays("/ep1.mp3") = 1500
                End SyncLock
                episodes(0).Selected = True
                Click(form, "download_Click")
                Assert.True(PumpUntil(Function() scope.Site.HitCount("/ep1.mp3") = 1))
                episodes(0).Selected = False
                episodes(1).Selected = True
                Click(form, "download_Click")

                Assert.True(PumpUntil(Function() queue.Count = 0 AndAlso Member(Of ListView)(form, "queueView").Items.Count = 0 AndAlso Member(Of ListView)(form, "downloadedEpisodeView").Items.Count = 2))
                Assert.Equal({scope.Site.Url("/ep1.mp3"), scope.Site.Url("/ep4.mp3")}, Downloaded(scope))
                Assert.Equal(Enumerable.Repeat(Thread.CurrentThread.ManagedThreadId, 4), queue.Threads)
            End Using
        End Sub

        <Fact>
        Public Sub LibraryTreeListsFoldersByTitleThenChannelsWithNewestEpisodesFirst()
            Dim library As New ElvaRiaVideo() With {.EnforceConstraints = False}
            AddCategory(library, 2, 0, "Science")
            AddCategory(library, 3, 0, "Music")
            AddCategory(library, 4, 3, "Jazz")
            AddChannel(library, 10, 3, "School Radio", "http://school.example/feed.xml")
            AddEpisode(library, 20, 10, "Old", "2010-01-01", "http://school.example/old.mp3")
            AddEpisode(library, 21, 10, "New", "2010-02-01", "http://school.example/new.mp3")
            Dim root As New TreeNode()

            CvUiUtil.AddCategoryNodes(0, root, library)

            Assert.Equal("Music(Jazz(), School Radio(New(), Old())), Science()", Describe(root.Nodes))
        End Sub

        <Fact>
        Public Sub ChannelManagerAddsAFeedOnceAndListsItsMp3AndWmvEpisodes()
            Using scope As New PodcastScope(), form As New PodcastChannelManager(scope.DatabaseFile, scope.Root)
                Dim tree = Member(Of TreeView)(form, "channelTreeView")
                Dim handle = form.Handle
                Member(Of TextBox)(form, "txtFeedUrl").Text = scope.Site.Url("/feed.xml")
                Click(form, "AddFeedButton_Click")
                Assert.True(PumpUntil(Function() scope.Site.HitCount("/feed.xml") = 2 AndAlso tree.Nodes.Count = 1 AndAlso Member(Of Label)(form, "podcastLibraryLabel").Text = " Podcast Channel List"))

                Assert.Equal("School Radio(Ep1(), Ep2(), Ep4())", Describe(tree.Nodes))
                Dim channels As New DataSet()
                channels.ReadXml(CvPodcastInfo.PcmFilePath)
                Dim row = channels.Tables("Channels").Rows.Cast(Of DataRow)().Single()
                Assert.Equal({"School Radio", scope.Site.Url("/feed.xml"), "http://school.example/", "School Radio"}, {row("Title"), row("URL"), row("HomePageURL"), row("Publisher")})

                Member(Of TextBox)(form, "txtFeedUrl").Text = scope.Site.Url("/feed.xml")
                Click(form, "AddFeedButton_Click")
                Assert.EndsWith("already exists in the channel list.", scope.Boxes.Texts.Last())
                channels = New DataSet()
                channels.ReadXml(CvPodcastInfo.PcmFilePath)
                Assert.Equal(1, channels.Tables("Channels").Rows.Count)
            End Using
        End Sub

        <Fact>
        Public Sub ChannelListLoadedInTheBackgroundChangesTheWindowOnlyOnItsOwnThread()
            Using scope As New PodcastScope(), channels = ChannelManager(scope)
                SaveChannels("School Radio", scope.Site.Url("/feed.xml"))
                Dim tree = Member(Of TreeView)(channels, "channelTreeView")
                Dim refreshLink = Member(Of Control)(channels, "refreshChannelButton")
                channels.Show()
                Assert.True(PumpUntil(Function() tree.Nodes.Count = 1 AndAlso Member(Of Label)(channels, "podcastLibraryLabel").Text = " Podcast Channel List"))
                Control.CheckForIllegalCrossThreadCalls = True
                Try
                    CallPrivate(channels, "refreshChannelButton_LinkClicked", channels, Nothing)
                    Assert.True(PumpUntil(Function() scope.Site.HitCount("/feed.xml") = 2 AndAlso refreshLink.Enabled AndAlso Member(Of Label)(channels, "podcastLibraryLabel").Text = " Podcast Channel List"))
                Finally
                    Control.CheckForIllegalCrossThreadCalls = False
                End Try
                Assert.Equal("School Radio(Ep1(), Ep2(), Ep4())", Describe(tree.Nodes))
                Assert.DoesNotContain(scope.Boxes.Texts, Function(t) t.Contains("-5733"))
            End Using
        End Sub

        <Fact>
        Public Sub FeedAddedWhileTheListLoadsIsFetchedOffTheFormThreadAndEachChannelListedOnce()
            Using scope As New PodcastScope(), channels = ChannelManager(scope)
                scope.Site.Put("/slow.xml", FeedServer.Rss("Slow Radio", FeedServer.Item("Ep9", "Tue, 05 Oct 2010 12:00:00 GMT", scope.Site.Url("/ep9.mp3"))))
                scope.Site.Delays("/slow.xml") = 3000
                SaveChannels("Slow Radio", scope.Site.Url("/slow.xml"))
                Dim tree = Member(Of TreeView)(channels, "channelTreeView")
                channels.Show()
                Assert.True(PumpUntil(Function() scope.Site.HitCount("/slow.xml") = 1))

                Member(Of TextBox)(channels, "txtFeedUrl").Text = scope.Site.Url("/feed.xml")
                Dim clock = Stopwatch.StartNew()
                Click(channels, "AddFeedButton_Click")
                Assert.InRange(clock.ElapsedMilliseconds, 0, 2000)
                Assert.True(PumpUntil(Function() scope.Site.HitCount("/slow.xml") = 2 AndAlso tree.Nodes.Count = 2 AndAlso Member(Of Label)(channels, "podcastLibraryLabel").Text = " Podcast Channel List"))
                Assert.Equal("Slow Radio(Ep9()), School Radio(Ep1(), Ep2(), Ep4())", Describe(tree.Nodes))
            End Using
        End Sub

        <Fact>
        Public Sub UnreadableChannelListIsRewrittenEmpty()
            Using scope As New PodcastScope(), form As New PodcastChannelManager(scope.DatabaseFile, scope.Root)
                File.WriteAllText(CvPodcastInfo.PcmFilePath, "<Channels><broken")
                Dim handle = form.Handle
                CallPrivate(form, "RefreshChannelTree")
                Dim channels As New DataSet()
                channels.ReadXml(CvPodcastInfo.PcmFilePath)
                Assert.Equal(0, channels.Tables.Count)
                Assert.Empty(Member(Of TreeView)(form, "channelTreeView").Nodes)
            End Using
        End Sub

        <Fact>
        Public Sub PublishDatesAreStoredAsDaysAndUnreadableOnesAsMinValue()
            Assert.Equal("2010-10-05", PodcastInfoManager.GetPublishDateString(PodcastInfoManager.ParseDataString("Tue, 05 Oct 2010 12:00:00 +0000")))
            Assert.Equal(DateTime.MinValue, PodcastInfoManager.ParseDataString("next Tuesday"))
        End Sub

        <Fact>
        Public Sub FeedEpisodeWithoutAPublishDateIsDatedMinValue()
            Using scope As New PodcastScope(), manager As New PodcastInfoManager(scope.DatabaseFile)
                scope.Site.Put("/nodate.xml", FeedServer.Rss("School Radio", "<item><title>Ep5</title><enclosure url=""" & scope.Site.Url("/ep5.mp3") & """ /></item>"))
                Dim episode = manager.GetChannelEpisodeList(Of CvEpisodeInfo)(New ElvaRiaVideo(), 10, 0, New CvChannelInfo With {.URL = scope.Site.Url("/nodate.xml")}).Single()

                Assert.Equal(DateTime.MinValue, PodcastInfoManager.ParseDataString(episode.PublishedDate))
            End Using
        End Sub

        <Fact>
        Public Sub FeedEpisodesMatchStoredOnesByUrlAndChannelsCountOnlyInTheirOwnFolder()
            Using scope As New PodcastScope(), manager As New PodcastInfoManager(scope.DatabaseFile)
                Dim library As New ElvaRiaVideo() With {.EnforceConstraints = False}
                AddChannel(library, 10, 3, "School Radio", scope.Site.Url("/feed.xml"))
                AddEpisode(library, 20, 10, "Ep1 as stored", "2010-10-05", scope.Site.Url("/EP1.mp3"))

                Dim episodes = manager.GetChannelEpisodeList(Of CvEpisodeInfo)(library, 10, 0, New CvChannelInfo With {.URL = scope.Site.Url("/feed.xml")})

                Assert.Equal({"20 Ep1 as stored", "0 Ep2", "0 Ep4"}, episodes.Select(Function(ep) ep.ID & " " & ep.Title))
                Assert.True(PodcastInfoManager.DoesEpisodeExist(library, 10, scope.Site.Url("/ep1.MP3")))
                Assert.Equal(10, PodcastInfoManager.DoesChannelExist(library, scope.Site.Url("/FEED.xml"), 3))
                Assert.Equal(0, PodcastInfoManager.DoesChannelExist(library, scope.Site.Url("/feed.xml"), 4))
            End Using
        End Sub

        ' ---- driving the windows ----

        Private Shared Function DownloadManager(scope As PodcastScope) As PodCastForm
            Dim form As New PodCastForm(scope.DataDir, scope.DatabaseFile, scope.CacheDir)
            form.Show()
            Return form
        End Function

        Private Shared Function ChannelManager(scope As PodcastScope) As PodcastChannelManager
            Return New PodcastChannelManager(scope.DatabaseFile, scope.Root)
        End Function

        ''' <summary>Writes the channel manager's list file, a Title and URL row for each pair given, as Add Channel stores them.</summary>
        Private Shared Sub SaveChannels(ParamArray titlesAndUrls() As String)
            Dim channels As New DataSet("Channels")
            channels.Tables.Add("Channels").Columns.AddRange({New DataColumn("Title"), New DataColumn("URL")})
            For i = 0 To titlesAndUrls.Length - 1 Step 2
                channels.Tables("Channels").Rows.Add(titlesAndUrls(i), titlesAndUrls(i + 1))
            Next
            channels.WriteXml(CvPodcastInfo.PcmFilePath)
        End Sub

        Private Shared Function AddFeed(scope As PodcastScope, form As PodCastForm) As ListViewItem
            Member(Of TextBox)(form, "txtFeedUrl").Text = scope.Site.Url("/feed.xml")
            Click(form, "addFeed_Click")
            Return Member(Of ListView)(form, "channelView").Items.Cast(Of ListViewItem)().Single()
        End Function

        ''' <summary>Selects the channel as a left click does and waits for its episode list.</summary>
        Private Shared Function ListEpisodes(form As PodCastForm, channel As ListViewItem) As List(Of ListViewItem)
            channel.Selected = True
            CallPrivate(form, "channelView_MouseDown", form, New MouseEventArgs(MouseButtons.Left, 1, -1, -1, 0))
            Assert.True(PumpUntil(Function() Not Member(Of Thread)(form, "refreshEpisodeThread").IsAlive))
            Return Member(Of ListView)(form, "episodeView").Items.Cast(Of ListViewItem)().ToList()
        End Function

        ''' <summary>The links in Downloadedepisodes.xml; none while the queue thread is still writing it.</summary>
        Private Shared Function Downloaded(scope As PodcastScope) As List(Of String)
            Dim ds As New DataSet()
            Try
                ds.ReadXml(Path.Combine(scope.CacheDir, "Downloadedepisodes.xml"))
            Catch ex As Exception When TypeOf ex Is Xml.XmlException OrElse TypeOf ex Is IOException
                Return New List(Of String)
            End Try
            If Not ds.Tables.Contains("downloadedEpisodes") Then Return New List(Of String)
            Return ds.Tables("downloadedEpisodes").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("Link"))).ToList()
        End Function

        ''' <summary>An episode queue that notes the thread of each change made to it.</summary>
        Private NotInheritable Class ThreadNotingList
            Inherits ArrayList

            Public ReadOnly Threads As New List(Of Integer)

            Public Overrides Function Add(value As Object) As Integer
                Note()
                Return MyBase.Add(value)
            End Function

            Public Overrides Sub Remove(obj As Object)
                Note()
                MyBase.Remove(obj)
            End Sub

            Public Overrides Sub RemoveAt(index As Integer)
                Note()
                MyBase.RemoveAt(index)
            End Sub

            Private Sub Note()
                SyncLock Threads
                    Threads.Add(Thread.CurrentThread.ManagedThreadId)
                End SyncLock
            End Sub
        End Class

        Private Shared Function Describe(nodes As TreeNodeCollection) As String
            Return String.Join(", ", nodes.Cast(Of TreeNode)().Select(Function(n) n.Text & "(" & Describe(n.Nodes) & ")"))
        End Function

        ' ---- in-memory library ----

        Private Shared Sub AddCategory(library As ElvaRiaVideo, id As Integer, parentId As Integer, title As String)
            Dim row = library.CV_Categories.NewCV_CategoriesRow()
            row.ID = id
            row.ParentID = parentId
            row.CategoryTitle = title
            library.CV_Categories.AddCV_CategoriesRow(row)
        End Sub

        Private Shared Sub AddChannel(library As ElvaRiaVideo, id As Integer, categoryId As Integer, title As String, url As String)
            Dim row = library.CV_Videos.NewCV_VideosRow()
            row.ID = id
            row.CategoryID = categoryId
            row.VideoTitle = title
            row.SourceURL = url
            row.ObjectTypeID = 6
            library.CV_Videos.AddCV_VideosRow(row)
        End Sub

        Private Shared Sub AddEpisode(library As ElvaRiaVideo, id As Integer, channelId As Integer, title As String, published As String, url As String)
            Dim row = library.CV_PodcastEpisodes.NewCV_PodcastEpisodesRow()
            row.ID = id
            row.VideoID = channelId
            row.Title = title
            row.PublishDate = published
            row.SourceURL = url
            library.CV_PodcastEpisodes.AddCV_PodcastEpisodesRow(row)
        End Sub
    End Class

End Namespace
