' Handles the Manager form's events for four jobs: scanning a local folder for learning-object zip
' packages, keyword-searching the loaded object lists, showing one object's details, and choosing
' a library category to download it into. The local scan is a toggle: btnLocalLoad_Click starts or
' aborts a worker running localSearchStart. That worker recreates local.resp as an empty
' ObjectList document, makes sure sourceList holds a "local" list, then lets the recursive
' searchDirectory prepend one ObjectElement per valid zip. It then saves the list and rebuilds the
' local tree branch through loadFromSource. loadDetails fills the Details tab. download() then
' builds tvDownload, where tvDownload_AfterSelect decides whether btnOKDownload may hand an
' ObjectItemDownload to populateDownloadList. The flags blLocalSearch and blSearching carry the
' running/stop state between handlers and loops.
Imports System.Threading
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports C1.C1Zip
Imports System.Xml
Imports ElvaRia.LearningObjects
Imports Lucene.Net.Analysis.Standard
Imports Lucene.Net.Index
Imports Lucene.Net.Documents
Imports Lucene.Net.QueryParsers
Imports Lucene.Net.Search
Imports ElvaRiaPackageUtil

Partial Public Class Manager
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Acts as a start/stop toggle keyed on blLocalSearch. The stop branch aborts the worker
    ''' without waiting for it and resets the button image and flag at once; localSearchStart's
    ''' Finally resets the same two values when the aborted thread unwinds. The worker sets
    ''' ImageIndex 1 while it runs.
    ''' </summary>
    Private Sub btnLocalLoad_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLocalLoad.Click
        If blLocalSearch Then
            ' searchDirectory writes a percentage into Value, so the bar's range is 0 to 100.
            prgLocalProgress.Maximum = 100

            If thdLocalSearch IsNot Nothing Then
                Try
                    ' The abort surfaces in localSearchStart as ThreadAbortException, which it
                    ' rethrows so its Finally still runs; any exception from Abort itself is
                    ' ignored here.
                    thdLocalSearch.Abort()
                Catch
                End Try
            End If

            btnLocalLoad.ImageIndex = 0
            blLocalSearch = False
        Else
            ' Directory.Exists returns False for an empty or missing path, so searchDirectory is
            ' never started on a root that does not exist.
            If Not Directory.Exists(txtLocalSource.Text) Then
                MsgBox("Please enter a vaild path.", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "ElvaRia Learning Object Manager")
                Exit Sub
            End If

            ' Any earlier worker is aborted and waited for, so that only one scan writes local.resp
            ' at a time and its Finally cannot clear the flag of the new scan.
            If thdLocalSearch IsNot Nothing Then
                Try
                    thdLocalSearch.Abort()
                    thdLocalSearch.Join()
                Catch
                End Try
            End If

            ' The flag is set before Start, so a click that arrives while the thread is starting
            ' already takes the stop branch.
            blLocalSearch = True

            thdLocalSearch = New Thread(AddressOf localSearchStart)
            thdLocalSearch.Start()
        End If
    End Sub

    ''' <summary>
    ''' Depth-first: every subdirectory is searched before the zip files of the current directory,
    ''' and each new entry is prepended, so files handled later appear earlier in local.resp.
    ''' Progress moves only while looping over the direct children of the root in txtLocalSource.
    ''' With four subfolders the bar reads 25, 50, 75 and 100 as each one is entered. With no
    ''' subfolders it is not moved here. Errors for a single subdirectory or file are written to the
    ''' console, and the scan goes on.
    ''' </summary>
    Private Sub searchDirectory(ByVal lpParentDirPath As String)
        Dim intFoundObjects As Integer = 0
        Dim intSubDirs As Integer = 0
        Dim cblObject As ObjectList = Nothing
        Dim dirSource As IO.DirectoryInfo = Nothing
        Dim dirInfo As IO.DirectoryInfo = Nothing
        Dim dirParentInfo As IO.DirectoryInfo = Nothing
        Dim fiResponse As IO.FileInfo = Nothing

        Try
            ' localSearchStart registers the "local" list before calling this; if the lookup still
            ' returns Nothing, the whole call does nothing.
            cblObject = sourceList.GetObjectList("local")
            If cblObject Is Nothing Then
                Exit Sub
            End If
            ' ReadXml and XmlDocument.Load below both read this file, so it must already exist
            ' with a root element, as localSearchStart writes it.
            fiResponse = New IO.FileInfo(IO.Path.Combine(TempLOFilesPath, "local.resp"))

            ' Trailing separators are trimmed on both paths so the FullName comparison below
            ' matches the root whether or not the text box ends in a backslash.
            dirParentInfo = New IO.DirectoryInfo(lpParentDirPath.TrimEnd(IO.Path.DirectorySeparatorChar))

            Try
                dirSource = New IO.DirectoryInfo(txtLocalSource.Text.TrimEnd(IO.Path.DirectorySeparatorChar))
                ' The count of direct subfolders is the denominator for the progress percentage.
                intSubDirs = dirParentInfo.GetDirectories.Length
                ' If subdirectories exist, search.
                For Each dirInfo In dirParentInfo.GetDirectories
                    Try
                        ' The True argument ignores case, so this is true only while iterating the
                        ' children of the source root itself, not of deeper folders.
                        If String.Compare(dirParentInfo.FullName, dirSource.FullName, True) = 0 Then
                            intFoundObjects += 1

                            Try
                                ' CInt rounds the ratio, e.g. 1 of 3 gives 33.33 and then 33. An
                                ' exception from setting Value is logged and does not stop the
                                ' loop.
                                prgLocalProgress.Value = CInt(intFoundObjects / intSubDirs * 100)
                            Catch ex As Exception
                                Console.WriteLine(ex.ToString)
                            End Try
                        End If

                        ' Progress is set before descending, so 100 is shown when the last
                        ' subfolder is entered, not when it is finished.
                        searchDirectory(dirInfo.FullName)

                    Catch ex As System.Exception
                        Console.WriteLine(ex.ToString)
                    End Try
                Next
            Catch ex As Exception
                Console.WriteLine(ex.ToString)
            End Try
            ' now search for files in this directory
            For Each fiItem As IO.FileInfo In dirParentInfo.GetFiles("*.zip")
                Dim blUpdatedResponse As Boolean = False
                Dim blValidLORAZip As Boolean = False
                Dim strObjectID As String = String.Empty
                Dim fiLocalZip As System.IO.FileInfo = Nothing
                Dim dsResponse As DataSet = Nothing
                Dim xmlResponseDoc As XmlDocument = Nothing
                Dim xmlResponseFiles As XmlElement = Nothing
                Dim xmlResponseNode As XmlElement = Nothing
                Dim c1zResponse As C1ZipFile = Nothing
                Dim blObject As ObjectItem = Nothing

                Try
                    ' The file name minus its extension is the object ID, e.g. "abc123.zip" gives
                    ' "abc123".
                    strObjectID = System.IO.Path.GetFileNameWithoutExtension(fiItem.FullName)

                    ' A zip whose ID the local list already holds is skipped entirely: it is not
                    ' opened, recorded or copied.
                    If cblObject.GetObject(strObjectID) Is Nothing Then
                        blValidLORAZip = False

                        ' The zip is opened only to look for a manifest entry; it is closed in the
                        ' Finally below.
                        c1zResponse = New C1ZipFile()
                        c1zResponse.Open(fiItem.FullName)

                        blObject = New ObjectItem
                        For Each objEntry As C1.C1Zip.C1ZipEntry In c1zResponse.Entries
                            ' EndsWith matches a manifest at any folder depth, and the first match
                            ' wins. The entry is extracted as <ID>.xml into TempLOFilesPath, the
                            ' same folder set as StatusDirectory, and Load(False)'s Boolean result
                            ' decides whether the zip counts as valid.
                            If objEntry.FileName.EndsWith("imsmanifest.xml") Then
                                c1zResponse.Entries.Extract(objEntry.FileName, Path.Combine(TempLOFilesPath, strObjectID + ".xml"))
                                blObject.ID = strObjectID
                                blObject.StatusDirectory = TempLOFilesPath
                                blValidLORAZip = blObject.Load(False)
                                Exit For
                            ElseIf objEntry.FileName.EndsWith("index.html") Or _
                            objEntry.FileName.EndsWith("index.htm") Or _
                            objEntry.FileName.EndsWith("default.htm") Or _
                            objEntry.FileName.EndsWith("default.html") Then

                            End If
                        Next

                        ' A zip with no manifest, or whose Load returned False, is neither
                        ' recorded nor copied.
                        If blValidLORAZip Then
                            dsResponse = New DataSet
                            ' A file holding only the empty ObjectList root reads as zero tables,
                            ' which is the case for the first valid zip of a scan.
                            dsResponse.ReadXml(fiResponse.FullName)

                            If dsResponse.Tables.Count = 0 Then
                                blUpdatedResponse = True
                            ElseIf dsResponse.Tables(0).Select("LoraxIdentifier = '" & strObjectID.Replace("'", "''") & "'").Length = 0 Then
                                blUpdatedResponse = True
                            End If

                            If blUpdatedResponse Then
                                xmlResponseDoc = New XmlDocument
                                ' The file is reloaded as an XmlDocument so the new ObjectElement
                                ' can be prepended under the root. It gets the same seven
                                ' children, in the same order, that CreateResponseItem builds,
                                ' with VersionDate and Location left empty.
                                xmlResponseDoc.Load(fiResponse.FullName)

                                xmlResponseNode = xmlResponseDoc.CreateElement("ObjectElement")
                                ' Set the node in the document
                                xmlResponseDoc.DocumentElement.PrependChild(xmlResponseNode)

                                xmlResponseFiles = xmlResponseDoc.CreateElement("LORAXTitle")
                                xmlResponseFiles.InnerText = blObject.Name
                                xmlResponseNode.AppendChild(xmlResponseFiles)

                                xmlResponseFiles = xmlResponseDoc.CreateElement("LoraxIdentifier")
                                xmlResponseFiles.InnerText = strObjectID
                                xmlResponseNode.AppendChild(xmlResponseFiles)

                                xmlResponseFiles = xmlResponseDoc.CreateElement("LORAXVersionID")
                                xmlResponseFiles.InnerText = blObject.VersionID
                                xmlResponseNode.AppendChild(xmlResponseFiles)

                                xmlResponseFiles = xmlResponseDoc.CreateElement("LORAXVersionDate")
                                xmlResponseFiles.InnerText = ""
                                xmlResponseNode.AppendChild(xmlResponseFiles)

                                xmlResponseFiles = xmlResponseDoc.CreateElement("LORAXLocation")
                                xmlResponseFiles.InnerText = ""
                                xmlResponseNode.AppendChild(xmlResponseFiles)

                                xmlResponseFiles = xmlResponseDoc.CreateElement("LORAXMetaData")
                                xmlResponseFiles.InnerText = blObject.Category
                                xmlResponseNode.AppendChild(xmlResponseFiles)

                                xmlResponseFiles = xmlResponseDoc.CreateElement("FileSize")
                                xmlResponseFiles.InnerText = blObject.FileSize
                                xmlResponseNode.AppendChild(xmlResponseFiles)

                                ' Save the document to a file.
                                xmlResponseDoc.Save(fiResponse.FullName)
                            End If

                            ' The zip is copied under its own name into the folder holding
                            ' local.resp, i.e. TempLOFilesPath, overwriting an earlier copy. When
                            ' the scanned file already is that path (exact, case-sensitive
                            ' comparison), no copy is made.
                            fiLocalZip = New IO.FileInfo(IO.Path.Combine(fiResponse.Directory.FullName, fiItem.Name))
                            If String.Compare(fiItem.FullName, fiLocalZip.FullName) = 0 Then
                            Else
                                fiItem.CopyTo(fiLocalZip.FullName, True)
                            End If
                        End If
                    End If
                Catch ex As Exception
                    Console.WriteLine(ex.ToString)
                Finally
                    ' Runs for every zip, including failed ones, so each DataSet and zip handle is
                    ' released before the next file.
                    If dsResponse IsNot Nothing Then
                        dsResponse.Dispose()
                    End If

                    If c1zResponse IsNot Nothing Then
                        c1zResponse.Close()
                    End If
                End Try
            Next
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Category nodes are left alone. For an object node, each row of lvDownloads is selected only
    ''' if column 0 equals the object's ID and column 3 equals its destination category name, and
    ''' every other row is deselected. An exception on one row is ignored.
    ''' </summary>
    Private Sub tvCVCategories_AfterSelect(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvCVCategories.AfterSelect
        If DirectCast(e.Node, CVTreeNode).GetNodeType = CVNodeType.CVCategory Then
            ' Do nothing, it should already be setup from the treeview build
            Exit Sub
        End If

        For Each dgdItem As ListViewItem In lvDownloads.Items
            Dim ctnTemp As CVTreeNode = DirectCast(e.Node, CVTreeNode)

            If ctnTemp.GetNodeType = CVNodeType.CVObject Then
                Try
                    ' update download grid to always match
                    If dgdItem.SubItems(0).Text = ctnTemp.CVObject.ID And _
                        dgdItem.SubItems(3).Text = ctnTemp.CVObject.DestinationCategory.CategoryName Then
                        dgdItem.Selected = True
                    Else
                        dgdItem.Selected = False
                    End If

                Catch ex As Exception

                End Try
            End If
        Next
    End Sub

    Private Sub miResume_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miResume.Click
    End Sub

    ''' <summary>
    ''' If loadDetails throws, the exception is swallowed here and the tab stays where it was,
    ''' because the switch comes after the call.
    ''' </summary>
    Private Sub tvObjects_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tvObjects.DoubleClick
        Dim cvnCurrentNode As CVTreeNode = DirectCast(tvObjects.SelectedNode, CVTreeNode)
        Try
            loadDetails(cvnCurrentNode.CVObject)
            tbcManager.SelectedTab = tabDetails
        Catch ex As System.Exception

        End Try
    End Sub

    ''' <summary>
    ''' Runs on the worker started by btnLocalLoad_Click. The order matters: local.resp is recreated
    ''' empty before the scan, so only this scan's zips are written to it. The list is saved and the
    ''' local branch cleared before loadFromSource reads the list back into the tree.
    ''' ThreadAbortException is rethrown so the thread ends aborted while Finally still restores the
    ''' button and flag; other exceptions are only logged.
    ''' </summary>
    Sub localSearchStart()
        Dim strResponseFile As String = String.Empty
        Dim strTargetDirectory As String = String.Empty
        Dim strSourceDirectory As String = String.Empty
        Dim xmlResponseDoc As XmlDocument = Nothing
        Dim xmlDeclaration As XmlDeclaration = Nothing
        Dim xmlDocumentRoot As XmlElement = Nothing
        Dim lpAddressDetails As WebAddressDetails = Nothing
        Dim cblObject As ObjectList = Nothing

        Try
            btnLocalLoad.ImageIndex = 1

            ' Names the same file that searchDirectory builds with Path.Combine, so both work on
            ' one local.resp.
            strResponseFile = TempLOFilesPath + "\local.resp"
            strTargetDirectory = txtServer.Text
            strSourceDirectory = System.IO.Path.GetFullPath(txtLocalSource.Text)

            ' Empty response file
            Try
                If IO.File.Exists(strResponseFile) Then
                    ' The attribute is reset first because File.Delete fails on a read-only file.
                    IO.File.SetAttributes(strResponseFile, IO.FileAttributes.Normal)
                    IO.File.Delete(strResponseFile)
                End If
            Catch ex As Exception
                Console.WriteLine(ex.ToString)
            End Try

            Try
                xmlResponseDoc = New XmlDocument
                xmlDeclaration = xmlResponseDoc.CreateXmlDeclaration("1.0", "utf-8", Nothing)
                ' On a document with no element yet, DocumentElement is Nothing, so InsertBefore
                ' appends the declaration as the first node and the root is appended after it.
                xmlResponseDoc.InsertBefore(xmlDeclaration, xmlResponseDoc.DocumentElement)
                xmlDocumentRoot = xmlResponseDoc.CreateElement("ObjectList")
                xmlResponseDoc.AppendChild(xmlDocumentRoot)

                ' The saved file is just the declaration and an empty ObjectList root, which
                ' searchDirectory's ReadXml and Load expect to find.
                xmlResponseDoc.Save(strResponseFile)
            Catch ex As Exception
                Console.WriteLine(ex.ToString)
            End Try

            lpAddressDetails = New WebAddressDetails(strTargetDirectory)

            ' When no "local" list exists yet, one is built over TempLOFilesPath\local.resp and
            ' added to sourceList before searchDirectory runs, because searchDirectory exits if
            ' this lookup returns Nothing.
            cblObject = sourceList.GetObjectList("local")
            If cblObject Is Nothing Then
                cblObject = New ObjectList(TempLOFilesPath + "\", "local.resp")
                cblObject.ObjectType = "Local Source"
                cblObject.ServerName = "local"
                cblObject.WebAddressDetails = New WebAddressDetails
                sourceList.Add(cblObject)

                lpAddressDetails.UserName = ""
                lpAddressDetails.Password = ""

            Else
                cblObject.WebAddressDetails.ServerName = "local"
            End If

            ' search local folder
            searchDirectory(strSourceDirectory)

            ' The list is saved and its Found/NotFound counters zeroed before the tree is rebuilt
            ' from it.
            cblObject.Save(False, False)
            cblObject.Found = 0
            cblObject.NotFound = 0

            ' The local branch is emptied first so loadFromSource does not add its items next to
            ' the previous scan's nodes.
            If localNode.GetNodeCount(False) <> 0 Then
                localNode.Nodes.Clear()
            End If

            ' The item range is inclusive, 0 through NumberOfObjectItems - 1.
            loadFromSource(cblObject, 0, cblObject.NumberOfObjectItems - 1, True, True)

            prgLocalProgress.Value = 100
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As System.Exception
            Console.WriteLine(ex.ToString)
        Finally
            btnLocalLoad.ImageIndex = 0
            blLocalSearch = False
        End Try
    End Sub

    ''' <summary>
    ''' Builds the same ObjectElement shape as searchDirectory, but only the title and ID are
    ''' filled: VersionID, VersionDate, Location and MetaData are empty and FileSize is "0". xmlDoc
    ''' must already have a root element, because the node is prepended as its first child.
    ''' </summary>
    Sub CreateResponseItem(ByRef xmlDoc As XmlDocument, ByVal objectId As String, ByVal name As String)
        Dim xmlResponseNode As XmlElement
        Dim xmlResponseFiles As XmlElement

        xmlResponseNode = xmlDoc.CreateElement("ObjectElement")
        ' Set the node in the document
        xmlDoc.DocumentElement.PrependChild(xmlResponseNode)

        xmlResponseFiles = xmlDoc.CreateElement("LORAXTitle")
        xmlResponseFiles.InnerText = name
        xmlResponseNode.AppendChild(xmlResponseFiles)

        xmlResponseFiles = xmlDoc.CreateElement("LoraxIdentifier")
        xmlResponseFiles.InnerText = objectId
        xmlResponseNode.AppendChild(xmlResponseFiles)

        xmlResponseFiles = xmlDoc.CreateElement("LORAXVersionID")
        xmlResponseFiles.InnerText = ""
        xmlResponseNode.AppendChild(xmlResponseFiles)

        xmlResponseFiles = xmlDoc.CreateElement("LORAXVersionDate")
        xmlResponseFiles.InnerText = ""
        xmlResponseNode.AppendChild(xmlResponseFiles)

        xmlResponseFiles = xmlDoc.CreateElement("LORAXLocation")
        xmlResponseFiles.InnerText = ""
        xmlResponseNode.AppendChild(xmlResponseFiles)

        xmlResponseFiles = xmlDoc.CreateElement("LORAXMetaData")
        xmlResponseFiles.InnerText = ""
        xmlResponseNode.AppendChild(xmlResponseFiles)

        xmlResponseFiles = xmlDoc.CreateElement("FileSize")
        xmlResponseFiles.InnerText = CStr(0)
        xmlResponseNode.AppendChild(xmlResponseFiles)
    End Sub

    ''' <summary>
    ''' Fills the Details tab for one object and lists the library categories whose videos carry its
    ''' ID. Metadata is loaded on demand. Any exception is rethrown to the caller after the Finally
    ''' disposes the database and dataset. txtServerAddress, txtLoraxID and txtLocalCache set here
    ''' are later read by tvDownload_AfterSelect and btnOKDownload to find the object again.
    ''' </summary>
    Private Sub loadDetails(ByVal objItem As ObjectItem)
        Dim strSQL As String = String.Empty
        Dim libDetailsDatabase As Database = Nothing
        Dim dsDetails As ElvaRiaVideo = Nothing

        Try
            If Not objItem.HasMetadata Then
                objItem.Load(False)
            End If

            dsDetails = New ElvaRiaVideo
            ' With constraints off, Fill does not raise when rows break the typed dataset's keys
            ' or relations, since only CV_Categories is filled.
            dsDetails.EnforceConstraints = False

            libDetailsDatabase = New Database(Me.LibraryDatabasePath)

            ' Quotes in the ID are doubled, and no % is added, so the LIKE works as an equality
            ' test unless the ID itself holds % or _ wildcards.
            strSQL = String.Format("SELECT DISTINCT a.* FROM CV_Categories a, CV_Videos b WHERE a.ID = b.CategoryID AND b.ItemCode LIKE '{0}' ", objItem.ID.Replace("'", "''"))
            libDetailsDatabase.Fill(dsDetails, dsDetails.CV_Categories.TableName, strSQL)

            btnDownload.Show()
            btnDownloadNow.Enabled = True

            ' Find details
            lblTitle.Text = objItem.Name
            txtLoraxID.Text = objItem.ID
            txtCategory.Text = objItem.Category
            txtSubCategories.Text = objItem.SubCategories
            txtVersionID.Text = objItem.VersionID
            txtVersionDate.Text = objItem.VersionDate
            txtCatalogue.Text = objItem.Catalogue
            txtProducer.Text = objItem.Producer
            txtDescription.Text = objItem.Description
            txtTags.Text = objItem.Tags
            Try
                ' Any exception reading the server name, for example when there are no address
                ' details, leaves the field blank instead of aborting the whole load.
                txtServerAddress.Text = objItem.WebAddressDetails.ServerName
            Catch ex As Exception
                txtServerAddress.Text = ""
            End Try
            txtLocalCache.Text = objItem.StatusDirectory

            ' Add list of available CV Categories that this item belongs to.
            lvElvaRiaCategories.Items.Clear()

            For Each dtrCategory As ElvaRiaVideo.CV_CategoriesRow In dsDetails.CV_Categories.Rows
                Dim dgiItem As ListViewItem = Nothing

                Try
                    ' The first column holds the category ID, which
                    ' lvElvaRiaCategories_DoubleClick passes to findNodeByLoraxId.
                    dgiItem = lvElvaRiaCategories.Items.Add(dtrCategory.ID)
                    dgiItem.SubItems.Add(dtrCategory.CategoryTitle)
                Catch ex As Threading.ThreadAbortException
                    Throw ex
                Catch ex As Exception
                End Try
            Next
        Catch ex As Threading.ThreadAbortException
            ' ThreadAbortException and all other exceptions are rethrown alike; callers such as
            ' tvObjects_DoubleClick decide whether to swallow them.
            Throw ex
        Catch ex As Exception
            Throw ex
        Finally
            If libDetailsDatabase IsNot Nothing Then
                libDetailsDatabase.Dispose()
            End If
            If dsDetails IsNot Nothing Then
                dsDetails.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Switches to the category chooser (Panel2 shown, Panel3 hidden) and rebuilds tvDownload from
    ''' globalDataset after loadDataset refreshes it. The root is "My Library" with category ID 0,
    ''' then its subcategories, then nodes for the object named in txtLoraxID, so loadDetails must
    ''' already have run. Selecting the root runs tvDownload_AfterSelect, which keeps OK disabled
    ''' until a category is chosen.
    ''' </summary>
    Private Sub download()
        btnDownloadNow.Hide()
        Panel2.Show()
        Panel2.Enabled = True
        Panel3.Hide()
        Panel3.Enabled = False

        tvDownload.Nodes.Clear()

        ' load and do tv 
        loadDataset()

        Dim ctnMyLibraryNode As New CVTreeNode(New CVCategory(0, "My Library"))
        ctnMyLibraryNode.ImageIndex = 2
        ctnMyLibraryNode.SelectedImageIndex = 2
        tvDownload.Nodes.Add(ctnMyLibraryNode)

        addSubCategory(globalDataset, ctnMyLibraryNode, 0, False)

        addObject(globalDataset, ctnMyLibraryNode, txtLoraxID.Text)
        tvDownload.ExpandAll()
        tvDownload.SelectedNode = tvDownload.Nodes(0)
    End Sub

    ''' <summary>
    ''' While searchObjects runs, its DoEvents lets this click be handled; clearing blSearching
    ''' makes its loops exit at their next check.
    ''' </summary>
    Private Sub btnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSearch.Click

        If blSearching Then
            blSearching = False
        Else
            searchObjects()
        End If
    End Sub

    Private Sub lvSearch_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lvSearch.DoubleClick
        If lvSearch.SelectedItems.Count > 0 Then
            tbcManager.SelectedTab = tabDetails

            ' Tag holds the ObjectItem that searchObjects stored for the row.
            loadDetails(DirectCast(lvSearch.SelectedItems(0).Tag, ObjectItem))

        End If

    End Sub

    Private Sub lvDownloads_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lvDownloads.DoubleClick
        If lvDownloads.SelectedItems.Count > 0 Then
            tbcManager.SelectedTab = tabOverview
        End If
    End Sub

    Private Sub btnDownloadNow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDownloadNow.Click
        download()
    End Sub

    ''' <summary>
    ''' Every tab change closes the category chooser and shows the Download Now button again.
    ''' Details are reloaded from the tree selection when moving to Overview or when no object is
    ''' loaded yet, and only for object nodes.
    ''' </summary>
    Private Sub tbcManager_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbcManager.SelectedIndexChanged
        Panel2.Hide()
        Panel2.Enabled = False
        Panel3.Show()
        Panel3.Enabled = True
        btnDownloadNow.Show()

        If tbcManager.SelectedTab Is tabOverview Or txtLoraxID.Text = "" Then
            Dim ctnNode As CVTreeNode = DirectCast(tvObjects.SelectedNode, CVTreeNode)

            If ctnNode IsNot Nothing AndAlso ctnNode.GetNodeType = CVNodeType.CVObject Then
                loadDetails(ctnNode.CVObject)
            End If
        End If
    End Sub

    Private Sub lvDownloads_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lvDownloads.SelectedIndexChanged
        If lvDownloads.SelectedIndices.Count > 0 Then
            ' The index of the first selected row is used as the index into downloadList, so the
            ' list view rows must stay in downloadList's order.
            tvObjects.SelectedNode = findNodeByCategoryName(DirectCast(tvObjects.Nodes(0), CVTreeNode), downloadList.GetObject(lvDownloads.SelectedIndices(0)), True)
            tvCVCategories.SelectedNode = findNode(DirectCast(tvCVCategories.Nodes(0), CVTreeNode), downloadList.GetObject(lvDownloads.SelectedIndices(0)))
        End If
    End Sub

    Private Sub btnOKDownload_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOKDownload.Click
        ' Go back to downloads tab.
        ' Do download.
        Dim blObject As ObjectItem = sourceList.GetObjectList(txtServerAddress.Text).GetObject(txtLoraxID.Text)
        ' The list is found by the server name shown in txtServerAddress and the object by
        ' txtLoraxID; the download takes that object's address details.
        Dim blDownloadObject As New ObjectItemDownload(txtLoraxID.Text, lblTitle.Text, blObject.WebAddressDetails)
        Dim ctnNode As CVTreeNode = DirectCast(tvDownload.SelectedNode, CVTreeNode)

        ' tvDownload_AfterSelect enables OK only while a category node with no object children is
        ' selected, so this cast yields that category.
        blDownloadObject.DestinationCategory = ctnNode.CVCategory
        blDownloadObject.StatusDirectory = txtLocalCache.Text
        ' Only if Load(False) returns True is the item added to the download list and blDownload
        ' set; in either case the panels go back to the details view.
        If blDownloadObject.Load(False) Then
            tbcManager.SelectedTab = tabDownloads

            populateDownloadList(blDownloadObject)
            blDownload = True
        Else
            MsgBox("Could not find file to download. Try refreshing from the Learning Objects Server.", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Learning Object Manager")
        End If

        Panel2.Hide()
        Panel2.Enabled = False
        Panel3.Show()
        Panel3.Enabled = True
    End Sub

    Private Sub btnCancelDownload_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancelDownload.Click
        Panel2.Hide()
        Panel2.Enabled = False
        Panel3.Show()
        Panel3.Enabled = True
        btnDownloadNow.Show()
    End Sub

    Private Sub tvDownload_AfterSelect(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvDownload.AfterSelect

        ' The root node ("My Library") cannot be a target.
        If tvDownload.SelectedNode.Parent Is Nothing Then
            lblNodeSelection.Text = "Please select a category below."
            btnOKDownload.Enabled = False
            Exit Sub
        End If

        Dim lpzip As ObjectList = sourceList.GetObjectList(txtServerAddress.Text)

        If lpzip Is Nothing Then
            Exit Sub
        End If

        Dim blObject As ObjectItem = lpzip.GetObject(txtLoraxID.Text)

        ' The label and disabled button are set to the "already exists" state first; only the
        ' check below may replace them.
        lblNodeSelection.Text = lblTitle.Text + " already exists in " + tvDownload.SelectedNode.Text + "." + vbCrLf + vbCrLf + "Please select another category."
        btnOKDownload.Enabled = False

        'Check if the category already holds videos
        If DirectCast(tvDownload.SelectedNode, CVTreeNode).GetNodeType = CVNodeType.CVObject Then
            ' Choosing an object node moves the selection to its parent category, which runs this
            ' handler again for that category.
            tvDownload.SelectedNode = tvDownload.SelectedNode.Parent
            Exit Sub
        Else
            ' A category that already holds any object node is refused, e.g. picking "Maths" with
            ' an object child shows "<title> already exists in Maths."
            For Each ctnChild As CVTreeNode In tvDownload.SelectedNode.Nodes
                If ctnChild.GetNodeType = CVNodeType.CVObject Then
                    Exit Sub
                End If
            Next
        End If

        lblNodeSelection.Text = "Click OK to Download and Import into " + tvDownload.SelectedNode.Text + "."
        btnOKDownload.Enabled = True
    End Sub

    Private Sub txtSearch_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtSearch.KeyDown
        ' Enter starts a search unless one is already running.
        If e.KeyCode = Keys.Enter AndAlso Not blSearching Then
            searchObjects()
        End If
    End Sub

    ''' <summary>
    ''' Matching is a case-insensitive substring test: the text and each field are upper-cased, and
    ''' a match in any field whose checkbox is ticked adds the row. An empty search text matches
    ''' every object, because IndexOf("") returns 0. Lists are searched when all sources are checked
    ''' or their ObjectType equals the combo text. An exception on one object skips only that
    ''' object. DoEvents after each item keeps the form responsive and lets the Stop click take
    ''' effect.
    ''' </summary>
    Private Sub searchObjects()
        Dim upSearchString As String = txtSearch.Text.ToUpper
        Dim lvItem As ListViewItem
        Dim lpzip As ObjectList
        Dim blObject As ObjectItem

        lvSearch.Items.Clear()

        blSearching = True

        btnSearch.Text = "Stop Search"
        btnSearch.Select()

        ' The number of lists is read once when the loop starts.
        For intA As Integer = 0 To sourceList.NumberOfObjectLists - 1
            If Not blSearching Then
                Exit For
            End If

            SyncLock sourceList
                lpzip = sourceList.GetObjectList(intA)
            End SyncLock

            If chkAllSources.Checked Or lpzip.ObjectType = sourceComboBox.Text Then
                If lpzip Is Nothing Then
                    Exit For
                End If

                Try
                    ' Only the LoadedCount items loaded so far are searched; a Nothing item ends
                    ' this list.
                    For intB As Integer = 0 To lpzip.LoadedCount - 1
                        If Not blSearching Then
                            Exit For
                        End If
                        SyncLock lpzip
                            blObject = lpzip.GetObject(intB)
                        End SyncLock
                        If blObject Is Nothing Then
                            Exit For
                        End If
                        Try
                            If (blObject.ID.ToUpper.IndexOf(upSearchString) <> -1 And chkLoraxID.Checked) Or _
                                (blObject.Name.ToUpper.IndexOf(upSearchString) <> -1 And chkTitle.Checked) Or _
                                (blObject.Description.ToUpper.IndexOf(upSearchString) <> -1 And chkDescription.Checked) Or _
                                (blObject.Tags.ToUpper.IndexOf(upSearchString) <> -1 And chkTags.Checked) Or _
                                (blObject.Category.ToUpper.IndexOf(upSearchString) <> -1 And chkCategories.Checked) Then

                                lvItem = lvSearch.Items.Add(blObject.ID)
                                lvItem.SubItems.Add(blObject.Name)
                                lvItem.SubItems.Add(blObject.Category)
                                lvItem.SubItems.Add(blObject.Tags)
                                lvItem.Tag = blObject
                            End If
                        Catch
                        End Try

                        Application.DoEvents()
                    Next
                Catch
                End Try
            End If
        Next
        txtSearch.Select()

        ' The flag and caption are reset whether the loops finished or were stopped.
        blSearching = False
        btnSearch.Text = "Search"
    End Sub

    Private Sub miObjectDetails_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miObjectDetails.Click
        Dim cvnCurrentNode As CVTreeNode = DirectCast(tvObjects.SelectedNode, CVTreeNode)

        ' Only object nodes open the Details tab.
        If cvnCurrentNode.GetNodeType = CVNodeType.CVObject Then
            tbcManager.SelectedTab = tabDetails
            loadDetails(cvnCurrentNode.CVObject)
        End If
    End Sub

    Private Sub miObjectDownload_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miObjectDownload.Click
        Dim cvnCurrentNode As CVTreeNode = DirectCast(tvObjects.SelectedNode, CVTreeNode)

        ' download() runs for any node type; for an object node the details are loaded first, so
        ' txtLoraxID names that object.
        If cvnCurrentNode.GetNodeType = CVNodeType.CVObject Then
            tbcManager.SelectedTab = tabDetails
            loadDetails(cvnCurrentNode.CVObject)
        End If
        download()
    End Sub

    Private Sub lvElvaRiaCategories_DoubleClick(ByVal sender As Object, _
    ByVal e As System.EventArgs) Handles lvElvaRiaCategories.DoubleClick
        If lvElvaRiaCategories.SelectedItems.Count = 0 Then
            Exit Sub
        End If

        ' The row's first column holds the category ID; the node is searched from the root of
        ' tvCVCategories together with the current object ID.
        tvCVCategories.SelectedNode = findNodeByLoraxId(DirectCast(tvCVCategories.Nodes(0), CVTreeNode), txtLoraxID.Text, lvElvaRiaCategories.SelectedItems(0).Text)

        tbcManager.SelectedTab = tabOverview
        tvCVCategories.Select()
    End Sub

    Private Sub AssignButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AssignButton.Click
        ' Both trees need a selection, and the target must be a category node, before importObject
        ' gets the object node and the category node.
        If Not tvCVCategories.SelectedNode Is Nothing And _
        Not tvObjects.SelectedNode Is Nothing Then
            If DirectCast(tvCVCategories.SelectedNode, CVTreeNode).GetNodeType = CVNodeType.CVCategory Then
                importObject(DirectCast(tvObjects.SelectedNode, CVTreeNode), DirectCast(tvCVCategories.SelectedNode, CVTreeNode))
            End If
        End If
    End Sub

    Private Sub lnkRefreshTreeView_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkRefreshTreeView.LinkClicked
        ' The dataset is reloaded before the category tree is rebuilt from it.
        loadDataset()
        refreshCVCategories()
    End Sub

    ''' <summary>
    ''' Rebuilds sourceList from the .resp files in TempLOFilesPath, skipping local.resp, which the
    ''' local scan owns. Each file becomes a "LORAX Proxy Server" list whose server name is the file
    ''' name with ".resp" removed, e.g. "server1.resp" gives "server1". After Load(False, True), the
    ''' thread polls IsDownloaded every 10 ms and blocks until it is True; only then are the loaded
    ''' items passed to loadFromSource. The source combo and connect button stay disabled until
    ''' every file is done.
    ''' </summary>
    Sub firstload()
        sourceComboBox.Enabled = False
        btnLoraxConnect.Enabled = False

        ' Show message to the user: let them know that response files are being loaded.
        lblStatus.Text = "Loading ..."

        sourceList = New ObjectSourceList
        Dim diResponses As New IO.DirectoryInfo(TempLOFilesPath)
        Dim cblList As ObjectList
        For Each fiResponse As IO.FileInfo In diResponses.GetFiles("*.resp")
            If fiResponse.Name = "local.resp" Then

            Else
                cblList = New ObjectList(fiResponse.DirectoryName + "\", fiResponse.Name)
                cblList.ObjectType = "LORAX Proxy Server"
                cblList.WebAddressDetails = New WebAddressDetails(fiResponse.Name.Replace(".resp", ""))
                cblList.ServerName = fiResponse.Name.Replace(".resp", "")
                sourceList.Add(cblList)

                cblList.Found = 0
                cblList.NotFound = 0
                cblList.Load(False, True)

                If loraxNode.GetNodeCount(False) <> 0 Then
                    loraxNode.Nodes.Clear()
                End If

                While Not cblList.IsDownloaded
                    Threading.Thread.Sleep(10)
                End While

                loadFromSource(cblList, 0, cblList.LoadedCount - 1, False, False)
            End If
        Next

        sourceComboBox.Enabled = True
        btnLoraxConnect.Enabled = True

        ' GetNodeCount(True) counts nodes at all depths; with one node or none, the status asks
        ' the user to connect.
        If tvObjects.GetNodeCount(True) > 1 Then
            lblStatus.Text = "Load Complete"
        Else
            ' Show message to the user: no objects have been found.
            lblStatus.Text = "Click to connect"
        End If

    End Sub

End Class
