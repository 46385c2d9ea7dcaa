' Shows the media library as an owner-drawn tree of categories and records whose icons and legends
' reflect upload sync state, and lets the user schedule or remove uploads from a context menu or
' with Enter and Space. A panel-switcher selection with the Scheduling flag queues
' RefreshCategoriesTree on the thread pool. It loads library data under an interlocked flag, then
' builds nodes on the UI thread through AddCategoryNodesToTree, recording each node in
' _contentNodeList, a map every node also holds. User actions go through
' BeginChangeContentNodeData to CvContentSyncStatusController, whose finished event looks the
' changed object up in that map to refresh its node. RegisterReceiver attaches these event
' handlers and UnregisterReceiver detaches the same delegates before calling the base.
Imports System.Threading
Imports System.ComponentModel
Imports ElvaRiaPackageUtil
Imports ElvaRia.Upload.Manager.Controller
Imports ElvaRia.Components.MediaEditor
Imports System.Drawing.Drawing2D

Namespace LibrarySyncTree
    Partial Friend Class LibraryTreeView
        Inherits ContentPanel

        ''' <summary>
        ''' Each index is the position of an image in the ImageList built by
        ''' InitializeLibraryContentTreeViewImageList, so reordering its Add calls means renumbering
        ''' these; index 0 also marks the root for the expand and collapse handlers.
        ''' </summary>
        Public Const ROOT_CATEGORY_IMAGE_INDEX = 0
        Public Const SYNC_CATEGORY_IMAGE_INDEX = 1
        Public Const DESYNC_CATEGORY_IMAGE_INDEX = 2
        Public Const SYNC_VIDEO_IMAGE_INDEX = 3
        Public Const DESYNC_VIDEO_IMAGE_INDEX = 4
        Public Const SYNC_EXPANDED_CATEGORY_IMAGE_INDEX = 5
        Public Const DESYNC_EXPANDED_CATEGORY_IMAGE_INDEX = 6
        Public Const SYNC_AUDIO_IMAGE_INDEX = 7
        Public Const DESYNC_AUDIO_IMAGE_INDEX = 8

        ''' <summary>
        ''' Maps each loaded category or record object to the node built for it; the same instance
        ''' is handed to every node as ContentNodeMap, and lookups use the key type's equality.
        ''' </summary>
        Private ReadOnly _contentNodeList As Dictionary(Of Object, ContentTreeNode)
        ''' <summary>
        ''' 0 means no tree refresh is running and 1 means one is; only Interlocked calls in
        ''' RefreshCategoriesTree change it, so two pool threads cannot rebuild the tree at once.
        ''' </summary>
        Private _tableUpdateLock As Integer
        ''' <summary>
        ''' Holds the Tag of the last selected node that had one; clearing the selection does not
        ''' reset it.
        ''' </summary>
        Private _selectedLibraryContent As Object
        Private ReadOnly _libInfo As ILibraryInfo

        ''' <summary>
        ''' Filled on the first DrawNode call from the tree's font and reused for every later node.
        ''' </summary>
        Private nodeFont As Font = Nothing
        ''' <summary>
        ''' Pixel offsets used by DrawNode: added to the 19-pixel legend width, offset from the left
        ''' edge for the legend and its highlight, and added to the top for text.
        ''' </summary>
        Private imageWidthOffset As Integer = 10
        Private imageXOffset As Integer = 5
        Private textYOffset As Integer = 10

        ''' <summary>
        ''' Builds the designer controls first, because the image list is attached to
        ''' tvLibraryContent and needs that control to exist.
        ''' </summary>
        Public Sub New()
            InitializeComponent()
            _tableUpdateLock = 0
            _libInfo = CvState.LibraryInfo
            _contentNodeList = New Dictionary(Of Object, ContentTreeNode)


            InitializeLibraryContentTreeViewImageList()
        End Sub

        Private Sub InitializeLibraryContentTreeViewImageList()
            Dim imageList As ImageList = Nothing
            Try
                imageList = New ImageList()
                ' Every image is scaled to 32 by 32 pixels with an alpha channel, whatever its
                ' source size.
                imageList.ImageSize = New Size(32, 32)
                imageList.ColorDepth = ColorDepth.Depth32Bit
                ' The order of these nine Adds gives indices 0 to 8; for example the video image
                ' is the fourth added, matching SYNC_VIDEO_IMAGE_INDEX = 3.
                imageList.Images.Add(My.Resources.LibraryTreeViewImages.library_root)
                imageList.Images.Add(My.Resources.LibraryTreeViewImages.subject)
                imageList.Images.Add(My.Resources.LibraryTreeViewImages.subject_disabled)
                imageList.Images.Add(My.Resources.RecordListViewImages.video)
                imageList.Images.Add(My.Resources.RecordListViewImages.video_disabled)
                imageList.Images.Add(My.Resources.LibraryTreeViewImages.subject_expanded)
                imageList.Images.Add(My.Resources.LibraryTreeViewImages.subject_expanded_disabled)
                imageList.Images.Add(My.Resources.RecordListViewImages.audio)
                imageList.Images.Add(My.Resources.RecordListViewImages.audio_disabled)
                tvLibraryContent.ImageList = imageList
            Catch ex As Exception
                ' On failure the error is logged and the tree keeps whatever image list it had, so
                ' node icons may be missing while the panel still works.
                Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, "An error occurred while initializing treeview icons.", "{78436DAE-1EF0-4279-A443-919DB5281CF7}")
            End Try
        End Sub

        Public Overrides Sub LoadContent()
            MyBase.LoadContent()
        End Sub

        ''' <summary>
        ''' Subscribes after the base registration; the sync controller and panel switcher are
        ''' optional and skipped when the service lookup returns Nothing.
        ''' </summary>
        Protected Overrides Sub RegisterReceiver()
            MyBase.RegisterReceiver()
            Dim syncStatusController As CvContentSyncStatusController = Me.GetServiceInType(Of CvContentSyncStatusController)()
            If syncStatusController IsNot Nothing Then
                AddHandler syncStatusController.ProcedureStarted, AddressOf ContentSyncStatusController_ProcedureStarted
                AddHandler syncStatusController.ProcedureAborted, AddressOf ContentSyncStatusController_ProcedureAborted
                AddHandler syncStatusController.ProcedureFinished, AddressOf ContentSyncStatusController_ProcedureFinished
            End If
            Dim swither As IOptionPanelSwither = Me.GetServiceInType(Of IOptionPanelSwither)()
            If swither IsNot Nothing Then
                AddHandler swither.SelectionChanged, AddressOf OptionPanelSwitcher_SelectionChanged
            End If
            AddHandler Me.GetServiceInType(Of CvLibraryDatabaseChangeMonitor)().DataChanged, AddressOf CvLibraryDatabaseChangeMonitor_DataChanged
        End Sub

        ''' <summary>
        ''' Detaches the same delegates in reverse order of RegisterReceiver, then lets the base
        ''' unregister last.
        ''' </summary>
        Protected Overrides Sub UnregisterReceiver()
            RemoveHandler Me.GetServiceInType(Of CvLibraryDatabaseChangeMonitor)().DataChanged, AddressOf CvLibraryDatabaseChangeMonitor_DataChanged
            Dim swither As IOptionPanelSwither = Me.GetServiceInType(Of IOptionPanelSwither)()
            If swither IsNot Nothing Then
                RemoveHandler swither.SelectionChanged, AddressOf OptionPanelSwitcher_SelectionChanged
            End If
            Dim syncStatusController As CvContentSyncStatusController = Me.GetServiceInType(Of CvContentSyncStatusController)()
            If syncStatusController IsNot Nothing Then
                RemoveHandler syncStatusController.ProcedureStarted, AddressOf ContentSyncStatusController_ProcedureStarted
                RemoveHandler syncStatusController.ProcedureAborted, AddressOf ContentSyncStatusController_ProcedureAborted
                RemoveHandler syncStatusController.ProcedureFinished, AddressOf ContentSyncStatusController_ProcedureFinished
            End If
            MyBase.UnregisterReceiver()
        End Sub

#Region " Core business: load data to tree view "

        ''' <summary>
        ''' Chooses the icon, binds the category as Tag, shares the node map and registers the node
        ''' in it; Nothing input yields Nothing, which callers skip.
        ''' </summary>
        Private Function CreateCategoryNode(ByVal category As CvCate(Of CvdbRecordWithChapter)) As CategoryTreeNode
            If category Is Nothing Then Return Nothing

            Dim imageIndex As Integer = 0

            ' ID 0 is the root and always gets the root icon regardless of Synchronized; that icon
            ' index is also how the expand and collapse handlers recognise the root.
            If category.ID = 0 Then
                imageIndex = ROOT_CATEGORY_IMAGE_INDEX
            Else
                If category.Synchronized Then
                    imageIndex = SYNC_CATEGORY_IMAGE_INDEX
                Else
                    imageIndex = DESYNC_CATEGORY_IMAGE_INDEX
                End If
            End If

            Dim result As New CategoryTreeNode
            result.Text = category.Title
            result.Tag = category
            result.ImageIndex = imageIndex
            result.SelectedImageIndex = imageIndex
            result.ContentNodeMap = _contentNodeList
            ' Dictionary.Add throws ArgumentException when the key is already present, which is
            ' why RefreshCategoriesTree empties the map before each rebuild.
            _contentNodeList.Add(category, result)
            Return result
        End Function


        ''' <summary>
        ''' Picks a synced or unsynced icon by package type; a type that is neither Video nor Audio
        ''' keeps index 0, the root image.
        ''' </summary>
        Private Function CreateRecordNode(ByVal record As CvdbRecordWithChapter) As RecordTreeNode
            If record Is Nothing Then Return Nothing

            Dim imageIndex As Integer = 0
            If record.Package_Type = ClkPackage.ObjectType.Video Then
                If record.Synchronized Then
                    imageIndex = SYNC_VIDEO_IMAGE_INDEX
                Else
                    imageIndex = DESYNC_VIDEO_IMAGE_INDEX
                End If
            ElseIf record.Package_Type = ClkPackage.ObjectType.Audio Then
                If record.Synchronized Then
                    imageIndex = SYNC_AUDIO_IMAGE_INDEX
                Else
                    imageIndex = DESYNC_AUDIO_IMAGE_INDEX
                End If
            End If

            Dim result As New RecordTreeNode
            result.Text = record.Title
            result.Tag = record
            result.ImageIndex = imageIndex
            result.SelectedImageIndex = imageIndex
            result.ContentNodeMap = _contentNodeList
            _contentNodeList.Add(record, result)
            Return result
        End Function

        ''' <summary>
        ''' Walks the category tree depth first: each child category node is attached, filled
        ''' recursively, and only then given its own records, so subfolders come before records
        ''' under every node.
        ''' </summary>
        Private Sub AddCategoryNodes(ByVal parentNode As TreeNode,
                                     ByVal parentCategory As CvCate(Of CvdbRecordWithChapter))
            If parentNode Is Nothing Then Return
            If parentCategory.Children Is Nothing OrElse
                  parentCategory.Children.Count = 0 Then Return

            For Each category As CvCate(Of CvdbRecordWithChapter) In parentCategory.Children
                Dim categoryNode As CategoryTreeNode = CreateCategoryNode(category)
                If categoryNode Is Nothing Then Continue For

                parentNode.Nodes.Add(categoryNode)

                ' This recursion adds subcategories and their records; the records of the category
                ' passed at the top level are not walked by this method.
                AddCategoryNodes(categoryNode, category)

                If category.Records Is Nothing OrElse
                      category.Records.Count <= 0 Then Continue For

                For Each record As CvdbRecordWithChapter In category.Records
                    Dim recordNode As RecordTreeNode = CreateRecordNode(record)
                    If recordNode Is Nothing Then Continue For

                    categoryNode.Nodes.Add(recordNode)
                Next
            Next
        End Sub

        ''' <summary>
        ''' Rebuilds the whole tree from the root category; when called from a worker thread it
        ''' re-enters itself through Invoke, which blocks the caller until the UI thread finishes.
        ''' </summary>
        Private Sub AddCategoryNodesToTree(ByVal targetTree As TreeView,
                                           ByVal rootCategory As CvCate(Of CvdbRecordWithChapter))
            If targetTree.InvokeRequired Then
                targetTree.Invoke(New Action(Of TreeView, CvCate(Of CvdbRecordWithChapter))(AddressOf AddCategoryNodesToTree),
                                  targetTree, rootCategory)
                Exit Sub
            End If
            Try
                ' The tree is disabled while nodes are replaced, and the Finally block re-enables
                ' it even when building fails.
                tvLibraryContent.Enabled = False
                Dim rootNode As CategoryTreeNode = CreateCategoryNode(rootCategory)
                targetTree.Nodes.Clear()
                targetTree.Nodes.Add(rootNode)
                AddCategoryNodes(rootNode, rootCategory)
                rootNode.Expand()
                ' Called once on the root, after every descendant has been attached, so the state
                ' is worked out over the complete subtree.
                rootNode.UpdateSyncState()
            Catch ex As ThreadAbortException
                ' Thread aborts are passed on rather than logged like other failures.
                Throw ex
            Catch ex As Exception
                ' something wrong.
                Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, "An error occurred while building the library tree.", "{3C9E5A17-6D42-4B8F-9E21-A7F0C4D85B36}")
            Finally
                tvLibraryContent.Enabled = True
            End Try
        End Sub

        ''' <summary>
        ''' Finds the node by ID rather than by object, so an equal-ID object from another load
        ''' still matches; records are compared only with record keys and categories only with
        ''' category keys, and the first match is scrolled into view.
        ''' </summary>
        Private Sub SelectLibraryContent(ByVal libraryContent As Object)
            If libraryContent Is Nothing Then Exit Sub
            If TypeOf libraryContent Is CvdbRecordWithChapter Then
                Dim targetRecord As CvdbRecordWithChapter = libraryContent
                For Each item In _contentNodeList
                    If TypeOf item.Key Is CvdbRecordWithChapter Then
                        Dim key As CvdbRecordWithChapter = item.Key
                        If targetRecord.ID = key.ID Then
                            item.Value.EnsureVisible()
                            Exit Sub
                        End If
                    End If
                Next
            ElseIf TypeOf libraryContent Is CvCate(Of CvdbRecordWithChapter) Then
                Dim targetCategory As CvCate(Of CvdbRecordWithChapter) = libraryContent
                For Each item In _contentNodeList
                    If TypeOf item.Key Is CvCate(Of CvdbRecordWithChapter) Then
                        Dim key As CvCate(Of CvdbRecordWithChapter) = item.Key
                        If targetCategory.ID = key.ID Then
                            item.Value.EnsureVisible()
                            Exit Sub
                        End If
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Runs on a pool thread: skips superseded requests, takes the update flag, loads library
        ''' data, and rebuilds the tree; a call that finds the flag taken simply returns and is not
        ''' retried.
        ''' </summary>
        Private Sub RefreshCategoriesTree(ByVal workState As UserWorkItemState)
            Try
                ' Off the UI thread the refresh waits 200 ms first, giving a newer request time to
                ' replace this one before the check below.
                If (InvokeRequired) Then Thread.Sleep(200)
            Catch ex As Exception
                ' just pass.
            End Try
            ' A state whose ID is below UserWorkItemState.CurrentId counts as superseded; for
            ' example a state with ID 5 while CurrentId is 6 does nothing.
            If Not workState.ID < UserWorkItemState.CurrentId Then
                ' try to require table lock.
                ' there will be only one table updating existing same time.
                Dim requireResult = Interlocked.CompareExchange(_tableUpdateLock, 1, 0)
                ' CompareExchange returns the previous value, so 0 means this call switched the
                ' flag from 0 to 1 and now owns the refresh.
                Dim lockReleaseRequired As Boolean = requireResult = 0
                If lockReleaseRequired Then ' if get the lock, then start to update cloud file list.

                    Dim dataSource As CvLibraryDataSource = Nothing

                    Try
                        Dim categoryList As Dictionary(Of Integer, CvCate(Of CvdbRecordWithChapter)) = Nothing
                        Dim recordList As Dictionary(Of Integer, CvdbRecordWithChapter)
                        ' get data
                        dataSource = CvLibraryData.CreateDataSource()
                        dataSource.LoadAllLibraryVideos()
                        Dim libData As CvLibraryDataCollection = CvLibraryData.GetLibraryDataCollection(dataSource)
                        categoryList = libData.CategoryList
                        recordList = libData.RecordList ' recordList not used, just for init.

                        ' Key 0 is the root folder. If it is missing, the KeyNotFoundException is
                        ' caught and logged below and the tree is not rebuilt.
                        Dim rootCategory As CvCate(Of CvdbRecordWithChapter) = categoryList(0)
                        ' The root is always shown as synchronized and titled with the licence
                        ' name instead of its stored title.
                        rootCategory.Synchronized = True
                        rootCategory.Title = _libInfo.LicenceName

                        ' The map is emptied only now that the data is loaded, so a failed load leaves
                        ' the old tree with its map; emptied, the Add calls in CreateCategoryNode and
                        ' CreateRecordNode don't collide with keys from the previous load.
                        _contentNodeList.Clear()
                        ' The visible nodes are cleared through the UI dispatcher before the
                        ' rebuild, since this code runs on a pool thread.
                        UiInvokeExtension.Dispatch(New Action(Sub() tvLibraryContent.Nodes.Clear()))
                        AddCategoryNodesToTree(tvLibraryContent, rootCategory)

                    Catch ex As ThreadAbortException
                        Throw ex
                    Catch ex As Exception
                        ' if the sub thread is aborted, there's not much we can do.
                        ' maybe popup a error dialog is better.
                        Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, "An error occurred while loading library data.", "{B2D71F48-95A3-4E6C-8C0D-1F6E9A3B7C52}")
                    Finally
                        ' The data source is disposed whether the load succeeded, failed or was
                        ' aborted.
                        If dataSource IsNot Nothing Then dataSource.Dispose()
                        If lockReleaseRequired Then
                            ' The flag is reset only by the call that set it, so a refresh that
                            ' skipped the work cannot release another thread's hold.
                            Interlocked.Exchange(_tableUpdateLock, 0)
                        End If
                    End Try
                End If
            End If
        End Sub


#End Region

#Region " Tree view UI event handler "

        ''' <summary>
        ''' Paints nodes by hand: categories get a white legend area, a state legend image and text
        ''' beside it; other nodes get text at their left edge; focused nodes get a blue highlight
        ''' behind the text.
        ''' </summary>
        Private Sub tvLibraryContent_DrawNode(ByVal sender As Object, e As System.Windows.Forms.DrawTreeNodeEventArgs) Handles tvLibraryContent.DrawNode

            If nodeFont Is Nothing Then nodeFont = tvLibraryContent.Font
            ' Nodes whose bounds start at a negative X are not painted at all.
            If Not e.Bounds.X < 0 Then

                If e.State = TreeNodeStates.Hot Then
                    System.Console.WriteLine("hot only.")
                ElseIf TypeOf e.Node Is CategoryTreeNode Then
                    ' With the default offset the legend area is 19 + 10 = 29 pixels wide, and
                    ' category text starts that far from the node's left edge.
                    Dim imageWidth As Integer = 19 + imageWidthOffset
                    Dim textBounds As New Rectangle(e.Bounds.Location,
                                           New Size(imageWidth, e.Bounds.Height))
                    ' The highlight is painted before the text so the text lands on top; its width
                    ' is the measured text width plus imageXOffset, starting after the legend
                    ' area.
                    If (e.State And TreeNodeStates.Focused) > 0 Then
                        Dim textSize As SizeF = CvUiUtil.CalculateTextSize(tvLibraryContent, e.Node.Text, nodeFont)
                        e.Graphics.FillRectangle(Brushes.DodgerBlue,
                                         New Rectangle(New Point(e.Bounds.Left + imageWidth, e.Bounds.Top), New Size(textSize.Width + imageXOffset, e.Bounds.Height)))
                    End If
                    If e.State >= 0 Then
                        e.Graphics.FillRectangle(Brushes.White, textBounds)
                        ' VB's / divides in floating point and the result rounds to even on
                        ' assignment; for a 40-pixel row, (40 - 19) / 2 = 10.5 rounds to 10, so
                        ' the image sits 10 pixels below the top.
                        Dim imageTop As Integer = e.Bounds.Top + (e.Bounds.Height - 19) / 2
                        e.Graphics.DrawImage(GetCategoryStatusLegend(e.Node),
                                     New Point(e.Bounds.Left + imageXOffset, imageTop))
                        ' The text's vertical position is the fixed textYOffset below the top, not
                        ' centred on the row height.
                        e.Graphics.DrawString(e.Node.Text, nodeFont, Brushes.Black, e.Bounds.Left + imageWidth, e.Bounds.Top + textYOffset)
                    End If
                Else
                    ' Non-category nodes get no legend from this method; their highlight is just
                    ' the measured text width starting at the left edge.
                    If (e.State And TreeNodeStates.Focused) > 0 Then
                        Dim textSize As SizeF = CvUiUtil.CalculateTextSize(tvLibraryContent, e.Node.Text, nodeFont)
                        e.Graphics.FillRectangle(Brushes.DodgerBlue,
                                                 New Rectangle(New Point(e.Bounds.Left, e.Bounds.Top), New Size(textSize.Width, e.Bounds.Height)))
                    End If
                    If e.State >= 0 Then
                        e.Graphics.DrawString(e.Node.Text, nodeFont, Brushes.Black, e.Bounds.Left, e.Bounds.Top + textYOffset)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Repaints on focus loss so the owner-drawn focus highlight is redrawn for the new state.
        ''' </summary>
        Private Sub tvLibraryContent_Leave(ByVal sender As Object, e As System.EventArgs) Handles tvLibraryContent.Leave
            tvLibraryContent.Invalidate()
        End Sub

        ''' <summary>
        ''' Only a selected node with a Tag replaces the stored selection.
        ''' </summary>
        Private Sub tvLibraryContent_AfterSelect(ByVal sender As Object,
                                                 ByVal e As System.Windows.Forms.TreeViewEventArgs) _
            Handles tvLibraryContent.AfterSelect
            If tvLibraryContent.SelectedNode IsNot Nothing AndAlso
                  tvLibraryContent.SelectedNode.Tag IsNot Nothing Then _
                _selectedLibraryContent = tvLibraryContent.SelectedNode.Tag
        End Sub

        ''' <summary>
        ''' Selects the node under the pointer for any button, so a right click acts on the node
        ''' clicked, and fits the context menu items to that node's sync state.
        ''' </summary>
        Private Sub tvLibraryContent_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tvLibraryContent.MouseDown
            Dim selectedNode As TreeNode = tvLibraryContent.GetNodeAt(e.Location)
            tvLibraryContent.SelectedNode = selectedNode
            ' The menu is detached on every press and reattached only in the right-click branches,
            ' so clicking empty space or left-clicking shows no menu.
            tvLibraryContent.ContextMenuStrip = Nothing

            If selectedNode Is Nothing Then Exit Sub

            If Not TypeOf selectedNode Is CategoryTreeNode Then
                If TypeOf selectedNode Is RecordTreeNode Then
                    Dim targetNode As RecordTreeNode = selectedNode

                    If e.Button = Windows.Forms.MouseButtons.Left AndAlso
                       e.Clicks = 1 Then

                    ElseIf e.Button = Windows.Forms.MouseButtons.Right Then
                        ' A record offers scheduling only when its state is None; any other state
                        ' offers removal instead.
                        If targetNode.SyncState = ContentSyncStates.None Then
                            miLibraryContentScheduleUpload.Visible = True
                            miLibraryContentRemoveUpload.Visible = False
                        Else
                            miLibraryContentScheduleUpload.Visible = False
                            miLibraryContentRemoveUpload.Visible = True
                        End If
                        tvLibraryContent.ContextMenuStrip = cmLibraryContent
                    End If
                End If
                Exit Sub
            End If

            Dim targetCategoryNode As CategoryTreeNode = selectedNode

            If e.Button = Windows.Forms.MouseButtons.Right Then
                ' A fully synced category offers only removal and an unsynced one only scheduling.
                If targetCategoryNode.SyncState = ContentSyncStates.All Then
                    miLibraryContentScheduleUpload.Visible = False
                    miLibraryContentRemoveUpload.Visible = True
                ElseIf targetCategoryNode.SyncState = ContentSyncStates.None Then
                    miLibraryContentScheduleUpload.Visible = True
                    miLibraryContentRemoveUpload.Visible = False
                ElseIf targetCategoryNode.SyncState = ContentSyncStates.Unknow Then
                    If targetCategoryNode.CategoryInfo.Synchronized Then
                        miLibraryContentScheduleUpload.Visible = False
                        miLibraryContentRemoveUpload.Visible = True
                    Else
                        miLibraryContentScheduleUpload.Visible = True
                        miLibraryContentRemoveUpload.Visible = False
                    End If
                Else
                    ' Any other state, such as Some, offers both scheduling and removal.
                    miLibraryContentScheduleUpload.Visible = True
                    miLibraryContentRemoveUpload.Visible = True
                End If
                tvLibraryContent.ContextMenuStrip = cmLibraryContent
            End If

        End Sub

        ''' <summary>
        ''' Restores the collapsed folder icon for the category's sync flag; the root, recognised by
        ''' image index 0, keeps its own icon.
        ''' </summary>
        Private Sub tvLibraryContent_BeforeCollapse(ByVal sender As Object,
                                            ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) _
            Handles tvLibraryContent.BeforeCollapse
            If e.Node.ImageIndex = ROOT_CATEGORY_IMAGE_INDEX Then Exit Sub
            Dim category As CvCate(Of CvdbRecordWithChapter) = e.Node.Tag
            If category Is Nothing Then Exit Sub
            If category.Synchronized Then
                e.Node.ImageIndex = SYNC_CATEGORY_IMAGE_INDEX
                e.Node.SelectedImageIndex = SYNC_CATEGORY_IMAGE_INDEX
            Else
                e.Node.ImageIndex = DESYNC_CATEGORY_IMAGE_INDEX
                e.Node.SelectedImageIndex = DESYNC_CATEGORY_IMAGE_INDEX
            End If

        End Sub

        ''' <summary>
        ''' Swaps in the expanded folder icon for the category's sync flag before the node opens;
        ''' the root is left unchanged.
        ''' </summary>
        Private Sub tvLibraryContent_BeforeExpand(ByVal sender As Object,
                                           ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) _
           Handles tvLibraryContent.BeforeExpand
            If e.Node.ImageIndex = ROOT_CATEGORY_IMAGE_INDEX Then Exit Sub
            Dim category As CvCate(Of CvdbRecordWithChapter) = e.Node.Tag
            If category Is Nothing Then Exit Sub
            If category.Synchronized Then
                e.Node.ImageIndex = SYNC_EXPANDED_CATEGORY_IMAGE_INDEX
                e.Node.SelectedImageIndex = SYNC_EXPANDED_CATEGORY_IMAGE_INDEX
            Else
                e.Node.ImageIndex = DESYNC_EXPANDED_CATEGORY_IMAGE_INDEX
                e.Node.SelectedImageIndex = DESYNC_EXPANDED_CATEGORY_IMAGE_INDEX
            End If

        End Sub

        Private Sub tvLibraryContent_KeyPress(ByVal sender As Object,
                                      ByVal e As System.Windows.Forms.KeyPressEventArgs) _
           Handles tvLibraryContent.KeyPress

            ' Enter (13) and Space (32) toggle the selected node's upload setting.
            If e.KeyChar = Chr(13) OrElse e.KeyChar = Chr(32) Then
                Dim selectedNode As TreeNode = tvLibraryContent.SelectedNode
                If selectedNode Is Nothing OrElse
                    Not TypeOf selectedNode Is ContentTreeNode Then Exit Sub

                BeginChangeContentNodeDataToInverse(selectedNode)
            End If
        End Sub

        ''' <summary>
        ''' Schedules upload for the selected record or category.
        ''' </summary>
        Private Sub miLibraryContentScheduleUpload_Click(ByVal sender As Object,
                                                 ByVal e As System.EventArgs) _
            Handles miLibraryContentScheduleUpload.Click
            Dim selectedNode As TreeNode = tvLibraryContent.SelectedNode

            If selectedNode Is Nothing OrElse
                Not TypeOf selectedNode Is ContentTreeNode Then Exit Sub

            BeginChangeContentNodeData(selectedNode.Tag, True)
        End Sub

        ''' <summary>
        ''' Removes the selected record or category from upload, after the confirmation in
        ''' BeginChangeContentNodeData.
        ''' </summary>
        Private Sub miLibraryContentRemoveUpload_Click(ByVal sender As Object,
                                                       ByVal e As System.EventArgs) _
           Handles miLibraryContentRemoveUpload.Click
            Dim selectedNode As TreeNode = tvLibraryContent.SelectedNode

            If selectedNode Is Nothing OrElse
                Not TypeOf selectedNode Is ContentTreeNode Then Exit Sub

            BeginChangeContentNodeData(selectedNode.Tag, False)
        End Sub

#End Region

#Region " Data operation method "

        ''' <summary>
        ''' Maps a category node's sync state to its legend image; non-category nodes and unmatched
        ''' states return Nothing.
        ''' </summary>
        Private Function GetCategoryStatusLegend(ByVal node As TreeNode) As Image
            If TypeOf node Is CategoryTreeNode Then
                Dim targetCategoryNode As CategoryTreeNode = node
                If targetCategoryNode.SyncState = ContentSyncStates.All Then
                    Return My.Resources.FileUploadStatusLegendImages.all
                ElseIf targetCategoryNode.SyncState = ContentSyncStates.None Then
                    Return My.Resources.FileUploadStatusLegendImages.none
                ElseIf targetCategoryNode.SyncState = ContentSyncStates.Some Then
                    Return My.Resources.FileUploadStatusLegendImages.some
                ElseIf targetCategoryNode.SyncState = ContentSyncStates.Unknow Then
                    Dim category As CvCate(Of CvdbRecordWithChapter) = targetCategoryNode.CategoryInfo
                    ' A missing category is drawn as fully synced, the same as a synchronized one.
                    If category Is Nothing OrElse
                        category.Synchronized Then
                        Return My.Resources.FileUploadStatusLegendImages.all
                    Else
                        Return My.Resources.FileUploadStatusLegendImages.none
                    End If
                End If

            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' An inverse state of None means disabling upload; every other inverse state enables it.
        ''' </summary>
        Private Sub BeginChangeContentNodeDataToInverse(ByVal node As ContentTreeNode)
            Dim allSync As Boolean = True
            Select Case node.GetInverseSyncState()
                Case ContentSyncStates.None
                    allSync = False
                    Exit Select
                Case Else
                    Exit Select
            End Select
            BeginChangeContentNodeData(node.Tag, allSync)
        End Sub

        ''' <summary>
        ''' Confirms disabling with the user, then hands the change to the sync controller to run
        ''' asynchronously; data that is not a record is treated as a category.
        ''' </summary>
        Private Sub BeginChangeContentNodeData(ByVal data As Object, ByVal allSync As Boolean)
            Dim controller As CvContentSyncStatusController = Me.GetServiceInType(Of CvContentSyncStatusController)()
            ' Requests made while the controller is missing or already running are dropped, not
            ' queued.
            If controller Is Nothing OrElse
                  controller.Running Then Exit Sub

            If TypeOf data Is CvdbRecordWithChapter Then
                ' Only disabling asks for confirmation, and No is the default button, so pressing
                ' Enter on the dialog cancels.
                If Not allSync AndAlso
                    MessageBox.Show(Me,
                                   String.Format("Are you sure you want to disable the upload of this content?{0}{0}This content will not be synced to ElvaRia Online if you disable the upload.", Environment.NewLine),
                                   "Online Sync Manager",
                                   MessageBoxButtons.YesNo,
                                   MessageBoxIcon.Question,
                                   MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
                    Exit Sub
                End If
                Dim record As CvdbRecordWithChapter = data
                ' The controller records this panel as the caller; ProcedureAborted compares it
                ' against this panel when deciding whether to show an error.
                controller.CallingComponent = Me
                controller.ChangeRecordContentSyncStatusAsync(record, allSync)
            Else
                ' The tree's tags are either records or categories, so reaching here means a
                ' category.
                Dim category As CvCate(Of CvdbRecordWithChapter) = data
                If Not allSync Then
                    Dim dataSource As CvLibraryDataSource = CvLibraryData.CreateDataSource()
                    dataSource.LoadAllLibraryVideos()
                    ' A separate data source is opened just to count the folder's items for the
                    ' message; only video records are counted, then it is disposed.
                    Dim recordCount As Integer = dataSource.GetRecordCount(category, ClkPackage.ObjectType.Video)
                    dataSource.Dispose()
                    Dim libraryContentText As String = "videos"
                    ' The noun is singular for counts of 0 or 1, giving for example "1 video" but
                    ' "3 videos".
                    If recordCount <= 1 Then libraryContentText = "video"
                    If MessageBox.Show(Me,
                                    String.Format("Are you sure you want to disable the upload of this folder?{0}{0}{1} {2} will not be synced to ElvaRia Online if you disable the upload.",
                                                  Environment.NewLine, recordCount, libraryContentText),
                                   "Online Sync Manager",
                                   MessageBoxButtons.YesNo,
                                   MessageBoxIcon.Question,
                                   MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
                        Exit Sub
                    End If
                End If
                controller.CallingComponent = Me
                controller.ChangeCategoryContentSyncStatusAsync(category, allSync)
            End If
        End Sub

        ''' <summary>
        ''' Shows the wait cursor while the controller works; the aborted and finished handlers
        ''' restore it.
        ''' </summary>
        Private Sub ContentSyncStatusController_ProcedureStarted(sender As System.Object, e As System.EventArgs)
            CvUiUtil.UpdateControlCursor(Me, Cursors.WaitCursor)
        End Sub

        ''' <summary>
        ''' Logs every aborted procedure, may show an error message, and always restores the default
        ''' cursor.
        ''' </summary>
        Private Sub ContentSyncStatusController_ProcedureAborted(ByVal sender As Object, e As System.EventArgs)
            Dim ex As Exception = DirectCast(e, CvEventArgs).Exception

            Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, Nothing, "{81D0BCF8-1B9B-4C44-BA4B-5160F07B6242}")
            Dim senderController As CvManagerThreadController = sender
            ' The message appears only when a calling component is set and is not this panel, the
            ' exception exists, and it is neither a thread abort nor a cancellation.
            If senderController.CallingComponent IsNot Nothing AndAlso
               Not senderController.CallingComponent Is Me AndAlso
               ex IsNot Nothing AndAlso
               Not TypeOf ex Is ThreadAbortException AndAlso
               Not TypeOf ex Is OperationCanceledException Then
                Dim message As String = String.Format("Error occurred while updating content upload settings.{0}{0}Error: {1}",
                                                      vbCrLf, ex.Message)
                ShowSimpleErrorMessage(message)
            End If

            CvUiUtil.UpdateControlCursor(Me, Cursors.Default)
        End Sub

        ''' <summary>
        ''' Refreshes the node whose data changed and reopens the root if it is collapsed; the
        ''' cursor is restored even when the node is not found.
        ''' </summary>
        Private Sub ContentSyncStatusController_ProcedureFinished(ByVal sender As Object, e As System.EventArgs)
            Dim evt As CvContentSyncStatusChangedEventArgs = DirectCast(e, CvContentSyncStatusChangedEventArgs)
            ' The lookup uses the object the change was made on. Objects from an earlier load are
            ' not in the map, so the node is not updated.
            If _contentNodeList.ContainsKey(evt.ContentData) Then
                Dim updatingNode As ContentTreeNode = _contentNodeList(evt.ContentData)
                UiInvokeExtension.Dispatch(New Action(Sub() updatingNode.UpdateSyncState()))
                If TypeOf updatingNode Is CategoryTreeNode Then
                    Dim categoryNode As CategoryTreeNode = updatingNode
                    Dim updatingCategoryId As Integer = 0
                    Dim categoryExpanded As Boolean = False
                    UiInvokeExtension.Dispatch(New Action(Sub()
                                                              updatingCategoryId = categoryNode.CategoryInfo.ID
                                                              categoryExpanded = categoryNode.IsExpanded
                                                          End Sub))
                    ' After a change to the root category (ID 0) the root is expanded so its
                    ' children stay visible.
                    If updatingCategoryId = 0 AndAlso
                        Not categoryExpanded Then
                        UiInvokeExtension.Dispatch(New Action(Sub() categoryNode.Expand()))
                    End If
                End If

            End If
            CvUiUtil.UpdateControlCursor(Me, Cursors.Default)
        End Sub

        ''' <summary>
        ''' Moves the refresh onto a pool thread so loading library data does not block the UI
        ''' thread.
        ''' </summary>
        Private Sub RefreshCategoriesTreeInThread(ByVal workState As UserWorkItemState)
            ' Superseded states are dropped before queuing; RefreshCategoriesTree checks again
            ' after its delay.
            If workState.ID < UserWorkItemState.CurrentId Then Exit Sub
            ThreadPool.QueueUserWorkItem(Sub(s As Object)
                                             RefreshCategoriesTree(s)
                                         End Sub, workState)
        End Sub

#End Region

#Region " HAndler of other objects "

        Private Sub OptionPanelSwitcher_SelectionChanged(sender As System.Object, e As System.EventArgs)
            Dim switcher As IOptionPanelSwither = Me.GetServiceInType(Of IOptionPanelSwither)()
            If switcher Is Nothing Then Exit Sub
            ' A bit test, so the refresh also starts when Scheduling is combined with other
            ' selected options.
            If (switcher.SelectedOption And PanelSelectionOptions.Scheduling) > 0 Then
                RefreshCategoriesTreeInThread(New UserWorkItemState)
            End If
        End Sub


        Private Sub CvLibraryDatabaseChangeMonitor_DataChanged(ByVal sender As Object, e As System.EventArgs)

        End Sub

#End Region

    End Class

End Namespace
