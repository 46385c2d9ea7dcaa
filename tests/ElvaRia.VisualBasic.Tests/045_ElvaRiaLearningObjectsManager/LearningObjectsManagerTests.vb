Imports System.Data
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Windows.Forms
Imports ElvaRia.LearningObjects.Manager
Imports ElvaRia.VisualBasic.Tests.SelvoRaTests
Imports ElvaRiaPackageUtil
Imports Xunit

Namespace LearningObjectsTests

    <Collection("ElvaRia registry")>
    Public Class LearningObjectsManagerTests

        <Fact>
        Public Sub ConnectListsTheObjectsOfTheRegistryServerWithTheirMetadata()
            Using scope As New ManagerScope()
                scope.Open()
                Assert.Equal(scope.Server.Address, scope.Ctl(Of TextBox)("txtServer").Text)
                scope.Connect()

                Dim lorax = scope.Field(Of CVTreeNode)("loraxNode")
                Assert.Equal({"Fractions game", "Volcano explorer"}, ManagerScope.Texts(lorax).Select(Function(t) t.Split("/"c)(1)).OrderBy(Function(t) t))
                Dim volcano = ManagerScope.Find(lorax, "Volcano explorer")
                Assert.Equal("Science", volcano.Parent.Text)
                Assert.Equal(("L1001", "lava, earth", "3", "Le@rning Federation", 2048L), (volcano.CVObject.ID, volcano.CVObject.Tags, volcano.CVObject.VersionID, volcano.CVObject.Producer, volcano.CVObject.FileSize))
                Assert.Contains("L1001.xml", scope.Server.Requests)
                Assert.Empty(scope.Escaped)
            End Using
        End Sub

        <Fact>
        Public Sub ASecondSaveOfAServerListWaitsForTheFirstAndListsEachObjectOnce()
            Using scope As New ManagerScope()
                Dim list = ServerList(scope)
                Dim flags = BindingFlags.NonPublic Or BindingFlags.Instance
                Dim listType = list.GetType()
                Dim save = listType.GetMethod("Save", flags)
                save.Invoke(list, {True, True})
                Dim first = CType(listType.GetField("th", flags).GetValue(list), Threading.Thread)
                save.Invoke(list, {True, True})
                Assert.False(first.IsAlive, "the first save still runs beside the second")
                Assert.True(FormDriver.PumpUntil(Function() CBool(listType.GetProperty("IsDownloaded", flags).GetValue(list))))
                Assert.Equal(2, CInt(listType.GetProperty("NumberOfObjectItems", flags).GetValue(list)))
            End Using
        End Sub

        <Fact>
        Public Sub AServerListIsStillListedWhenItsIndexCannotBeOpened()
            Using scope As New ManagerScope()
                ' An index folder left incomplete: its segments file is cut short, so no index writer opens on it.
                Directory.CreateDirectory(Path.Combine(scope.LoDir, scope.Server.Address))
                File.WriteAllText(Path.Combine(scope.LoDir, scope.Server.Address, "segments_1"), "cut")
                Dim list = ServerList(scope)
                Dim flags = BindingFlags.NonPublic Or BindingFlags.Instance
                list.GetType().GetMethod("Save", flags).Invoke(list, {True, False})
                Assert.True(CBool(list.GetType().GetProperty("IsDownloaded", flags).GetValue(list)))
                Assert.Equal(2, CInt(list.GetType().GetProperty("NumberOfObjectItems", flags).GetValue(list)))
            End Using
        End Sub

        <Fact>
        Public Sub WithoutARegistryServerTheDefaultServerIsOffered()
            Using scope As New ManagerScope("")
                scope.Open()
                Assert.Equal("objectserver.example", scope.Ctl(Of TextBox)("txtServer").Text)
            End Using
        End Sub

        <Fact>
        Public Sub AForbiddenServerGivesThePermissionMessageAndNoList()
            Using scope As New ManagerScope()
                scope.Server.AllowedAddresses.Clear()
                scope.Open()
                scope.Connect()
                Assert.Equal("Error 403 (Forbidden Access)", scope.Ctl(Of Label)("lblStatus").Text)
                Assert.Contains(scope.Boxes.Texts, Function(t) t.StartsWith("You do not have permission to access this website."))
                Assert.Equal(0, scope.Field(Of CVTreeNode)("loraxNode").Nodes.Count)
            End Using
        End Sub

        <Fact>
        Public Sub AServerThatIsDownGivesTheErrorTextAndNoList()
            Dim closed As New TcpListener(IPAddress.Loopback, 0)
            closed.Start()
            Dim address = "127.0.0.1:" & CType(closed.LocalEndpoint, IPEndPoint).Port
            closed.Stop()
            Using scope As New ManagerScope(address)
                scope.Open()
                scope.Connect()
                Dim status = scope.Ctl(Of Label)("lblStatus").Text
                Assert.Contains("refused", status, StringComparison.OrdinalIgnoreCase)
                Assert.Equal(0, scope.Field(Of CVTreeNode)("loraxNode").Nodes.Count)
                Assert.False(File.Exists(Path.Combine(scope.LoDir, address & ".resp")))
            End Using
        End Sub

        <Fact>
        Public Sub ScanningALocalFolderListsTheZipsWithAManifest()
            Using scope As New ManagerScope()
                scope.Open()
                ScanLocal(scope)
                Assert.Equal({"Mathematics/Fractions game", "Science/Volcano explorer"}, ManagerScope.Texts(scope.Field(Of CVTreeNode)("localNode")).OrderBy(Function(t) t))
                Assert.True(File.Exists(Path.Combine(scope.LoDir, "L1001.zip")))
                Assert.False(File.Exists(Path.Combine(scope.LoDir, "L1003.zip")))
            End Using
        End Sub

        ''' <summary>The server's list (L1001, L1002) and a local scan (L1001, L1002 and a later L1004 "Lava lamp").</summary>
        <Fact>
        Public Sub SearchFindsOnlyTheObjectsThatMatchInThePickedSource()
            Using scope As New ManagerScope()
                scope.Open()
                scope.Connect()
                scope.WriteZip("L1004", ManagerScope.Manifest("Lava lamp", "A lamp", {"light"}, "Science"), "index.html")
                ScanLocal(scope)
                Assert.Equal({"L1001", "L1001", "L1004"}, Search(scope, "LAVA").OrderBy(Function(t) t))
                Assert.Equal({"L1002", "L1002"}, Search(scope, "numbers"))
                Assert.Empty(Search(scope, "history"))

                scope.Ctl(Of CheckBox)("chkAllSources").Checked = False
                scope.Ctl(Of ComboBox)("sourceComboBox").SelectedIndex = 0
                Assert.Equal({"L1001"}, Search(scope, "lava"))
                scope.Ctl(Of ComboBox)("sourceComboBox").SelectedIndex = 1
                Assert.Equal({"L1001", "L1004"}, Search(scope, "lava").OrderBy(Function(t) t))
            End Using
        End Sub

        <Fact>
        Public Sub QueuedDownloadsAreFetchedRetriedAndCancelled()
            Using scope As New ManagerScope()
                scope.Open()
                scope.Connect()
                Dim lorax = scope.Field(Of CVTreeNode)("loraxNode")
                Dim library = scope.Ctl(Of TreeView)("tvCVCategories")
                library.SelectedNode = library.Nodes(0)
                For Each title In {"Volcano explorer", "Fractions game"}
                    scope.Ctl(Of TreeView)("tvObjects").SelectedNode = ManagerScope.Find(lorax, title)
                    scope.Ctl(Of Button)("AssignButton").PerformClick()
                Next
                Dim downloads = scope.Ctl(Of ListView)("lvDownloads")
                Assert.Equal({"L1001|Volcano explorer|" & scope.Server.Address & "|ElvaRia Publisher|0.00 MB|Waiting|0", "L1002|Fractions game|" & scope.Server.Address & "|ElvaRia Publisher|0.00 MB|Waiting|0"}, Rows(downloads))

                ' (With an object selected, showing another tab loads its details, which needs Jet.)
                scope.Ctl(Of TreeView)("tvObjects").SelectedNode = Nothing
                scope.Ctl(Of TabControl)("tbcManager").SelectedTab = scope.Ctl(Of TabPage)("tabDownloads")
                ' L1002 is served as a file that is not a zip; L1001's zip is good and reaches the import (Jet),
                ' with the library's Videos table as loadDataset would have read it.
                scope.Field(Of DataSet)("globalDataset").Tables.Add(New DataTable("Videos"))
                File.WriteAllText(Path.Combine(scope.Zips, "L1002.zip"), "not a zip")
                scope.Ctl(Of TextBox)("txtRetry").Text = "2"
                Dim console As New StringWriter()
                Dim out = System.Console.Out
                System.Console.SetOut(TextWriter.Synchronized(console))
                Try
                    scope.Ctl(Of Button)("btnDownload").PerformClick()
                    Assert.True(FormDriver.PumpUntil(Function() Rows(downloads).All(Function(r) r.EndsWith("|Error importing|2")) AndAlso Not scope.Field(Of Boolean)("blDownload")))
                Finally
                    System.Console.SetOut(out)
                End Try
                Assert.Equal(2, scope.Server.Requests.Where(Function(p) p = "L1001.zip").Count())
                Assert.Equal(2, scope.Server.Requests.Where(Function(p) p = "L1002.zip").Count())
                Assert.Contains("System.FormatException: The target learning object file is not in Zip format", console.ToString())
                Assert.Contains("OleDb is not implemented", console.ToString())
                Assert.False(File.Exists(Path.Combine(scope.LoDir, "L1001.zip")))

                downloads.Items(0).Selected = True
                scope.Field(Of MenuItem)("miRetry").PerformClick()
                Assert.EndsWith("|Waiting|0", Rows(downloads)(0))

                downloads.Items(0).Selected = False
                downloads.Items(1).Selected = True
                scope.Field(Of MenuItem)("miCancel").PerformClick()
                Assert.Equal({"L1001"}, Rows(downloads).Select(Function(r) r.Split("|"c)(0)))
                Assert.Equal({"Volcano explorer"}, ManagerScope.Texts(library.Nodes(0)))
            End Using
        End Sub

        <Fact>
        Public Sub AZipThatIsGoneFromTheServerIsReportedAsNotFound()
            Using scope As New ManagerScope()
                Assert.EndsWith("|File not found|1", DownloadVolcano(scope, Sub() File.Delete(Path.Combine(scope.Zips, "L1001.zip"))))
            End Using
        End Sub

        <Fact>
        Public Sub AZipThatTheServerForbidsIsReportedAsNoPermission()
            Using scope As New ManagerScope()
                Assert.EndsWith("|No permission|1", DownloadVolcano(scope, Sub() scope.Server.AllowedAddresses.Clear()))
            End Using
        End Sub

        <Fact>
        Public Sub LibraryCategoriesAreShownAddedRemovedAndReceiveDroppedObjects()
            Using scope As New ManagerScope()
                scope.Open()
                scope.Connect()
                ' The library tables as loadDataset reads them from the library database (Jet does not run here).
                Dim library As New ElvaRiaVideo() With {.EnforceConstraints = False}
                library.CV_Categories.Rows.Add(2, 0, "Mathematics")
                library.CV_Categories.Rows.Add(1, 0, "Science")
                library.CV_Categories.Rows.Add(3, 1, "Geology")
                Dim categories = library.CV_Categories.Copy()
                categories.TableName = "Categories"
                Dim objects As New DataTable("LearningObjectsVideos")
                objects.Columns.Add("CategoryID", GetType(Integer)) : objects.Columns.Add("Name") : objects.Columns.Add("LoraxID")
                objects.Rows.Add(3, "Volcano explorer", "L1001")
                scope.Field(Of DataSet)("globalDataset").Tables.AddRange({categories, objects})
                scope.CallPrivate("lnkRefreshTreeView_LinkClicked", scope.Form, New LinkLabelLinkClickedEventArgs(Nothing))

                Dim tree = scope.Ctl(Of TreeView)("tvCVCategories")
                Assert.Equal({"Mathematics", "Science/Geology"}, ManagerScope.Texts(tree.Nodes(0)))
                Assert.Equal("Volcano explorer", ManagerScope.Find(tree.Nodes(0), "Geology").Nodes(0).Text)

                ' A new folder under Science, named when its label edit ends; Jet refuses it an ID, so it is taken away again.
                tree.SelectedNode = ManagerScope.Find(tree.Nodes(0), "Science")
                scope.Field(Of MenuItem)("miNewFolder").PerformClick()
                Dim folder = CType(tree.SelectedNode, CVTreeNode)
                scope.CallPrivate("tvCVCategories_AfterEdit", tree, New NodeLabelEditEventArgs(folder, "Rocks"))
                Assert.Contains("The category folder could not be added.", scope.Boxes.Texts)
                Assert.Null(ManagerScope.Find(tree.Nodes(0), "Rocks"))

                scope.Boxes.Answer = DialogResult.Yes
                tree.SelectedNode = ManagerScope.Find(tree.Nodes(0), "Geology")
                scope.Field(Of MenuItem)("miRemoveFolder").PerformClick()
                Assert.Contains("Are you sure you want to delete Geology?", scope.Boxes.Texts)
                Assert.Null(ManagerScope.Find(tree.Nodes(0), "Geology"))

                ' Dropping a server object on Mathematics files it there and queues its download.
                Dim maths = ManagerScope.Find(tree.Nodes(0), "Mathematics")
                Dim target = tree.PointToScreen(New Drawing.Point(maths.Bounds.Left + 5, maths.Bounds.Top + maths.Bounds.Height \ 2))
                Dim dragged = ManagerScope.Find(scope.Field(Of CVTreeNode)("loraxNode"), "Fractions game")
                scope.CallPrivate("tvCVCategories_DragDrop", tree, New DragEventArgs(New DataObject(dragged), 0, target.X, target.Y, DragDropEffects.Copy, DragDropEffects.Copy))
                Assert.Equal({"Fractions game"}, maths.Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text))
                Assert.Equal("Mathematics", Rows(scope.Ctl(Of ListView)("lvDownloads")).Single().Split("|"c)(3))
            End Using
        End Sub

        ''' <summary>The server's list as a connect keeps it, and the list object that each connect to it saves again.</summary>
        Private Shared Function ServerList(scope As ManagerScope) As Object
            Directory.CreateDirectory(scope.LoDir)
            Using web As New WebClient()
                web.DownloadFile("http://" & scope.Server.Address & "/summary.asp", Path.Combine(scope.LoDir, scope.Server.Address & ".resp"))
            End Using
            Dim flags = BindingFlags.NonPublic Or BindingFlags.Instance
            Dim listType = GetType(Manager).Assembly.GetType("ElvaRia.LearningObjects.Manager.ObjectList")
            Dim list = Activator.CreateInstance(listType, flags, Nothing, {scope.LoDir, scope.Server.Address & ".resp"}, Nothing)
            listType.GetProperty("ServerName", flags).SetValue(list, scope.Server.Address)
            listType.GetProperty("WebAddressDetails", flags).SetValue(list, New WebAddressDetails(scope.Server.Address))
            Return list
        End Function

        ''' <summary>Queues Volcano explorer for the library, runs beforeDownload, downloads with one try and gives the download row.</summary>
        Private Shared Function DownloadVolcano(scope As ManagerScope, beforeDownload As Action) As String
            scope.Open()
            scope.Connect()
            Dim library = scope.Ctl(Of TreeView)("tvCVCategories")
            library.SelectedNode = library.Nodes(0)
            scope.Ctl(Of TreeView)("tvObjects").SelectedNode = ManagerScope.Find(scope.Field(Of CVTreeNode)("loraxNode"), "Volcano explorer")
            scope.Ctl(Of Button)("AssignButton").PerformClick()
            scope.Ctl(Of TreeView)("tvObjects").SelectedNode = Nothing
            scope.Ctl(Of TabControl)("tbcManager").SelectedTab = scope.Ctl(Of TabPage)("tabDownloads")
            beforeDownload()
            scope.Ctl(Of TextBox)("txtRetry").Text = "1"
            scope.Ctl(Of Button)("btnDownload").PerformClick()
            Assert.True(FormDriver.PumpUntil(Function() Not scope.Field(Of Boolean)("blDownload")))
            Return Rows(scope.Ctl(Of ListView)("lvDownloads")).Single()
        End Function

        Private Shared Sub ScanLocal(scope As ManagerScope)
            scope.Ctl(Of ComboBox)("sourceComboBox").SelectedIndex = 1
            scope.Ctl(Of TextBox)("txtLocalSource").Text = scope.Zips
            scope.Ctl(Of Button)("btnLocalLoad").PerformClick()
            Assert.True(FormDriver.PumpUntil(Function() Not scope.Field(Of Boolean)("blLocalSearch")))
            Application.DoEvents()
        End Sub

        Private Shared Function Search(scope As ManagerScope, text As String) As String()
            scope.Ctl(Of TabControl)("tbcManager").SelectedTab = scope.Ctl(Of TabPage)("tabSearch")
            scope.Ctl(Of TextBox)("txtSearch").Text = text
            scope.Ctl(Of Button)("btnSearch").PerformClick()
            Return scope.Ctl(Of ListView)("lvSearch").Items.Cast(Of ListViewItem)().Select(Function(i) i.Text).ToArray()
        End Function

        Private Shared Function Rows(list As ListView) As String()
            Return list.Items.Cast(Of ListViewItem)().Select(Function(i) String.Join("|", i.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(s) s.Text))).ToArray()
        End Function
    End Class

End Namespace
