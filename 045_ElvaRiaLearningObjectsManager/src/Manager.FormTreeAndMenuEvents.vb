' Runs the main manager form. Load checks the publisher setup, loads category and object data,
' builds the two "Learning Objects" root nodes and starts the connect, local-load and download
' threads. tvObjects is the source tree and shows either the Lorax root or the local root,
' depending on sourceComboBox. Nodes dragged from it onto a category in tvCVCategories go to
' importObject, which builds ObjectItemDownload entries and either writes them to the database
' (local source) or queues them with populateDownloadList. Rows of lvDownloads are mapped to
' downloadList by index under SyncLock downloadList, and the blDownload and blShutdown flags are
' set from the button and the closing handler.
Imports System.Threading
Imports Microsoft.Win32

Partial Public Class Manager
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Order matters: data is loaded before the root nodes and downloadList exist, and the three
    ''' threads start only after those fields are assigned.
    ''' </summary>
    Private Sub frmMainManager_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'Check whether Publisher is installed correctly
        Dim cvNetEx As ElvaRiaPackageUtil.CvNetEx = Nothing
        ' The helper is only used for the publisher-server check below.
        cvNetEx = New ElvaRiaPackageUtil.CvNetEx

        'Must run the program on publisher PC otherwise the LoraxID won't work 
        If (LibraryDataPath.Length = 0 Or LibraryDatabasePath.Length = 0) Then

            Dim result As Boolean = cvNetEx.IsLocalLibraryServer()
            If (result = False) Then
                MsgBox("ElvaRia Publisher Service's IP address is not found in the registry. Please install ElvaRia Publisher first.")
            End If


        End If
        txtServer.Text = GetLoraxServerAddress()

        'Load ElvaRia Categories and Object Data
        LoadTempLoDataPath()
        loadDataset()
        refreshCVCategories()

        'Setting up text for ElvaRia Library and Publisher Categories
        glElvaRiaLibrary.Text = "ElvaRia Publisher"
        glElvaRiaLibraryDownload.Text = "ElvaRia Publisher"
        glCompletedList.Text = "Completed Downloads"
        glDownloadList.Text = "Queued Downloads"
        glLearningObjects.Text = "Learning Objects"
        glSearchResults.Text = "Search Results"

        'Setting up the ObjectList
        downloadList = New ObjectDownloadList
        ' Delegate bound to addtvNode and kept in a field so it can be invoked later.
        refreshTreeMarshall = New refreshTree(AddressOf addtvNode)

        'Setting root nodes for TreeViews
        loraxNode = New CVTreeNode(New CVCategory(0, "Learning Objects"))
        loraxNode.SelectedImageIndex = 2
        loraxNode.ImageIndex = 2
        localNode = New CVTreeNode(New CVCategory(0, "Learning Objects"))
        localNode.SelectedImageIndex = 2
        localNode.ImageIndex = 2

        'Starting up some threads
        thdConnect = New Thread(AddressOf firstload)
        thdConnect.Start()
        thdLocalSearch = New Thread(AddressOf firstlocalload)
        thdLocalSearch.Start()
        thdDownload = New Thread(AddressOf startDownload)
        thdDownload.Start()
 
        ' Set last. Moving from the default index raises SelectedIndexChanged, which adds
        ' loraxNode to tvObjects, so the root nodes must already exist.
        sourceComboBox.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Handles resizes of the form, controls are moved accordingly.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub frmMainManager_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' Each tree takes 42% of the form width. At width 1000 each tree is 420 px, and the
        ' category tree is right-aligned at the group box width minus 420 minus 8.
        tvObjects.Width = Me.Width * 0.42
        tvCVCategories.Width = Me.Width * 0.42
        glLearningObjects.Width = tvObjects.Width
        glElvaRiaLibrary.Width = tvCVCategories.Width
        tvCVCategories.Location = New Point(ggpbxLOManage.Width - tvCVCategories.Width - 8, tvCVCategories.Location.Y)
        glElvaRiaLibrary.Location = New Point(ggpbxLOManage.Width - glElvaRiaLibrary.Width - 8, glElvaRiaLibrary.Location.Y)
        ' Field widths scale from 232 px at a form width of 912. At width 1000, 232000/912 =
        ' 254.4, which is stored as 254 in the Integer.
        Dim text As Integer = Me.Width * 232 / 912
        txtLoraxID.Width = text
        txtCategory.Width = text
        txtSubCategories.Width = text
        lvElvaRiaCategories.Width = text
        lvElvaRiaCategories.Columns(1).Width = text
        txtVersionID.Width = text
        txtVersionDate.Width = text
        txtCatalogue.Width = text
        txtProducer.Width = text
        txtServerAddress.Width = text
        ' Panel3 keeps fixed margins of 64 px in width and 288 px in height around the details
        ' area.
        Panel3.Width = Me.Width - 64
        Panel3.Height = Me.Height - 288
        ' The right-hand column of the details panel starts at 60% of Panel3's width. Its labels
        ' are right-aligned 8 px to the left of that column.
        lvElvaRiaCategories.Location = New Point(Panel3.Width * (0.6), lvElvaRiaCategories.Location.Y)
        txtVersionDate.Location = New Point(Panel3.Width * (0.6), txtVersionDate.Location.Y)
        txtProducer.Location = New Point(Panel3.Width * (0.6), txtProducer.Location.Y)
        lblElvaRiaCategories.Location = New Point(Panel3.Width * (0.6) - lblElvaRiaCategories.Width - 8, lblElvaRiaCategories.Location.Y)
        lblVersionDate.Location = New Point(Panel3.Width * (0.6) - lblVersionDate.Width - 8, lblVersionDate.Location.Y)
        lblProducer.Location = New Point(Panel3.Width * (0.6) - lblProducer.Width - 8, lblProducer.Location.Y)
        ' The description box runs from its own left edge to the right edge of
        ' lvElvaRiaCategories, so it spans both columns. Tags reuse the same width.
        text = lvElvaRiaCategories.Location.X + lvElvaRiaCategories.Width - txtDescription.Location.X
        txtDescription.Width = text
        txtDescription.Height = Me.Height * (0.11)

        txtTags.Width = text
        txtTags.Height = Me.Height * (0.05)
        ' Tags and then the server address are each stacked 8 px below the box above, so they
        ' follow the description's new height.
        txtTags.Location = New Point(txtTags.Location.X, txtDescription.Location.Y + txtDescription.Height + 8)
        lblTags.Location = New Point(lblTags.Location.X, txtDescription.Location.Y + txtDescription.Height + 8)
        txtServerAddress.Location = New Point(txtServerAddress.Location.X, txtTags.Location.Y + txtTags.Height + 8)
        lblserveraddress.Location = New Point(lblserveraddress.Location.X, txtTags.Location.Y + txtTags.Height + 8)

        ' The queued and completed lists share the height left after 320 px. At height 720 each
        ' gets 200 px, the completed list sits 36 px below the queued one and its label 16 px
        ' below.
        lvDownloads.Height = (Me.Height - 320) / 2
        lvCompleted.Height = (Me.Height - 320) / 2
        lvCompleted.Location = New Point(lvCompleted.Location.X, lvDownloads.Location.Y + lvDownloads.Height + 36)
        glCompletedList.Location = New Point(glCompletedList.Location.X, lvDownloads.Location.Y + lvDownloads.Height + 16)
    End Sub

    ''' <summary>
    ''' Handles closing of the form, asks the if user wants to close the form if 
    ''' currently downloading objects.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub frmMainManager_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Confirmation is asked only while rows remain in the download list. Answering No cancels
        ' the close and leaves the flags and connection untouched.
        If (lvDownloads.Items.Count > 0) Then
            If MsgBox("Closing this form will cancel any Learning Objects downloading. Do you wish to close?", MsgBoxStyle.YesNo, "Learning Objects Manager") = MsgBoxResult.No Then
                e.Cancel = True
                Exit Sub
            End If
        End If

        ' The flags are cleared and the connection dropped before the download thread is aborted.
        blDownload = False
        blShutdown = True
        LoraxDisconnect()

        If Not thdDownload Is Nothing Then thdDownload.Abort()

    End Sub

    ''' <summary>
    ''' Changes between the Local and Lorax tabcontrol whenever 
    ''' the selected source from the combobox changes.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub sourceComboBox_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles sourceComboBox.SelectedIndexChanged
        ' Only one root is attached to tvObjects at a time. Index 0 shows the Lorax tab and root,
        ' and index 1 shows the local tab and root. Select() returns focus to the combo box after
        ' the tab change.
        If sourceComboBox.SelectedIndex = 0 Then
            tbcSource.SelectedTab = tabLORAX
            sourceComboBox.Select()
            If (tvObjects.GetNodeCount(False) > 0 AndAlso tvObjects.Nodes.Contains(localNode)) Then
                localNode.Remove()
            End If
            If Not tvObjects.Nodes.Contains(loraxNode) Then tvObjects.Nodes.Add(loraxNode)
        ElseIf sourceComboBox.SelectedIndex = 1 Then
            tbcSource.SelectedTab = tabLocal
            sourceComboBox.Select()
            If (tvObjects.GetNodeCount(False) > 0 AndAlso tvObjects.Nodes.Contains(loraxNode)) Then
                loraxNode.Remove()
            End If
            If Not tvObjects.Nodes.Contains(localNode) Then tvObjects.Nodes.Add(localNode)
        End If
        ' Whichever root is now first in the tree is expanded.
        If (tvObjects.GetNodeCount(False) > 0) Then
            tvObjects.Nodes(0).Expand()
        End If
    End Sub

    ''' <summary>
    ''' Connects to or disconnects from the lorax server
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub btnLORAXConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLoraxConnect.Click
        ' blLoraxConnect makes the single button act as both connect and disconnect.
        If blLoraxConnect Then
            LoraxDisconnect()
        Else
            LoraxConnect()
        End If
    End Sub

    ''' <summary>
    ''' Stop or start the continuous downloading of learning object items
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub btnDownload_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDownload.Click
        ' Only the flag is toggled here; nothing else in this method starts or stops the transfer.
        blDownload = Not blDownload
    End Sub


    ''' <summary>
    ''' nodeType 0 nodes carry a CVCategory and type 1 nodes carry a CVObject. A dropped category
    ''' imports only its direct object children, not sub-categories. Duplicates are detected by
    ''' object id among nodeDest's direct children only. For example, dropping a folder holding ids
    ''' 5 and 7 onto a category that already holds 7 adds only 5.
    ''' </summary>
    Private Sub importObject(ByVal nodeFrom As CVTreeNode, ByVal nodeDest As CVTreeNode)
        If Not nodeFrom Is Nothing Then
            Dim blObjectNotFound As Boolean
            Dim itemDown As ObjectItemDownload

            If nodeFrom.GetNodeType = 0 Then
                Dim cvNode As CVTreeNode
                For Each cvNode In nodeFrom.Nodes
                    If cvNode.GetNodeType = 1 Then
                        ' Assumed new until an object child of the destination with the same id is
                        ' found.
                        blObjectNotFound = True
                        Dim newNode As CVTreeNode
                        For Each newNode In nodeDest.Nodes
                            If newNode.GetNodeType = 1 Then
                                If cvNode.CVObject.id = newNode.CVObject.id Then
                                    blObjectNotFound = False
                                    Exit For
                                End If
                            End If
                        Next
                        If sourceComboBox.SelectedIndex = 1 And 0 Then

                        Else
                            If blObjectNotFound Then
                                ' The new item takes its id, name, web address details and status
                                ' directory from the source object and targets the destination
                                ' category.
                                itemDown = New ObjectItemDownload(cvNode.CVObject.ID, cvNode.CVObject.Name, cvNode.CVObject.WebAddressDetails)
                                itemDown.DestinationCategory = nodeDest.CVCategory
                                itemDown.StatusDirectory = cvNode.CVObject.StatusDirectory
                                itemDown.Load(False)

                                ' A fresh node wraps the download item, so the dragged source node
                                ' stays in tvObjects.
                                cvNode = New CVTreeNode(itemDown)
                                nodeDest.Nodes.Add(cvNode)
                                nodeDest.Expand()
                                ' With the local source (index 1) the object gets image 0 and is
                                ' written to the database at once. Otherwise it gets image 1 and
                                ' is queued for download.
                                If sourceComboBox.SelectedIndex = 1 Then
                                    cvNode.ImageIndex = 0
                                    cvNode.SelectedImageIndex = 0
                                    updateDatabase(itemDown)
                                Else
                                    cvNode.ImageIndex = 1
                                    cvNode.SelectedImageIndex = 1
                                    populateDownloadList(itemDown)  'Add the objects to a list of objects to be downloaded
                                End If
                            End If
                        End If
                    End If
                Next
            Else
                ' A single dropped object goes through the same id check and creation steps as
                ' each child above.
                blObjectNotFound = True
                Dim cvNode As CVTreeNode
                For Each cvNode In nodeDest.Nodes
                    If cvNode.GetNodeType = 1 Then
                        If nodeFrom.CVObject.id = cvNode.CVObject.id Then
                            blObjectNotFound = False
                            Exit For
                        End If
                    End If
                Next
                If blObjectNotFound Then
                    itemDown = New ObjectItemDownload(nodeFrom.CVObject.ID, nodeFrom.CVObject.Name, nodeFrom.CVObject.WebAddressDetails)
                    itemDown.DestinationCategory = nodeDest.CVCategory
                    itemDown.StatusDirectory = nodeFrom.CVObject.StatusDirectory
                    itemDown.Load(False)

                    nodeFrom = New CVTreeNode(itemDown)
                    nodeDest.Nodes.Add(nodeFrom)
                    nodeDest.Expand()
                    If sourceComboBox.SelectedIndex = 1 Then
                        nodeFrom.ImageIndex = 0
                        nodeFrom.SelectedImageIndex = 0
                        updateDatabase(itemDown)
                    Else
                        nodeFrom.ImageIndex = 1
                        nodeFrom.SelectedImageIndex = 1
                        populateDownloadList(itemDown)  'Add the objects to a list of objects to be downloaded
                    End If
                End If
            End If
        End If
    End Sub
    Private Sub llblMoreDetails_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llblMoreDetails.LinkClicked
        ' The state is read from the link text itself, so both strings must stay exactly as
        ' written here.
        If llblMoreDetails.Text = "more details" Then
            llblMoreDetails.Text = "fewer details"
            Panel1.Show()
        Else
            llblMoreDetails.Text = "more details"
            Panel1.Hide()
        End If
    End Sub
    Private Sub tvObjects_BeforeCollapse(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles tvObjects.BeforeCollapse
        ' Root nodes (image 2) keep their icon. Other nodes show image 3 when collapsed and image
        ' 5 when expanded.
        If e.Node.ImageIndex = 2 Then Exit Sub
        e.Node.ImageIndex = 3
        e.Node.SelectedImageIndex = 3
    End Sub
    Private Sub tvObjects_BeforeExpand(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles tvObjects.BeforeExpand
        If e.Node.ImageIndex = 2 Then Exit Sub
        e.Node.ImageIndex = 5
        e.Node.SelectedImageIndex = 5
    End Sub
    ''' <summary>
    ''' A left press selects the node under the cursor and starts a copy drag with that node as the
    ''' data. Root nodes have no parent and cannot be dragged.
    ''' </summary>
    Private Sub treeOne_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tvObjects.MouseDown
        Dim treeView1 As TreeView
        Dim node1 As TreeNode
        If e.Button = MouseButtons.Left Then
            treeView1 = CType(sender, TreeView)
            node1 = treeView1.GetNodeAt(e.X, e.Y)
            treeView1.SelectedNode = node1
            If Not node1 Is Nothing Then
                If node1.Parent Is Nothing Then Exit Sub
                treeView1.DoDragDrop(node1, DragDropEffects.Copy)
            End If
        End If
    End Sub


    Private Sub tvCVCategories_BeforeCollapse(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles tvCVCategories.BeforeCollapse
        If e.Node.ImageIndex = 2 Then Exit Sub
        e.Node.ImageIndex = 3
        e.Node.SelectedImageIndex = 3
    End Sub
    Private Sub tvCVCategories_BeforeExpand(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles tvCVCategories.BeforeExpand
        If e.Node.ImageIndex = 2 Then Exit Sub
        e.Node.ImageIndex = 5
        e.Node.SelectedImageIndex = 5
    End Sub
    ''' <summary>
    ''' Any exception while showing the menu is swallowed.
    ''' </summary>
    Private Sub tvCVCategories_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tvCVCategories.MouseUp
        Try
            If e.Button = MouseButtons.Right Then
                cmnuCVCategories.Show(tvCVCategories, New Point(e.X, e.Y))
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' A right click first selects the node under the cursor. Clicking empty space gives Nothing,
    ''' and the resulting exception is absorbed by the empty Catch, so no menu appears. Only object
    ''' nodes (type 1) get the menu.
    ''' </summary>
    Private Sub treeOne_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tvObjects.MouseUp
        If e.Button = MouseButtons.Right Then
            Dim treeView1 As TreeView
            treeView1 = CType(sender, TreeView)
            tvObjects.SelectedNode = treeView1.GetNodeAt(e.X, e.Y)
            Dim selnode As CVTreeNode
            Try
                selnode = CType(tvObjects.SelectedNode, CVTreeNode)
                If selnode.GetNodeType = 1 Then cmnuTvObjects.Show(tvObjects, New Point(e.X, e.Y))
            Catch

            End Try

        End If
    End Sub
    ''' <summary>
    ''' Drag coordinates are in screen space, so they are converted to client coordinates before
    ''' hit-testing. A drop is allowed only over a category node. That node is then selected, and it
    ''' is expanded only if it has a child category to drill into.
    ''' </summary>
    Private Sub tvCVCategories_DragOver(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles tvCVCategories.DragOver
        Dim point1 As Point
        Dim treeView1 As TreeView

        treeView1 = CType(sender, TreeView)
        e.Effect = DragDropEffects.None
        point1 = New Point(e.X, e.Y)
        point1 = treeView1.PointToClient(point1)
        Dim selNode As CVTreeNode
        selNode = CType(treeView1.GetNodeAt(point1), CVTreeNode)
        If Not selNode Is Nothing Then
            If selNode.GetNodeType = 0 Then
                e.Effect = DragDropEffects.Copy
                treeView1.SelectedNode = selNode
                If selNode.GetNodeCount(False) > 0 Then
                    Dim node1 As CVTreeNode
                    For Each node1 In selNode.Nodes
                        If node1.GetNodeType = 0 Then
                            selNode.Expand()
                            Exit Sub
                        End If
                    Next
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' DragOver permits drops only on category nodes, so selNode is the target category. The
    ''' payload is read back by the CVTreeNode type that the MouseDown handler passed to DoDragDrop.
    ''' </summary>
    Private Sub tvCVCategories_DragDrop(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles tvCVCategories.DragDrop
        Dim treeView1 As TreeView
        Dim point1 As Point
        Dim selNode, newNode As CVTreeNode


        treeView1 = CType(sender, TreeView)
        point1 = New Point(e.X, e.Y)
        point1 = treeView1.PointToClient(point1)
        selNode = CType(treeView1.GetNodeAt(point1), CVTreeNode)
        newNode = CType(e.Data.GetData(GetType(CVTreeNode)), CVTreeNode)
        importObject(newNode, selNode)
    End Sub

    Private Sub lvDownloads_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lvDownloads.MouseUp
        Dim objItem As ObjectItemDownload = Nothing

        ' A list view row index is used directly as the downloadList position, so both collections
        ' must stay in the same order.
        SyncLock downloadList
            If Not lvDownloads.GetItemAt(e.X, e.Y) Is Nothing Then
                objItem = downloadList.GetObject(lvDownloads.GetItemAt(e.X, e.Y).Index)
            End If
        End SyncLock

        If objItem Is Nothing Then
            Exit Sub
        End If

        ' With exactly one row selected, the matching object node is located from the first root
        ' of the category tree and selected there.
        If lvDownloads.SelectedItems.Count = 1 Then
            Dim newNode As CVTreeNode = findNode(CType(tvCVCategories.Nodes(0), CVTreeNode), objItem)
            tvCVCategories.SelectedNode = newNode
        End If

        If e.Button = MouseButtons.Right And lvDownloads.Items.Count > 0 Then
            cmnuDownloadList.Show(lvDownloads, New Point(e.X, e.Y))
        End If
    End Sub


    ''' <summary>
    ''' Selected items are reset to waiting with zero attempts, again matching rows to downloadList
    ''' by index. The list view is refreshed after the lock is released.
    ''' </summary>
    Private Sub miRetry_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miRetry.Click
        Dim objetFrom As ObjectItemDownload


        Dim objects As New ObjectList
        SyncLock downloadList
            For i As Integer = 0 To lvDownloads.Items.Count - 1
                If lvDownloads.Items(i).Selected Then
                    objetFrom = downloadList.GetObject(i)
                    objetFrom.Status = ObjectItemDownload.statusCode.cvDownloadWaiting
                    objetFrom.DownloadAttempts = 0
                End If
            Next
        End SyncLock
        updateDownloadList()

    End Sub

    ''' <summary>
    ''' Declared without Handles; it is reached through miCancelDownload_Click.
    ''' </summary>
    Private Sub miCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim objectItemFrom As ObjectItemDownload
        Dim objects As New ObjectList
        Dim item As ListViewItem
        SyncLock downloadList
            For Each item In lvDownloads.SelectedItems
                objectItemFrom = downloadList.GetObject(item.Index)
                ' Stopped, completed and in-progress items are left alone; only the remaining
                ' states can be cancelled.
                If objectItemFrom.Status = ObjectItemDownload.statusCode.cvDownloadStopped Or objectItemFrom.Status = ObjectItemDownload.statusCode.cvDownloadComplete Or objectItemFrom.Status = ObjectItemDownload.statusCode.cvDownloading Then

                Else
                    ' A cancelled item is removed from the category tree (when it has nodes) and
                    ' from downloadList. Its file size is also subtracted from the byte total held
                    ' in its WebAddressDetails.
                    If tvCVCategories.GetNodeCount(False) > 0 Then
                        removeNodeObject(findNode(CType(tvCVCategories.Nodes(0), CVTreeNode), objectItemFrom))
                    End If
                    objectItemFrom.WebAddressDetails.BytesToRead -= objectItemFrom.FileSize
                    downloadList.Remove(objectItemFrom)
                    lvDownloads.Items.RemoveAt(item.Index)
                    item.Remove()
                End If
            Next
        End SyncLock


    End Sub

    ''' <summary>
    ''' Requires a selected node in tvCVCategories. The folder starts with an empty CVCategory, and
    ''' label editing is switched on so the user can name it. tvCVCategories_AfterEdit then stores
    ''' it or discards it.
    ''' </summary>
    Private Sub miNewFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miNewFolder.Click

        Dim newNode As New CVTreeNode(New CVCategory)
        newNode.SelectedImageIndex = 3
        newNode.ImageIndex = 3
        tvCVCategories.SelectedNode.Nodes.Add(newNode)
        tvCVCategories.LabelEdit = True
        tvCVCategories.SelectedNode = newNode
        newNode.BeginEdit()
    End Sub


    ''' <summary>
    ''' The edited text is copied onto the node because the tree applies the new label only after
    ''' this event returns. A cancelled edit gives a Nothing label, and the unsaved node is removed.
    ''' </summary>
    Private Sub tvCVCategories_AfterEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.NodeLabelEditEventArgs) Handles tvCVCategories.AfterLabelEdit

        Dim selNodeCV As CVTreeNode = CType(e.Node, CVTreeNode)
        Dim parID As Integer
        Dim pnode As CVTreeNode = CType(selNodeCV.Parent, CVTreeNode)
        If e.Label Is Nothing Then
            tvCVCategories.LabelEdit = False
            selNodeCV.Remove()
            Exit Sub
        End If
        selNodeCV.Text = e.Label
        tvCVCategories.LabelEdit = False

        ' parID stays 0 when the parent is not a category, which is the id given to the root
        ' categories.
        If pnode.GetNodeType = 0 Then
            parID = pnode.CVCategory.CategoryID
        End If

        ' A negative return value means the folder was not added, and the new node is removed.
        Dim result As Integer = AddCategoryFolderToDB(selNodeCV.Text, parID)

        With selNodeCV.CVCategory
            If result < 0 Then
                MsgBox("The category folder could not be added.")
                selNodeCV.Remove()
                Exit Sub
            End If
            .CategoryID = result
            .CategoryName = selNodeCV.Text
        End With

    End Sub

    ''' <summary>
    ''' Only category nodes are deleted. The database row is removed first, then the tree node.
    ''' </summary>
    Private Sub miRemoveFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miRemoveFolder.Click
        Dim cvNode As CVTreeNode
        cvNode = CType(tvCVCategories.SelectedNode, CVTreeNode)
        If cvNode.GetNodeType = 0 Then

            If MsgBox("Are you sure you want to delete " & cvNode.Text & "?", MsgBoxStyle.YesNo, "Delete Category") = MsgBoxResult.Yes Then
                RemoveCategoryFromDB(cvNode.CVCategory.CategoryID)
                cvNode.Remove()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Both the object id and the parent node's category id are passed, so the removal is tied to
    ''' that parent category.
    ''' </summary>
    Private Sub miRemoveLearningObject_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miRemoveLO.Click
        Dim cvNode As CVTreeNode
        cvNode = CType(tvCVCategories.SelectedNode, CVTreeNode)
        If cvNode.GetNodeType = 1 Then
            Dim pNode As CVTreeNode = CType(cvNode.Parent, CVTreeNode)
            If MsgBox("Are you sure you want to delete " & cvNode.Text & "?", MsgBoxStyle.YesNo, "Delete Learning Object") = MsgBoxResult.Yes Then
                RemoveLearningObjectFromDB(cvNode.CVObject().id, pNode.CVCategory.CategoryID)
                cvNode.Remove()
            End If
        End If
    End Sub
    Private Sub miDetails_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miDetails.Click
        Dim cvNode As CVTreeNode
        cvNode = CType(tvCVCategories.SelectedNode, CVTreeNode)

        ' The object lists in sourceList are searched in order and the first match by id wins. If
        ' none matches, loadDetails receives Nothing.
        If cvNode.GetNodeType = 1 Then
            Dim cvObject As ObjectItem = Nothing
            For i As Integer = 0 To sourceList.NumberOfObjectLists - 1
                cvObject = sourceList.GetObjectList(i).GetObject(cvNode.CVObject.ID)
                If Not cvObject Is Nothing Then Exit For
            Next
            tbcManager.SelectedTab = tabDetails
            loadDetails(cvObject)
        End If
    End Sub


    Private Sub miCancelDownload_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miCancel.Click
        miCancel_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Empty input or values below 10 are raised to 10; for example, "5" becomes "10". KeyPress
    ''' restricts typing to digits and backspace.
    ''' </summary>
    Private Sub txtTimeOut_LEave(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtTimeOut.Leave
        If txtTimeOut.Text = "" Then
            txtTimeOut.Text = 10
        End If
        If CType(txtTimeOut.Text, Double) < 10 Then
            txtTimeOut.Text = 10
        End If
    End Sub
    Private Sub txtTimeOut_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtTimeOut.KeyPress
        If Char.IsDigit(e.KeyChar) Or e.KeyChar = vbBack Then
            e.Handled = False
        Else
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Same minimum-of-10 rule as the timeout box, applied to the retry count.
    ''' </summary>
    Private Sub txtRety_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtRetry.Leave
        If txtRetry.Text = "" Then
            txtRetry.Text = 10
        End If
        If CType(txtRetry.Text, Double) < 10 Then
            txtRetry.Text = 10
        End If
    End Sub
    Private Sub txtRety_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtRetry.KeyPress
        If Char.IsDigit(e.KeyChar) Or e.KeyChar = vbBack Then
            e.Handled = False
        Else
            e.Handled = True
        End If
    End Sub


    Private Sub browseLocalSourceButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLocalBrowse.Click
        Try
            Dim myfolder As New FolderBrowserDialog
            myfolder.Description = "Please select the folder containing the learning objects which you wish to import"
            myfolder.ShowNewFolderButton = False

            ' The path is written only when the dialog returns OK. Any exception from the dialog
            ' is ignored.
            If myfolder.ShowDialog = DialogResult.OK Then

                txtLocalSource.Text = myfolder.SelectedPath.ToString()
            End If
        Catch ex As Exception

        End Try
    End Sub
End Class
