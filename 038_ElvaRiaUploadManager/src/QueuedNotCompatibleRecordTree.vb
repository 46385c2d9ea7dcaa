' Shows the categories, records and chapters held in the panel's incompatible data as a tree, with
' each item's error message as its tooltip. A right-click menu lets the user re-upload a record,
' remove it from the upload queue, open its sync form, or jump to it in the main library tree.
' SetData must supply the shared panel data before RefreshTree builds anything. RefreshTree takes
' a lock flag, finds root category 0 and rebuilds the whole tree on the UI thread, refilling
' contentNodeList, which maps each shown object to its node. Mouse handlers store the clicked
' object in panelData.LastSelectedContent so that the next rebuild selects it again.
Imports System.Xml.Serialization
Imports ElvaRia.Upload.Components
Imports ElvaRia.CvControls
Imports ElvaRia.CvControls.Interfaces
Imports System.Threading
Imports ElvaRiaPackageUtil
Imports ElvaRia.Data.Local
Imports ElvaRia.Upload.Forms
Imports ElvaRia.Upload.Components.IPC

Friend Class QueuedNotCompatibleRecordTree


    ''' <summary>
    ''' Taken from CvState when the control is built. It gives the licence name used as the root
    ''' node's text and the OnlineServiceInstalled flag that gates the sync-form actions.
    ''' </summary>
    Private libInfo As ILibraryInfo
    ''' <summary>
    ''' Maps each category, record or chapter object shown in the tree to its node. Each rebuild
    ''' replaces it with a new dictionary, and every node receives it as ContentNodeMap. Re-upload
    ''' and remove take entries out of it, so it only describes the current tree.
    ''' </summary>
    Private contentNodeList As Generic.Dictionary(Of Object, LibrarySyncTree.ContentTreeNode)
    ''' <summary>
    ''' Resolved in LoadContent and may stay Nothing. Menu visibility and the click handlers check
    ''' it before opening the sync form or minimizing the window.
    ''' </summary>
    Private rootForm As IRootForm
    ''' <summary>
    ''' Main library tree service, resolved in LoadContent. When it is Nothing, the browse menu
    ''' items are never shown and their handlers do nothing.
    ''' </summary>
    Private libraryMainTree As ILibraryTreeView
    ''' <summary>
    ''' Controller that changes a record's sync status. When it is Nothing, neither the re-upload
    ''' nor the remove-from-queue items appear for categories or records.
    ''' </summary>
    Private contentSyncStatusController As Controller.CvContentSyncStatusController

    ''' <summary>
    ''' Sets up the image list before any node is created, so every image key assigned later
    ''' resolves to an icon.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        libInfo = CvState.LibraryInfo
        contentNodeList = New Generic.Dictionary(Of Object, LibrarySyncTree.ContentTreeNode)
        InitializeLibraryContentTreeViewImageList()
    End Sub

    ''' <summary>
    ''' Registers 32x32 icons under the string keys that node creation and the expand/collapse
    ''' handlers assign. If loading any image throws, the rest are skipped and the tree gets no
    ''' image list.
    ''' </summary>
    Private Sub InitializeLibraryContentTreeViewImageList()
        Try
            Dim imageList As New ImageList
            imageList.ImageSize = New Size(32, 32)
            imageList.ColorDepth = ColorDepth.Depth32Bit
            imageList.Images.Add("library_root", My.Resources.LibraryTreeViewImages.library_root)
            imageList.Images.Add("subject", My.Resources.LibraryTreeViewImages.subject)
            imageList.Images.Add("subject_disabled", My.Resources.LibraryTreeViewImages.subject_disabled)
            imageList.Images.Add("video", My.Resources.RecordListViewImages.video)
            imageList.Images.Add("video_disabled", My.Resources.RecordListViewImages.video_disabled)
            imageList.Images.Add("videochapter", My.Resources.RecordListViewImages.VideoChapter)
            imageList.Images.Add("videochapter_disabled", My.Resources.RecordListViewImages.VideoChapterBw)
            imageList.Images.Add("subject_expanded", My.Resources.LibraryTreeViewImages.subject_expanded)
            imageList.Images.Add("subject_expanded_disabled", My.Resources.LibraryTreeViewImages.subject_expanded_disabled)
            imageList.Images.Add("audio", My.Resources.RecordListViewImages.audio)
            imageList.Images.Add("audio_disabled", My.Resources.RecordListViewImages.audio_disabled)
            tvLibrary.ImageList = imageList
        Catch ex As Exception

        End Try
    End Sub
  
    ''' <summary>
    ''' Rebuilds the tree before resolving the services. The services are only read later by the
    ''' mouse and menu handlers, so they are not needed during the build.
    ''' </summary>
    Public Overrides Sub LoadContent()
        MyBase.LoadContent()
        RefreshTree()
        rootForm = GetServiceInType(Of IRootForm)()
        libraryMainTree = GetServiceInType(Of ILibraryTreeView)()
        contentSyncStatusController = GetServiceInType(Of Controller.CvContentSyncStatusController)()
    End Sub

    ''' <summary>
    ''' Shared with the details form. It is the source of the tree's content and errors and holds
    ''' LastSelectedContent across rebuilds. While it is Nothing, RefreshTree exits without
    ''' building.
    ''' </summary>
    Private panelData As QueuedNotCompatibleRecordDetailsForm.ContentPanelData
    Public Sub SetData(ByVal parentPanelData As QueuedNotCompatibleRecordDetailsForm.ContentPanelData)
        panelData = parentPanelData
    End Sub

#Region "Control Events"

    ''' <summary>
    ''' Leaf and root nodes keep their icon, since they are identified by image key. A category node
    ''' switches back to the closed-folder icon, enabled or disabled according to its Synchronized
    ''' flag.
    ''' </summary>
    Private Sub tvLibrary_BeforeCollapse(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles tvLibrary.BeforeCollapse
        If e.Node.ImageKey = "library_root" Or e.Node.ImageKey = "video" Or e.Node.ImageKey = "video_disabled" Or e.Node.ImageKey = "audio" Or e.Node.ImageKey = "audio_disabled" Then Exit Sub
        Dim nodecate As CvCate(Of CvdbRecordWithChapter) = CType(e.Node.Tag, CvCate(Of CvdbRecordWithChapter))
        If nodecate Is Nothing Then Exit Sub

        If nodecate.Synchronized Then
            e.Node.ImageKey = "subject"
            e.Node.SelectedImageKey = "subject"
        Else
            e.Node.ImageKey = "subject_disabled"
            e.Node.SelectedImageKey = "subject_disabled"
        End If
    End Sub

    ''' <summary>
    ''' Mirrors the collapse handler: when a category node opens, it gets the expanded-folder icon
    ''' matching its Synchronized flag.
    ''' </summary>
    Private Sub tvLibrary_BeforeExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles tvLibrary.BeforeExpand
        If e.Node.ImageKey = "library_root" Or e.Node.ImageKey = "video" Or e.Node.ImageKey = "video_disabled" Or e.Node.ImageKey = "audio" Or e.Node.ImageKey = "audio_disabled" Then Exit Sub
        Dim nodecate As CvCate(Of CvdbRecordWithChapter) = CType(e.Node.Tag, CvCate(Of CvdbRecordWithChapter))
        If nodecate Is Nothing Then Exit Sub

        If nodecate.Synchronized Then
            e.Node.ImageKey = "subject_expanded"
            e.Node.SelectedImageKey = "subject_expanded"
        Else
            e.Node.ImageKey = "subject_expanded_disabled"
            e.Node.SelectedImageKey = "subject_expanded_disabled"
        End If
    End Sub

    ''' <summary>
    ''' The menu handlers act on tree.SelectedNode, so a right-click first selects the node under
    ''' the pointer. The context menu is cleared so that empty space, untagged nodes, or a chapter
    ''' with no main tree show no menu unless a helper attaches one. Any button press on a node
    ''' records its Tag so the next rebuild can select it again. Exceptions, including a Nothing
    ''' panelData, are discarded.
    ''' </summary>
    Private Sub tvLibrary_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tvLibrary.MouseDown
        Try
            Dim tree As System.Windows.Forms.TreeView = CType(sender, TreeView)
            Dim [thisNode] As System.Windows.Forms.TreeNode = Nothing
            [thisNode] = tree.GetNodeAt(e.X, e.Y)
            If e.Button = Windows.Forms.MouseButtons.Right AndAlso [thisNode] IsNot Nothing AndAlso Not [thisNode] Is tree.SelectedNode Then
                tree.SelectedNode = [thisNode]
            End If

            If e.Button = Windows.Forms.MouseButtons.Right Then

                tree.ContextMenuStrip = Nothing

                If [thisNode] Is Nothing OrElse [thisNode].Tag Is Nothing Then
                    Exit Sub
                End If

                If TypeOf ([thisNode].Tag) Is CvCate(Of CvdbRecordWithChapter) Then
                    tvLibrary_MouseDown_Category(tree, [thisNode])

                ElseIf TypeOf ([thisNode].Tag) Is CvdbRecordWithChapter Then
                    tvLibrary_MouseDown_Record(tree, [thisNode])

                ElseIf TypeOf ([thisNode].Tag) Is CvdbVideoChapter(Of CvdbRecordWithChapter) Then
                    tvLibrary_MouseDown_Chapter(tree, [thisNode])

                End If
            End If
            If [thisNode] IsNot Nothing Then
                panelData.LastSelectedContent = [thisNode].Tag
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Every item is hidden first, then only re-upload and remove are offered for a category, and
    ''' each needs the controller. The If expression shows the separator only when both items are
    ''' visible. With the controller present, both are true and the separator appears; without it,
    ''' all three stay hidden.
    ''' </summary>
    Private Sub tvLibrary_MouseDown_Category(ByVal tree As TreeView, ByVal node As TreeNode)

        CvUiUtil.UnSafeHideAllMenuItems(cmSyncSettings)

        Dim thisCate As CvCate(Of CvdbRecordWithChapter)
        thisCate = CType(node.Tag, CvCate(Of CvdbRecordWithChapter))

        Dim showReuploadMenu As Boolean = contentSyncStatusController IsNot Nothing
        miReupload.Visible = showReuploadMenu

        Dim showRemoveFromUploadQueue As Boolean = contentSyncStatusController IsNot Nothing
        miRemoveFromUploadQueue.Visible = showRemoveFromUploadQueue

        sepReupload.Visible = If(showReuploadMenu = False, False, showRemoveFromUploadQueue)

        tree.ContextMenuStrip = cmSyncSettings
    End Sub

    ''' <summary>
    ''' Browse appears whenever the main tree is available. Re-upload items are considered only for
    ''' records with at least one chapter. Because both option flags start as showReuploadMenu, a
    ''' record without chapters leaves them false. Example: two chapters, controller present, online
    ''' service not installed, record Synchronized. Re-upload is shown, manual re-upload is hidden,
    ''' remove is shown, and the separator is shown because a re-upload item and the remove item are
    ''' both visible.
    ''' </summary>
    Private Sub tvLibrary_MouseDown_Record(ByVal tree As TreeView, ByVal node As TreeNode)
        CvUiUtil.UnSafeHideAllMenuItems(cmSyncSettings)
        Dim record As CvdbRecordWithChapter = CType(node.Tag, CvdbRecordWithChapter)

        If libraryMainTree IsNot Nothing Then
            miBrowseVideo.Visible = True
            sepBrowse.Visible = True
        End If

        Dim showReuploadMenu As Boolean = record.Chapters IsNot Nothing AndAlso record.Chapters.Count > 0
        Dim showReuploadOptionsMenu As Boolean = showReuploadMenu
        Dim showReuploadManually As Boolean = showReuploadMenu

        If showReuploadMenu Then
            showReuploadOptionsMenu = contentSyncStatusController IsNot Nothing
            miReupload.Visible = showReuploadOptionsMenu

            showReuploadManually = libInfo.OnlineServiceInstalled AndAlso rootForm IsNot Nothing
            miReuploadManually.Visible = showReuploadManually
        End If

        Dim showRemoveFromUploadQueue As Boolean = record.Synchronized AndAlso contentSyncStatusController IsNot Nothing
        miRemoveFromUploadQueue.Visible = showRemoveFromUploadQueue

        If showReuploadOptionsMenu OrElse showReuploadManually Then
            If showRemoveFromUploadQueue Then
                sepReupload.Visible = True
            End If
        End If

        tree.ContextMenuStrip = cmSyncSettings
    End Sub

    ''' <summary>
    ''' Chapters only offer browse. When the main tree is missing, no menu is attached, so the
    ''' ContextMenuStrip cleared in MouseDown stays Nothing.
    ''' </summary>
    Private Sub tvLibrary_MouseDown_Chapter(ByVal tree As TreeView, ByVal node As TreeNode)
        CvUiUtil.UnSafeHideAllMenuItems(cmSyncSettings)
        Dim chapter As CvdbVideoChapter(Of CvdbRecordWithChapter) = CType(node.Tag, CvdbVideoChapter(Of CvdbRecordWithChapter))
        Dim showJumpToLibrary = libraryMainTree IsNot Nothing
        If showJumpToLibrary Then
            miBrowseChapter.Visible = True
        End If

        If showJumpToLibrary Then
            tree.ContextMenuStrip = cmSyncSettings
        End If
    End Sub

    ''' <summary>
    ''' Only nodes tagged with an ICvdbChapter react. The double-click opens the sync form for the
    ''' chapter's owning record, and does so only when the root form exists and the online service
    ''' is installed.
    ''' </summary>
    Private Sub tvLibrary_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tvLibrary.MouseDoubleClick

        Try
            If rootForm Is Nothing Then
                Exit Sub
            End If
            Dim tree As TreeView = DirectCast(sender, System.Windows.Forms.TreeView)
            Dim selectedNode As TreeNode = tree.GetNodeAt(e.X, e.Y)
            If selectedNode Is Nothing OrElse
               selectedNode.Tag Is Nothing OrElse
               TypeOf selectedNode.Tag IsNot ICvdbChapter Then
                Exit Sub
            End If
            Dim chapter = CType(selectedNode.Tag, ICvdbChapter)
            If libInfo.OnlineServiceInstalled Then
                CvUiUtil.ShowSyncForm(rootForm, chapter.RecordID)
            End If
        Catch ex As Exception

        End Try
       
    End Sub

    ''' <summary>
    ''' Sets the tree's tooltip to the text of the node under the pointer. It only reassigns when
    ''' the text differs, so moving within one node does not reset the tooltip. Nodes without text
    ''' and empty space clear it.
    ''' </summary>
    Private Sub tvLibrary_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tvLibrary.MouseMove
        Try
            Dim tree As TreeView = DirectCast(sender, System.Windows.Forms.TreeView)
            Dim selectedNode As TreeNode = tree.GetNodeAt(e.X, e.Y)
            If selectedNode IsNot Nothing AndAlso
               Not String.IsNullOrEmpty(selectedNode.ToolTipText) Then
                If tipMgr.GetToolTip(tree) <> selectedNode.ToolTipText Then
                    tipMgr.SetToolTip(tree, selectedNode.ToolTipText)
                End If
            Else
                tipMgr.SetToolTip(tree, String.Empty)
            End If
        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "MenuItem Click"
    ''' <summary>
    ''' Builds a one-item path identifying the record. It minimizes the root window and selects the
    ''' record in the main tree only if the main tree reports that path as available.
    ''' </summary>
    Private Sub miBrowseVideo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miBrowseVideo.Click
        Try
            If libraryMainTree Is Nothing Then
                Exit Sub
            End If
            Dim selectedNode As TreeNode = tvLibrary.SelectedNode
            If selectedNode Is Nothing OrElse selectedNode.Tag Is Nothing Then
                Exit Sub
            End If

            If TypeOf selectedNode.Tag Is CvdbRecordWithChapter Then
                Dim record As CvdbRecordWithChapter = CType(selectedNode.Tag, CvdbRecordWithChapter)
                Dim objectList As New List(Of LibraryObjectDetails)
                objectList.Add(New LibraryObjectDetails With {
                    .ObjectType = LibraryObjectTypes.Record,
                    .ObjectId = record.ID
                    })
                If libraryMainTree.LibraryItemAvailable(objectList) Then
                    If rootForm IsNot Nothing Then
                        rootForm.Minimize()
                    End If
                    libraryMainTree.SelectLibraryItem(objectList)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Availability is checked on the record-only path. The selection then uses a second list with
    ''' the record followed by the chapter, so the main tree is given the chapter's owning record
    ''' first.
    ''' </summary>
    Private Sub miBrowseChapter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miBrowseChapter.Click
        Try
            If libraryMainTree Is Nothing Then
                Exit Sub
            End If
            Dim selectedNode As TreeNode = tvLibrary.SelectedNode
            If selectedNode Is Nothing OrElse selectedNode.Tag Is Nothing Then
                Exit Sub
            End If
            If TypeOf selectedNode.Tag Is CvdbVideoChapter(Of CvdbRecordWithChapter) Then
                Dim chapter As CvdbVideoChapter(Of CvdbRecordWithChapter) = CType(selectedNode.Tag, CvdbVideoChapter(Of CvdbRecordWithChapter))
                Dim objectList As New List(Of LibraryObjectDetails)
                objectList.Add(New LibraryObjectDetails With {
                .ObjectType = LibraryObjectTypes.Record,
                .ObjectId = chapter.RecordID
                })


                If libraryMainTree.LibraryItemAvailable(objectList) Then
                    If rootForm IsNot Nothing Then
                        rootForm.Minimize()
                    End If

                    Dim chapterObjectList As New List(Of LibraryObjectDetails)
                    chapterObjectList.AddRange(objectList)

                    chapterObjectList.Add(New LibraryObjectDetails With {
                    .ObjectType = LibraryObjectTypes.Chapter,
                    .ObjectId = chapter.ID
                    })

                    libraryMainTree.SelectLibraryItem(chapterObjectList)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Dispatches on the selected node's tag: a category re-uploads every record beneath it, and a
    ''' record re-uploads only itself.
    ''' </summary>
    Private Sub miReupload_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miReupload.Click
        Try
            If contentSyncStatusController Is Nothing Then
                Exit Sub
            End If
            Dim selectedNode As TreeNode = tvLibrary.SelectedNode
            If selectedNode Is Nothing OrElse selectedNode.Tag Is Nothing Then
                Exit Sub
            End If
            If TypeOf selectedNode.Tag Is CvCate(Of CvdbRecordWithChapter) Then
                miReupload_Click_Category(selectedNode)

            ElseIf TypeOf selectedNode.Tag Is CvdbRecordWithChapter Then
                miReupload_Click_Record(selectedNode)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Child nodes are copied into a list first, because the record handler calls node.Remove,
    ''' which would change node.Nodes during enumeration. Subcategories are handled recursively.
    ''' Category nodes themselves stay in the tree even once they have no records left.
    ''' </summary>
    Private Sub miReupload_Click_Category(ByVal node As TreeNode)
        Dim recordNodes As New List(Of TreeNode)
        For Each childNode As TreeNode In node.Nodes
            recordNodes.Add(childNode)
        Next

        For Each recordNode As TreeNode In recordNodes
            If recordNode IsNot Nothing AndAlso recordNode.Tag IsNot Nothing Then
                If TypeOf recordNode.Tag Is CvCate(Of CvdbRecordWithChapter) Then
                    miReupload_Click_Category(recordNode)

                ElseIf TypeOf recordNode.Tag Is CvdbRecordWithChapter Then
                    miReupload_Click_Record(recordNode)
                End If

            End If
        Next
    End Sub

    ''' <summary>
    ''' The status is changed to True only while the controller is not running; CallingComponent is
    ''' set before the call. The record is removed from the incompatible data, the node map and the
    ''' tree in either case. So when the controller is busy, the record leaves the list without its
    ''' status being changed.
    ''' </summary>
    Private Sub miReupload_Click_Record(ByVal node As TreeNode)
        Dim [record] As CvdbRecordWithChapter = CType(node.Tag, CvdbRecordWithChapter)

        If Not contentSyncStatusController.Running Then
            contentSyncStatusController.CallingComponent = Me
            contentSyncStatusController.ChangeRecordContentSyncStatus([record], True)
        End If

        panelData.IncompatibleData.RemoveRecord([record].ID)

        contentNodeList.Remove([record])
        node.Remove()
    End Sub

    ''' <summary>
    ''' Opens the sync form for the selected record's ID. Other node types are ignored.
    ''' </summary>
    Private Sub miReuploadManually_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles miReuploadManually.Click
        Try
            If rootForm Is Nothing Then
                Exit Sub
            End If
            Dim selectedNode As TreeNode = tvLibrary.SelectedNode
            If selectedNode IsNot Nothing AndAlso
                selectedNode.Tag IsNot Nothing AndAlso
                TypeOf selectedNode.Tag Is CvdbRecordWithChapter Then

                Dim record As CvdbRecordWithChapter = CType(selectedNode.Tag, CvdbRecordWithChapter)

                CvUiUtil.ShowSyncForm(rootForm, record.ID)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Same dispatch as re-upload, but the records are taken out of the upload queue instead.
    ''' </summary>
    Private Sub miRemoveFromUploadQueue_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miRemoveFromUploadQueue.Click

        Try
            If contentSyncStatusController Is Nothing Then
                Exit Sub
            End If
            Dim selectedNode As TreeNode = tvLibrary.SelectedNode
            If selectedNode Is Nothing OrElse selectedNode.Tag Is Nothing Then
                Exit Sub
            End If
            If TypeOf selectedNode.Tag Is CvCate(Of CvdbRecordWithChapter) Then
                miRemoveFromUploadQueue_Click_Category(selectedNode)

            ElseIf TypeOf selectedNode.Tag Is CvdbRecordWithChapter Then
                miRemoveFromUploadQueue_Click_Record(selectedNode)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Uses the same snapshot-then-recurse pattern as the re-upload category handler, because each
    ''' record node removes itself from its parent.
    ''' </summary>
    Private Sub miRemoveFromUploadQueue_Click_Category(ByVal node As TreeNode)

        Dim recordNodes As New List(Of TreeNode)
        For Each childNode As TreeNode In node.Nodes
            recordNodes.Add(childNode)
        Next

        For Each recordNode As TreeNode In recordNodes
            If recordNode IsNot Nothing AndAlso recordNode.Tag IsNot Nothing Then
                If TypeOf recordNode.Tag Is CvCate(Of CvdbRecordWithChapter) Then
                    miRemoveFromUploadQueue_Click_Category(recordNode)

                ElseIf TypeOf recordNode.Tag Is CvdbRecordWithChapter Then
                    miRemoveFromUploadQueue_Click_Record(recordNode)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Mirrors the re-upload record handler but passes False as the new status. The same rule
    ''' applies: removal from the data, map and tree happens even when the controller is running and
    ''' the status change is skipped.
    ''' </summary>
    Private Sub miRemoveFromUploadQueue_Click_Record(ByVal node As TreeNode)
        Dim [record] As CvdbRecordWithChapter = CType(node.Tag, CvdbRecordWithChapter)

        If Not contentSyncStatusController.Running Then
            contentSyncStatusController.CallingComponent = Me
            contentSyncStatusController.ChangeRecordContentSyncStatus([record], False)
        End If

        panelData.IncompatibleData.RemoveRecord([record].ID)
        contentNodeList.Remove([record])
        node.Remove()
    End Sub

#End Region

    ''' <summary>
    ''' 0 means free and 1 means a rebuild is in progress. CompareExchange makes a second concurrent
    ''' call return at once instead of waiting. Only the call that set the flag clears it, in
    ''' Finally.
    ''' </summary>
    Private libraryTreeLocked As Integer
    Public Sub RefreshTree()
        Dim bAddCodeExecuted As Boolean = False

        Try
            If panelData Is Nothing OrElse
                panelData.IncompatibleData Is Nothing Then Exit Sub

            bAddCodeExecuted = Interlocked.CompareExchange(libraryTreeLocked, 1, 0) = 0
            If Not bAddCodeExecuted Then Exit Sub

            ' Category 0 is treated as the root, and its title is overwritten with the licence
            ' name before its node is created.
            Dim rootCate As CvCate(Of CvdbRecordWithChapter) = panelData.IncompatibleData.GetCategory(0)
            If rootCate Is Nothing Then Exit Sub
            rootCate.Title = libInfo.LicenceName

            AddCategoryNodesToTree(tvLibrary, rootCate)

        Catch ex As Exception
        Finally
            If bAddCodeExecuted Then
                Interlocked.Exchange(libraryTreeLocked, 0)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Invoke runs the build synchronously on the UI thread, so the lock taken in RefreshTree stays
    ''' held until the build finishes. The map is replaced before any node is created, because the
    ''' Create functions add to it. Nodes are matched to LastSelectedContent through the
    ''' dictionary's Equals and GetHashCode on the stored object. An item removed by re-upload is
    ''' therefore not found, and nothing is selected.
    ''' </summary>
    Private Sub AddCategoryNodesToTree(ByVal targetTree As System.Windows.Forms.TreeView, ByVal rootCategory As CvCate(Of CvdbRecordWithChapter))
        If targetTree.InvokeRequired Then
            targetTree.Invoke(New Action(Of TreeView, CvCate(Of CvdbRecordWithChapter))(AddressOf AddCategoryNodesToTree), targetTree, rootCategory)
        Else
            contentNodeList = New Generic.Dictionary(Of Object, LibrarySyncTree.ContentTreeNode)
            Dim rootNode As LibrarySyncTree.CategoryTreeNode = CreateCategoryNode(rootCategory)
            targetTree.Nodes.Clear()
            targetTree.Nodes.Add(rootNode)
            AddCategoryNodes(rootNode, rootCategory)
            rootNode.Expand()

            If panelData.LastSelectedContent IsNot Nothing AndAlso
                contentNodeList.ContainsKey(panelData.LastSelectedContent) AndAlso
                TypeOf contentNodeList(panelData.LastSelectedContent) Is TreeNode Then
                Dim selectedNode As TreeNode = contentNodeList(panelData.LastSelectedContent)
                selectedNode.EnsureVisible()
                targetTree.SelectedNode = selectedNode
                targetTree.Focus()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Category ID 0 gets the root icon; other categories get the enabled or disabled folder icon
    ''' by Synchronized. Dictionary.Add throws if the same category object is added twice, and
    ''' RefreshTree's catch would then leave a partly built tree.
    ''' </summary>
    Private Function CreateCategoryNode(ByVal category As CvCate(Of CvdbRecordWithChapter)) As LibrarySyncTree.CategoryTreeNode
        If category Is Nothing Then
            Return Nothing
        End If
        Dim imageKey As String = Nothing
        If category.ID = 0 Then
            imageKey = "library_root"     'Root should online be the licence name
        Else
            If category.Synchronized Then
                imageKey = "subject"
            Else
                imageKey = "subject_disabled"
            End If
        End If

        Dim newNode As New LibrarySyncTree.CategoryTreeNode With {
            .Text = category.Title,
            .Tag = category,
            .ImageKey = imageKey,
            .SelectedImageKey = imageKey,
            .ContentNodeMap = contentNodeList
        }
        contentNodeList.Add(category, newNode)
        Return newNode
    End Function

    ''' <summary>
    ''' The icon depends only on Package_Type: audio packages get "audio", everything else "video".
    ''' The sync state does not affect the icon here.
    ''' </summary>
    Private Function CreateRecordNode(ByVal record As CvdbRecordWithChapter) As LibrarySyncTree.RecordTreeNode
        If record Is Nothing Then
            Return Nothing
        End If

        Dim imageKey As String = Nothing
        If record.Package_Type = ClkPackage.ObjectType.Audio Then
            imageKey = "audio"
        Else
            imageKey = "video"
        End If

        Dim newNode As New LibrarySyncTree.RecordTreeNode With {
            .Text = record.Title,
            .Tag = record,
            .ImageKey = imageKey,
            .SelectedImageKey = imageKey,
            .ContentNodeMap = contentNodeList
        }
        contentNodeList.Add(record, newNode)
        Return newNode
    End Function

    ''' <summary>
    ''' The chapter's icon follows its owning record's Synchronized flag rather than any state of
    ''' the chapter. The chapter object itself becomes the node's Tag and map key.
    ''' </summary>
    Private Function CreateChapterNode(ByVal chapter As ICvdbChapter, ByVal record As CvdbRecordWithChapter) As LibrarySyncTree.RecordTreeNode
        If chapter Is Nothing Then
            Return Nothing
        End If

        Dim imageKey As String = Nothing
        imageKey = If(record.Synchronized, "videochapter", "videochapter_disabled")

        Dim newNode As New LibrarySyncTree.RecordTreeNode With {
            .Text = chapter.Title,
            .Tag = chapter,
            .ImageKey = imageKey,
            .SelectedImageKey = imageKey,
            .ContentNodeMap = contentNodeList
        }
        contentNodeList.Add(chapter, newNode)
        Return newNode
    End Function

    ''' <summary>
    ''' Only child categories the incompatible data contains are added, and each is expanded
    ''' recursively before its records, so subcategory nodes come first among its children. Records
    ''' are read from each child category, so records held directly by the top category are not
    ''' shown. Only records the incompatible data contains are added. A chapter gets a node only if
    ''' it has an error message, which becomes its tooltip. Example: three chapters, one with an
    ''' error, gives one chapter node. The record-level message is used as a tooltip only when no
    ''' chapter node was added.
    ''' </summary>
    Private Sub AddCategoryNodes(ByVal parentNode As System.Windows.Forms.TreeNode, ByVal parentCategory As CvCate(Of CvdbRecordWithChapter))
        If parentNode Is Nothing OrElse
          parentCategory.Children Is Nothing Then Exit Sub

        Dim allSubCate = (From category In parentCategory.Children).
                            Select(Function(category) CType(category, CvCate(Of CvdbRecordWithChapter))).
                            Where(Function(category) panelData.IncompatibleData.ContainsCategory(category.ID)).
                            Select(Function(category) category)

        For Each childCate As CvCate(Of CvdbRecordWithChapter) In allSubCate
            Dim childNode As LibrarySyncTree.CategoryTreeNode = CreateCategoryNode(childCate)
            If childNode Is Nothing Then Continue For

            parentNode.Nodes.Add(childNode)

            AddCategoryNodes(childNode, childCate)

            If childCate.Records Is Nothing Then Continue For

            Dim allSubRecord = From record In childCate.Records
                                Where panelData.IncompatibleData.ContainsRecord([record].ID)
                                Select [record]

            For Each [record] In allSubRecord
                Dim recordNode = CreateRecordNode([record])
                If recordNode Is Nothing Then Continue For

                childNode.Nodes.Add(recordNode)

                If [record].Chapters IsNot Nothing Then
                    For Each chapter In [record].Chapters.Values
                        Dim chapterErrMessage As String = TryToGetChapterErrorMessage(chapter)
                        If String.IsNullOrEmpty(chapterErrMessage) = False Then
                            Dim chapterNode = CreateChapterNode(chapter, [record])
                            If chapterNode IsNot Nothing Then
                                chapterNode.ToolTipText = chapterErrMessage
                                recordNode.Nodes.Add(chapterNode)
                            End If
                        End If
                    Next
                End If

                If recordNode.Nodes.Count = 0 Then
                    Dim errMessage As String = TryToGetRecordErrorMessage([record])
                    If String.IsNullOrEmpty(errMessage) = False Then
                        recordNode.ToolTipText = errMessage
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Sets the record node and all of its child nodes to the enabled or disabled video icons
    ''' according to Synchronized. The video keys are used even for audio records.
    ''' </summary>
    Private Sub UpdateNodeImageKey(ByVal node As TreeNode, ByVal [record] As CvdbRecordWithChapter)
        Dim assignedImageKey As String = Nothing
        Dim ChapterImageKey As String = Nothing
        If [record].Synchronized Then
            assignedImageKey = "video"
            ChapterImageKey = "videochapter"
        Else
            assignedImageKey = "video_disabled"
            ChapterImageKey = "videochapter_disabled"
        End If

        node.ImageKey = assignedImageKey
        node.SelectedImageKey = assignedImageKey

        For Each chpterNode As TreeNode In node.Nodes
            chpterNode.ImageKey = ChapterImageKey
            chpterNode.SelectedImageKey = ChapterImageKey
        Next

    End Sub

    ''' <summary>
    ''' Returns the message of the error recorded for this record ID, or Nothing when the
    ''' incompatible data has none. Callers treat Nothing and empty text alike.
    ''' </summary>
    Private Function TryToGetRecordErrorMessage(ByVal [record] As CvdbRecordWithChapter) As String
        Dim recordState As IPC.ServiceIPC.RecordState = panelData.IncompatibleData.GetRecordError([record].ID)
        If recordState IsNot Nothing Then
            Return recordState.Message
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns the chapter's process-error message, or Nothing when there is none. AddCategoryNodes
    ''' omits any chapter for which this gives no text.
    ''' </summary>
    Private Function TryToGetChapterErrorMessage(ByVal chapter As ICvdbChapter) As String
        Dim processError As IPC.ServiceIPC.ProcessError = panelData.IncompatibleData.GetChapterError(chapter.ID)
        If processError IsNot Nothing Then
            Return processError.Message
        Else
            Return Nothing
        End If
    End Function

End Class
