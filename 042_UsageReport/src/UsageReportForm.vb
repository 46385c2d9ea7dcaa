' Shows usage statistics for library content in a window with two tabs. The user tab (index 0)
' sums request counts and lists the records accessed, for a chosen user or domain. The content tab
' (index 1) shows a category tree of library records and, for the selected record, which users
' requested it. Both tabs query CvRequestDataAccess through its shared static Criteria property,
' and each tab overwrites Criteria with its own dates and filters, so the tab that set it last
' decides what every later query returns. Exports run through a CvExportController, which calls
' back through events that re-enable the export button.
Imports ElvaRiaPackageUtil
Imports System.IO

Public Class UsageReportForm
    Implements IProgressDisplayer

    ''' <summary>
    ''' Resting top positions of the four content-tab lists. They sit 112 pixels apart, which is the
    ''' normal height of 80 plus a 32-pixel gap. The video list rests at the default position, and
    ''' the other lists slide up to it when selected.
    ''' </summary>
    Private Const LIBRARY_LIST_VIEW_POSITION_Y_DEFAULT As Integer = 128
    Private Const LIBRARY_LIST_VIEW_POSITION_Y_LEARNING_OBJECT As Integer = 240
    Private Const LIBRARY_LIST_VIEW_POSITION_Y_AUDIO As Integer = 352
    Private Const LIBRARY_LIST_VIEW_POSITION_Y_IMAGE As Integer = 464
    ''' <summary>
    ''' Expanded height. An expanded list runs from the top slot at 128 down to the bottom of the
    ''' lowest resting list: 464 + 80 - 128 = 416, so it covers all four slots.
    ''' </summary>
    Private Const LIBRARY_LIST_VIEW_HEIGHT_MAX As Integer = 416
    Private Const LIBRARY_LIST_VIEW_HEIGHT_NORMAL As Integer = 80
    ''' <summary>
    ''' Values for intFilterBy. They choose whether GetCriteriaByUser filters on the user combo or
    ''' the domain combo.
    ''' </summary>
    Private Const BY_USER As Integer = 0
    Private Const BY_DOMAIN As Integer = 1

    ''' <summary>
    ''' InitializeComponent must run first because the later steps use designer-created controls
    ''' such as imgList2. The request log file is created before any data is loaded. The export
    ''' controller is created here, so it exists before the export button can be used.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        InitializeImageLists()
        CreateSourceFileIfNotExists()
        RegisterControllers()
    End Sub

    ''' <summary>
    ''' Implements IProgressDisplayer over the status label. RegisterControllers registers this form
    ''' as that service in the controller's container, so text set through the service shows in
    ''' lblStatusUser.
    ''' </summary>
    Public Property Message() As String Implements IProgressDisplayer.Message
        Get
            Return CvUiUtil.GetControlText(lblStatusUser)
        End Get
        Set(ByVal Value As String)
            CvUiUtil.UpdateControlText(lblStatusUser, Value)
        End Set
    End Property

    ''' <summary>
    ''' Runs when the type filter changes, including when tabMain_SelectedIndexChanged sets it to
    ''' All on the first visit to the content tab. It clears the tree, puts a loading placeholder in
    ''' it, and then RefreshTreeView rebuilds everything synchronously and replaces the placeholder
    ''' with the new root.
    ''' </summary>
    Private Sub cmbFilterByType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbFilterByType.SelectedIndexChanged
        Me.tvLibraryRecords.Nodes.Clear()
        Me.tvLibraryRecords.Refresh()
        Me.tvLibraryRecords.Nodes.AddRange(New TreeNode() {New TreeNode("Loading data. Please wait  ... ")})
        RefreshTreeView()
    End Sub

    ''' <summary>
    ''' Each new selection reloads the right-hand lists for the chosen node.
    ''' </summary>
    Private Sub tvLibraryRecords_AfterSelect(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvLibraryRecords.AfterSelect
        UpdateItemInformation(e.Node)
    End Sub

    ''' <summary>
    ''' Shared by both content-tab date pickers. It acts only while the content tab is shown,
    ''' because it overwrites the shared Criteria; a date change then re-queries the selected record
    ''' with the new range. Any exception is swallowed, so a failure here is silent.
    ''' </summary>
    Private Sub dtpDateLib_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dtpDateFromLib.ValueChanged, dtpDateToLib.ValueChanged
        Try
            If tabMain.SelectedIndex = 1 Then
                CvRequestDataAccess.Criteria = GetCriteriaByContent()
                If Not tvLibraryRecords.SelectedNode Is Nothing Then
                    UpdateItemInformation(tvLibraryRecords.SelectedNode)
                End If
            End If
        Catch
            ' Ignore any hidden errors.
        End Try

    End Sub

    ''' <summary>
    ''' Animates the list of the selected object type one 16-pixel step per tick. The list is chosen
    ''' by the type text that UpdateItemInformation wrote into lblSelObjectType. The video list
    ''' already sits in the top slot, so it only grows: going from 80 to 416 takes 21 growth ticks,
    ''' plus one more tick to clamp the height and stop the timer.
    ''' </summary>
    Private Sub TimerAnimation_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerAnimation.Tick

        If lblSelObjectType.Text = "Video" Then
            Me.lvVideoAccessedLib.Enabled = True
            lvVideoAccessedLib.BringToFront()
            If lvVideoAccessedLib.Size.Height < LIBRARY_LIST_VIEW_HEIGHT_MAX Then
                lvVideoAccessedLib.Size = New Size(lvVideoAccessedLib.Size.Width, lvVideoAccessedLib.Size.Height + 16)

            Else
                ' At or past the maximum, the height is set to exactly 416 and the timer is
                ' stopped, which ends the animation.
                lvVideoAccessedLib.Size = New Size(lvVideoAccessedLib.Size.Width, LIBRARY_LIST_VIEW_HEIGHT_MAX)
                TimerAnimation.Stop()
            End If
        ElseIf lblSelObjectType.Text = "Learning Object" Then
            ' The other lists first slide up 16 pixels per tick until they reach the top slot, and
            ' only then grow. Learning Object starts at 240, so it needs (240 - 128) / 16 = 7
            ' sliding ticks, then 21 growth ticks and a stopping tick. Audio needs 14 sliding
            ' ticks and Image Collection needs 21.
            Me.lvLearningObjecAccessedLib.Enabled = True
            lvLearningObjecAccessedLib.BringToFront()
            If lvLearningObjecAccessedLib.Size.Height < LIBRARY_LIST_VIEW_HEIGHT_MAX Then
                ' Snapping the list to the default Y before growing it keeps the top edge exactly
                ' on the top slot, even if a step would carry it past.
                If lvLearningObjecAccessedLib.Location.Y <= LIBRARY_LIST_VIEW_POSITION_Y_DEFAULT Then
                    lvLearningObjecAccessedLib.Location = New Point(lvLearningObjecAccessedLib.Location.X, LIBRARY_LIST_VIEW_POSITION_Y_DEFAULT)
                    lvLearningObjecAccessedLib.Size = New Size(lvLearningObjecAccessedLib.Size.Width, lvLearningObjecAccessedLib.Size.Height + 16)
                Else
                    lvLearningObjecAccessedLib.Location = New Point(lvLearningObjecAccessedLib.Location.X, lvLearningObjecAccessedLib.Location.Y - 16)
                End If
            Else
                lvLearningObjecAccessedLib.Size = New Size(lvLearningObjecAccessedLib.Size.Width, LIBRARY_LIST_VIEW_HEIGHT_MAX)
                TimerAnimation.Stop()
            End If
        ElseIf lblSelObjectType.Text = "Audio" Then
            Me.lvAudioAccessedLib.Enabled = True
            lvAudioAccessedLib.BringToFront()
            If lvAudioAccessedLib.Size.Height < LIBRARY_LIST_VIEW_HEIGHT_MAX Then
                If lvAudioAccessedLib.Location.Y <= LIBRARY_LIST_VIEW_POSITION_Y_DEFAULT Then
                    lvAudioAccessedLib.Location = New Point(lvAudioAccessedLib.Location.X, LIBRARY_LIST_VIEW_POSITION_Y_DEFAULT)
                    lvAudioAccessedLib.Size = New Size(lvAudioAccessedLib.Size.Width, lvAudioAccessedLib.Size.Height + 16)
                Else
                    lvAudioAccessedLib.Location = New Point(lvAudioAccessedLib.Location.X, lvAudioAccessedLib.Location.Y - 16)
                End If
            Else
                lvAudioAccessedLib.Size = New Size(lvAudioAccessedLib.Size.Width, LIBRARY_LIST_VIEW_HEIGHT_MAX)
                TimerAnimation.Stop()
            End If
        ElseIf lblSelObjectType.Text = "Image Collection" Then
            Me.lvImageAccessedLib.Enabled = True
            lvImageAccessedLib.BringToFront()
            If lvImageAccessedLib.Size.Height < LIBRARY_LIST_VIEW_HEIGHT_MAX Then
                If lvImageAccessedLib.Location.Y <= LIBRARY_LIST_VIEW_POSITION_Y_DEFAULT Then
                    lvImageAccessedLib.Location = New Point(lvImageAccessedLib.Location.X, LIBRARY_LIST_VIEW_POSITION_Y_DEFAULT)
                    lvImageAccessedLib.Size = New Size(lvImageAccessedLib.Size.Width, lvImageAccessedLib.Size.Height + 16)
                Else
                    lvImageAccessedLib.Location = New Point(lvImageAccessedLib.Location.X, lvImageAccessedLib.Location.Y - 16)
                End If
            Else
                lvImageAccessedLib.Size = New Size(lvImageAccessedLib.Size.Width, LIBRARY_LIST_VIEW_HEIGHT_MAX)
                TimerAnimation.Stop()
            End If
        End If

    End Sub

    Private Sub btnCloseLib_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCloseLib.Click
        Close()
    End Sub

    ''' <summary>
    ''' Returns all four content-tab lists to their 80-pixel height and resting slots, restores
    ''' their headings and empties them. Callers must refill the selected list afterwards, as
    ''' UpdateItemInformation does through LoadObjectUsers.
    ''' </summary>
    Private Sub ResetView()
        lvVideoAccessedLib.Size = New Size(lvVideoAccessedLib.Size.Width, LIBRARY_LIST_VIEW_HEIGHT_NORMAL)
        lvAudioAccessedLib.Size = New Size(lvAudioAccessedLib.Size.Width, LIBRARY_LIST_VIEW_HEIGHT_NORMAL)
        lvLearningObjecAccessedLib.Size = New Size(lvLearningObjecAccessedLib.Size.Width, LIBRARY_LIST_VIEW_HEIGHT_NORMAL)
        lvImageAccessedLib.Size = New Size(lvImageAccessedLib.Size.Width, LIBRARY_LIST_VIEW_HEIGHT_NORMAL)

        lvVideoAccessedLib.Location = New Point(lvVideoAccessedLib.Location.X, LIBRARY_LIST_VIEW_POSITION_Y_DEFAULT)
        lvLearningObjecAccessedLib.Location = New Point(lvLearningObjecAccessedLib.Location.X, LIBRARY_LIST_VIEW_POSITION_Y_LEARNING_OBJECT)
        lvAudioAccessedLib.Location = New Point(lvAudioAccessedLib.Location.X, LIBRARY_LIST_VIEW_POSITION_Y_AUDIO)
        lvImageAccessedLib.Location = New Point(lvImageAccessedLib.Location.X, LIBRARY_LIST_VIEW_POSITION_Y_IMAGE)

        lblVideoAccessedLib.Text = " Videos Accessed:"
        lblLearningObjectAccessedLib.Text = " Learning Objects Accessed:"
        lblAudioAccessedLib.Text = " Audio Accessed:"
        lblImageAccessLib.Text = " Image Collections Accessed:"

        lvLearningObjecAccessedLib.Items.Clear()
        lvVideoAccessedLib.Items.Clear()
        lvImageAccessedLib.Items.Clear()
        lvAudioAccessedLib.Items.Clear()

    End Sub

    ''' <summary>
    ''' Rebuilds the content tree from the library categories. Any label edit in progress is
    ''' cancelled first, because EndEdit(True) discards the edit and the nodes are about to be
    ''' replaced.
    ''' </summary>
    Private Sub RefreshTreeView()
        Try
            Dim editingNode As TreeNode = tvLibraryRecords.SelectedNode
            If (Not editingNode Is Nothing AndAlso editingNode.IsEditing) Then
                editingNode.EndEdit(True)
            End If
        Catch ex As Exception
            'hidden any error here.'
        End Try


        Dim rootCategoryNode As TreeNode = Nothing

        Try
            ' The root carries ID "0" and type "Top". Image index 4 marks it, so the expand and
            ' collapse handlers leave its icon alone. AddSubCategories fills the root before it is
            ' attached to the tree view.
            rootCategoryNode = New TreeNode
            rootCategoryNode.ImageIndex = 4
            rootCategoryNode.SelectedImageIndex = 4
            rootCategoryNode.Text = "My Library"
            rootCategoryNode.Tag = New CVTreeNodeTag(CStr(0), "My Library", "Top")

            AddSubCategories(rootCategoryNode, CStr(0))
        Catch ex As Exception

        End Try

        Try
            If Not rootCategoryNode Is Nothing Then
                ' The finished root replaces whatever the tree held, including the loading
                ' placeholder. The clear and the add sit inside BeginUpdate and EndUpdate so they
                ' repaint once. If building stopped partway, the nodes built so far are still
                ' shown and the error is dropped.
                Me.tvLibraryRecords.BeginUpdate()
                Me.tvLibraryRecords.Nodes.Clear()
                Me.tvLibraryRecords.Nodes.Add(rootCategoryNode)
                Me.tvLibraryRecords.EndUpdate()
                rootCategoryNode.Expand()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Recursively adds each child category under parentNode, descending into it before moving to
    ''' the next. It then adds the records in that category whose type passes the type filter, in
    ''' the order video, audio, image collection, learning object. Image indexes 0 to 3 mark the
    ''' record types and 5 marks a closed category. The type strings put in each CVTreeNodeTag must
    ''' match the strings that UpdateItemInformation and TimerAnimation_Tick compare against.
    ''' </summary>
    Private Sub AddSubCategories(ByVal parentNode As TreeNode, ByVal parentCategoryId As String)
        Dim objSubCategory As CvCategory
        For Each objSubCategory In CvLibraryDataAccessor.GetChildCategories(parentCategoryId)
            Dim subCategoryNode As New TreeNode
            subCategoryNode.ImageIndex = 5
            subCategoryNode.SelectedImageIndex = 5
            subCategoryNode.Text = objSubCategory.Title
            subCategoryNode.Tag = New CVTreeNodeTag(objSubCategory.ID.ToString, objSubCategory.Title, "Category")

            parentNode.Nodes.Add(subCategoryNode)
            AddSubCategories(subCategoryNode, objSubCategory.ID.ToString)
        Next

        ' With the filter set to "All", every record type is listed; otherwise only the type named
        ' by the filter text is listed.
        If cmbFilterByType.SelectedItem = "All" OrElse (cmbFilterByType.SelectedItem = "Videos") Then
            'return a list of video.'
            Dim objectVideo As CvdbRecord
            For Each objectVideo In CvLibraryDataAccessor.GetRecordList(parentCategoryId, ClkPackage.ObjectType.Video)
                Dim newNode As New TreeNode
                newNode.ImageIndex = 0
                newNode.SelectedImageIndex = 0
                newNode.Text = objectVideo.Title
                newNode.Tag = New CVTreeNodeTag(objectVideo.ID.ToString, objectVideo.Title, "Video")
                parentNode.Nodes.Add(newNode)
            Next
        End If

        If cmbFilterByType.SelectedItem = "All" Or (cmbFilterByType.SelectedItem = "Audio") Then
            'return a list of audio.'
            Dim objectAudio As CvdbRecord
            For Each objectAudio In CvLibraryDataAccessor.GetRecordList(parentCategoryId, ClkPackage.ObjectType.Audio)
                Dim newNode As New TreeNode
                newNode.ImageIndex = 1
                newNode.SelectedImageIndex = 1
                newNode.Text = objectAudio.Title
                newNode.Tag = New CVTreeNodeTag(objectAudio.ID.ToString, objectAudio.Title, "Audio")
                parentNode.Nodes.Add(newNode)
            Next
        End If

        If (cmbFilterByType.SelectedItem = "All" Or (cmbFilterByType.SelectedItem = "Image Collections")) Then
            'return a list of images.'
            Dim objectImageColelction As CvdbRecord
            For Each objectImageColelction In CvLibraryDataAccessor.GetRecordList(parentCategoryId, ClkPackage.ObjectType.Image)
                Dim newNode As New TreeNode
                newNode.ImageIndex = 2
                newNode.SelectedImageIndex = 2
                newNode.Text = objectImageColelction.Title
                newNode.Tag = New CVTreeNodeTag(objectImageColelction.ID.ToString, objectImageColelction.Title, "Image Collection")
                parentNode.Nodes.Add(newNode)
            Next
        End If

        If (cmbFilterByType.SelectedItem = "All" Or (cmbFilterByType.SelectedItem = "Learning Objects")) Then
            'return a list of learning object.'
            Dim objectLearningObject As CvdbRecord
            For Each objectLearningObject In CvLibraryDataAccessor.GetRecordList(parentCategoryId, ClkPackage.ObjectType.LearningObject)
                Dim newNode As New TreeNode
                newNode.ImageIndex = 3
                newNode.SelectedImageIndex = 3
                newNode.Text = objectLearningObject.Title
                newNode.Tag = New CVTreeNodeTag(objectLearningObject.ID.ToString, objectLearningObject.Title, "Learning Object")
                parentNode.Nodes.Add(newNode)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Fills targetListView with one row per user who requested the record behind selectedNode,
    ''' showing that user's request count, plus a bold Total row. The node's tag ID is parsed as an
    ''' integer key into CvLibraryData.RecordList, so only record nodes are passed here.
    ''' </summary>
    Private Sub LoadObjectUsers(ByVal targetListView As ListView, ByVal selectedNode As TreeNode)
        targetListView.Items.Clear()
        Dim nodeTag As CVTreeNodeTag = CType(selectedNode.Tag, CVTreeNodeTag)

        Dim accessedRecords As List(Of CvRequestDataAccess.UserBinaryRequestInfo) = CvRequestDataAccess.GetRecordBinaryRequestGroupByUser(CvLibraryData.RecordList.Item(Integer.Parse(nodeTag.ID)).ID)

        Dim total As Integer = 0

        For Each access As CvRequestDataAccess.UserBinaryRequestInfo In accessedRecords
            Dim userDisplay As String = Nothing
            If String.IsNullOrEmpty(access.User.Domain) Then
                userDisplay = access.User.User
            Else
                userDisplay = String.Format("{0}\{1}", access.User.Domain, access.User.User)
            End If

            Dim listItem As New ListViewItem(userDisplay)
            listItem.SubItems.Add(access.RequestInfoList.Count)
            targetListView.Items.Add(listItem)
            total += access.RequestInfoList.Count
        Next

        ' Example: two users with 3 and 2 requests give rows of 3 and 2 and a Total of 5. With no
        ' requests the list stays empty rather than showing a zero total.
        If total > 0 Then
            Dim totalItem As New ListViewItem("                                                           Total")
            totalItem.Font = New Font(totalItem.Font, FontStyle.Bold)
            totalItem.SubItems.Add(total.ToString)
            targetListView.Items.Add(totalItem)
        End If
    End Sub

    ''' <summary>
    ''' Shows the name and type of the selected node and sets up the four lists. A category
    ''' re-enables every list and returns them all to rest. A record disables every list except the
    ''' one for its own type, starts the expand animation for that list and fills it with per-user
    ''' counts.
    ''' </summary>
    Private Sub UpdateItemInformation(ByVal SelectedTreeNode As TreeNode)
        If Not SelectedTreeNode Is Nothing Then
            If Not SelectedTreeNode.Tag Is Nothing Then
                Me.lblSelObjectName.Text = CType(SelectedTreeNode.Tag, CVTreeNodeTag).Name
                Me.lblSelObjectType.Text = CType(SelectedTreeNode.Tag, CVTreeNodeTag).Type
                If lblSelObjectType.Text = "Category" Then
                    Me.lvAudioAccessedLib.Enabled = True
                    Me.lvImageAccessedLib.Enabled = True
                    Me.lvLearningObjecAccessedLib.Enabled = True
                    Me.lvVideoAccessedLib.Enabled = True
                    ResetView()
                Else
                    Me.lvAudioAccessedLib.Enabled = False
                    Me.lvImageAccessedLib.Enabled = False
                    Me.lvLearningObjecAccessedLib.Enabled = False
                    Me.lvVideoAccessedLib.Enabled = False
                End If

                If lblSelObjectType.Text = "Video" Then
                    Me.lvVideoAccessedLib.Enabled = True
                    TimerAnimation.Start()
                    ' The reset runs only while the list is still at rest: at normal height for
                    ' video, or in its resting slot for the other types. Selecting another record
                    ' of the same type while its list is expanded keeps the list expanded and only
                    ' reloads it. Switching to another type first collapses the list that was
                    ' expanded.
                    If lvVideoAccessedLib.Size.Height = LIBRARY_LIST_VIEW_HEIGHT_NORMAL Then
                        ResetView()
                        lblVideoAccessedLib.Text = " Video Accessed By:"
                    End If
                    LoadObjectUsers(lvVideoAccessedLib, SelectedTreeNode)
                ElseIf lblSelObjectType.Text = "Learning Object" Then
                    Me.lvLearningObjecAccessedLib.Enabled = True
                    TimerAnimation.Start()
                    If lvLearningObjecAccessedLib.Location.Y = LIBRARY_LIST_VIEW_POSITION_Y_LEARNING_OBJECT Then
                        ResetView()
                        lblVideoAccessedLib.Text = " Learning Objects Accessed By:"
                    End If
                    LoadObjectUsers(lvLearningObjecAccessedLib, SelectedTreeNode)
                ElseIf lblSelObjectType.Text = "Audio" Then
                    Me.lvAudioAccessedLib.Enabled = True
                    TimerAnimation.Start()
                    If lvAudioAccessedLib.Location.Y = LIBRARY_LIST_VIEW_POSITION_Y_AUDIO Then
                        ResetView()
                        lblVideoAccessedLib.Text = " Audio Accessed By:"
                    End If
                    LoadObjectUsers(lvAudioAccessedLib, SelectedTreeNode)
                ElseIf lblSelObjectType.Text = "Image Collection" Then
                    Me.lvImageAccessedLib.Enabled = True
                    TimerAnimation.Start()
                    If lvImageAccessedLib.Location.Y = LIBRARY_LIST_VIEW_POSITION_Y_IMAGE Then
                        ResetView()
                        lblVideoAccessedLib.Text = " Image Collections Accessed By:"
                    End If
                    LoadObjectUsers(lvImageAccessedLib, SelectedTreeNode)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Category nodes show image 5 when collapsed and image 6 when expanded. The root, marked by
    ''' image 4, keeps its own icon.
    ''' </summary>
    Private Sub tvLibraryRecords_BeforeCollapse(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles tvLibraryRecords.BeforeCollapse
        If e.Node.ImageIndex <> 4 Then
            e.Node.ImageIndex = 5
            e.Node.SelectedImageIndex = 5
        End If
    End Sub

    Private Sub tvLibraryRecords_BeforeExpand(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles tvLibraryRecords.BeforeExpand
        If e.Node.ImageIndex <> 4 Then
            e.Node.ImageIndex = 6
            e.Node.SelectedImageIndex = 6
        End If
    End Sub

    ''' <summary>
    ''' Which filter GetCriteriaByUser applies, BY_USER or BY_DOMAIN. It is set by whichever filter
    ''' combo changed last.
    ''' </summary>
    Private intFilterBy As Integer = 0
    ''' <summary>
    ''' Text typed into the user combo. When it is not empty, GetCriteriaByUser uses it in place of
    ''' the selected item, so a name missing from the list can still be queried. Choosing an item
    ''' from the list clears it.
    ''' </summary>
    Private customUserName As String = Nothing
    Private Sub cmbFilterByUser_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbFilterByUser.TextChanged
        customUserName = cmbFilterByUser.Text
    End Sub

    ''' <summary>
    ''' Auto-completes against the list while typing. The search text is the text before the caret
    ''' plus the new key, so any highlighted completion is dropped. An exact match is preferred,
    ''' then the first prefix match. On a match the item is selected and the completed remainder is
    ''' highlighted, so the next key replaces it. The key is marked handled so it is not inserted
    ''' twice. Example: with "bob" in the list, typing "b" selects "bob" with "ob" highlighted.
    ''' </summary>
    Private Sub cmbFilterByUser_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles cmbFilterByUser.KeyPress
        cmbFilterByUser.DroppedDown = True

        If Not Char.IsControl(e.KeyChar) Then
            With cmbFilterByUser
                ' Store the composed text until now.
                Dim strSearchText As String = .Text.Substring(0, .SelectionStart) + e.KeyChar
                Dim nIndex As Integer = .FindStringExact(strSearchText)
                If nIndex = -1 Then
                    nIndex = .FindString(strSearchText)
                End If
                If nIndex <> -1 Then
                    .SelectedIndex = nIndex
                    .SelectionStart = strSearchText.Length
                    .SelectionLength = .Text.Length - .SelectionStart
                    e.Handled = True ' don't let the parent class do anything with this key
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Acts only after Load has finished, because binding the data sources during Load raises this
    ''' event. Picking a user switches to user filtering and drops any typed name, so the selected
    ''' item is used. The programmatic selection made by the KeyPress handler also lands here and
    ''' reruns the report.
    ''' </summary>
    Private Sub cmbFilterByUser_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbFilterByUser.SelectedIndexChanged
        If formLoaded Then
            intFilterBy = BY_USER
            customUserName = Nothing
            ParseRequestsLog()
        End If
    End Sub

    ''' <summary>
    ''' Picking a domain switches to domain filtering; GetCriteriaByUser then forces the user to ALL
    ''' USERS.
    ''' </summary>
    Private Sub cmbFilterByDomain_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbFilterByDomain.SelectedIndexChanged
        If formLoaded Then
            intFilterBy = BY_DOMAIN
            ParseRequestsLog()
        End If
    End Sub

    ''' <summary>
    ''' A date change on the user tab reruns the whole report with the new range.
    ''' </summary>
    Private Sub dtpDateUser_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dtpDateFromUser.ValueChanged, dtpDateToUser.ValueChanged
        If formLoaded Then
            ParseRequestsLog()
        End If
    End Sub

    ''' <summary>
    ''' A single click within 10 pixels of the list's left edge, where the state image sits, toggles
    ''' the row just as a double-click does. sender is used late-bound here.
    ''' </summary>
    Private Sub lvAccessed_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lvVideoAccessedUser.Click, _
                                                                                                     lvAudioAccessedUser.Click, _
                                                                                                     lvImageAccessedUser.Click

        If sender.PointToClient(sender.MousePosition).X < 10 Then
            lvAccessed_DoubleClick(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' Toggles the chapter rows under a record row. The row under the mouse becomes the only
    ''' selection, because the toggle works on SelectedItems(0). Expanding inserts one row per
    ''' chapter right after the record, in tag order. Collapsing removes the same number of rows
    ''' that follow the record, so the chapter rows must still sit directly below it. The bold Title
    ''' header and the chapter rows carry no CVListViewTag, so accTag is Nothing and the exception
    ''' that follows is swallowed; clicking those rows does nothing.
    ''' </summary>
    Private Sub lvAccessed_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lvVideoAccessedUser.DoubleClick, _
                                                                                                          lvAudioAccessedUser.DoubleClick, _
                                                                                                          lvImageAccessedUser.DoubleClick
        Dim lvView As ListView = DirectCast(sender, ListView)
        lvView.SelectedItems.Clear()
        ' The current mouse position is converted to the list's client coordinates. A click on
        ' empty space selects nothing, and the toggle is then skipped.
        Dim clickedItem As ListViewItem = lvView.GetItemAt(lvView.PointToClient(ListView.MousePosition).X, lvView.PointToClient(ListView.MousePosition).Y)
        If clickedItem IsNot Nothing Then
            clickedItem.Selected = True
        End If
        If lvView.SelectedItems.Count > 0 Then
            Try
                Dim accTag As CVListViewTag
                accTag = CType(lvView.SelectedItems(0).Tag, CVListViewTag)
                If Not accTag.Expanded Then
                    accTag.Expanded = True
                    Dim lst As ArrayList = accTag.SubObjects
                    For i As Integer = 0 To lst.Count - 1
                        Dim lvItem As New ListViewItem
                        lvItem.Text = CType(lst(i), ArrayList)(0)
                        lvItem.SubItems.Add(CType(lst(i), ArrayList)(1))
                        If lvView.SelectedItems(0).Index = lvView.Items.Count Then
                            lvView.Items.Add(lvItem)
                        Else
                            ' Example: a record at index 2 with three chapters gets them at
                            ' indexes 3, 4 and 5. Each insert is offset by i, which keeps the
                            ' chapters in order.
                            lvView.Items.Insert(lvView.SelectedItems(0).Index + 1 + i, lvItem)
                        End If

                    Next
                    ' Writing the tag back keeps the updated flag on the item even if
                    ' CVListViewTag is a value type. State image 0 marks an expanded row and 1 a
                    ' collapsed one.
                    lvView.SelectedItems(0).Tag = accTag
                    lvView.SelectedItems(0).StateImageIndex = 0

                Else
                    Dim lst As ArrayList = accTag.SubObjects
                    For i As Integer = 0 To lst.Count - 1
                        ' Removing at the same index each time pulls the next chapter row up into
                        ' that slot, so exactly lst.Count rows after the record are removed.
                        lvView.Items.RemoveAt(lvView.SelectedItems(0).Index + 1)
                    Next
                    accTag.Expanded = False
                    lvView.SelectedItems(0).Tag = accTag
                    lvView.SelectedItems(0).StateImageIndex = 1
                End If
            Catch ex As Exception

            End Try
        End If
    End Sub

    Private Sub btnCloseUser_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCloseUser.Click
        Close()
    End Sub

    ''' <summary>
    ''' Reloads the library and request data, then reruns the user-tab report and rebuilds the
    ''' content tree, so both tabs show the fresh data. The wait cursor shows while the report runs.
    ''' </summary>
    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRefresh.Click
        'Refresh all data within this form.
        LoadLibraryContent()
        LoadRequestContent()

        Me.btnRefresh.Enabled = False
        Me.Cursor = Cursors.AppStarting
        Me.ParseRequestsLog()
        Me.Cursor = Cursors.Default
        Me.btnRefresh.Enabled = True
        RefreshTreeView()
    End Sub

    Private Sub btnExportUser_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExportUser.Click
        ExportToExcel()
    End Sub

    ''' <summary>
    ''' Adds one record row to a user-tab list and returns it. Its tag holds the chapter rows that
    ''' the double-click handler inserts: each chapter title indented by five spaces, with its
    ''' access count. The row starts collapsed, with state image 1 and Expanded set to False.
    ''' </summary>
    Private Function AddRecordToListView(ByVal targetView As ListView, ByVal recordRequestInfo As CvRequestDataAccess.RecordRequestInfo) As ListViewItem
        Dim recordTag As New CVListViewTag
        recordTag.Expanded = False
        recordTag.Title = recordRequestInfo.Record.Title
        recordTag.Count = recordRequestInfo.AccessCount

        For Each attachedFileInfo As CvRequestDataAccess.AttachedFileRequestInfo In recordRequestInfo.ChapterList
            Dim chapterFile As ElvaRiaPackageUtil.ICvdbChapter = attachedFileInfo.AttachedFile
            Dim lstTmp As New ArrayList
            lstTmp.Add(String.Format("     {0}", chapterFile.Title))
            lstTmp.Add(attachedFileInfo.AccessCount)
            recordTag.SubObjects.Add(lstTmp)
        Next

        Dim videoItem As New ListViewItem
        videoItem.Text = recordRequestInfo.Record.Title
        videoItem.Tag = recordTag
        videoItem.StateImageIndex = 1
        videoItem.SubItems.Add(recordRequestInfo.AccessCount)
        targetView.Items.Add(videoItem)
        Return videoItem
    End Function

    ''' <summary>
    ''' Builds the whole user tab from the current filters. GetCriteriaByUser is stored as the
    ''' shared Criteria first, because every CvRequestDataAccess call below reads it. The summary
    ''' has four bold type headings, each followed by records accessed, downloads and distinct files
    ''' downloaded, then an Other group; blank rows separate the groups. Any error shows a message
    ''' box and can leave the lists partly filled. The refresh button is re-enabled either way,
    ''' because that line sits outside the Try.
    ''' </summary>
    Private Sub ParseRequestsLog()
        Try
            Dim criteria As CvReportCriteria = Me.GetCriteriaByUser()
            CvRequestDataAccess.Criteria = criteria

            btnRefresh.Enabled = False

            Dim item As ListViewItem

            lvUsageStatistics.Items.Clear()
            lblUsageStatistics.Text = String.Format(" Usage Statistics for {0}", criteria.UserName)

            item = Nothing
            item = New ListViewItem("Videos")
            item.Font = New Font(item.Font, FontStyle.Bold)
            lvUsageStatistics.Items.Add(item)

            item = New ListViewItem("Videos Accessed")
            item.SubItems.Add(CvRequestDataAccess.GetRecordRequestList(DetailRequests.Video).Count)
            lvUsageStatistics.Items.Add(item)

            item = New ListViewItem("Video Chapters Downloaded")
            ' Video chapter downloads also include discovery binary requests, which have no row of
            ' their own.
            item.SubItems.Add(CvRequestDataAccess.GetBinaryRequest(BinaryRequests.VideoChapter).Count + CvRequestDataAccess.GetDiscoveryBinaryRequest().Count)
            lvUsageStatistics.Items.Add(item)

            item = New ListViewItem("Distinct Video Chapters Downloaded")
            item.SubItems.Add(CvRequestDataAccess.GetAttachedFileRequest(BinaryRequests.VideoChapter).Count)
            lvUsageStatistics.Items.Add(item)

            lvUsageStatistics.Items.Add("")

            item = New ListViewItem("Audio Items")
            item.Font = New Font(item.Font, FontStyle.Bold)
            lvUsageStatistics.Items.Add(item)

            item = New ListViewItem("Audio Items Accessed")
            item.SubItems.Add(CvRequestDataAccess.GetRecordRequestList(DetailRequests.Audio).Count)
            lvUsageStatistics.Items.Add(item)

            item = New ListViewItem("Audio Chapters Downloaded")
            item.SubItems.Add(CvRequestDataAccess.GetBinaryRequest(BinaryRequests.AudioChapter).Count)
            lvUsageStatistics.Items.Add(item)

            item = New ListViewItem("Distinct Audio Chapters Downloaded")
            item.SubItems.Add(CvRequestDataAccess.GetAttachedFileRequest(BinaryRequests.AudioChapter).Count)
            lvUsageStatistics.Items.Add(item)

            lvUsageStatistics.Items.Add("")

            item = New ListViewItem("Images")
            item.Font = New Font(item.Font, FontStyle.Bold)
            lvUsageStatistics.Items.Add(item)

            item = New ListViewItem("Image Collections Accessed")
            item.SubItems.Add(CvRequestDataAccess.GetRecordRequestList(DetailRequests.ImageCollection).Count)
            lvUsageStatistics.Items.Add(item)

            item = New ListViewItem("Images Downloaded")
            item.SubItems.Add(CvRequestDataAccess.GetBinaryRequest(BinaryRequests.ImageFile).Count)
            lvUsageStatistics.Items.Add(item)

            item = New ListViewItem("Distinct Images Downloaded")
            item.SubItems.Add(CvRequestDataAccess.GetAttachedFileRequest(BinaryRequests.ImageFile).Count)
            lvUsageStatistics.Items.Add(item)

            lvUsageStatistics.Items.Add("")

            item = New ListViewItem("Learning Objects")
            item.Font = New Font(item.Font, FontStyle.Bold)
            lvUsageStatistics.Items.Add(item)

            item = New ListViewItem("Learning Objects Accessed")
            item.SubItems.Add(CvRequestDataAccess.GetRecordRequestList(DetailRequests.LearningObject).Count)
            lvUsageStatistics.Items.Add(item)

            item = New ListViewItem("Learning Objects Downloaded")
            item.SubItems.Add(CvRequestDataAccess.GetBinaryRequest(BinaryRequests.LearningObjectFile).Count)
            lvUsageStatistics.Items.Add(item)

            item = New ListViewItem("Distinct Learning Objects Downloaded")
            item.SubItems.Add(CvRequestDataAccess.GetAttachedFileRequest(BinaryRequests.LearningObjectFile).Count)
            lvUsageStatistics.Items.Add(item)

            lvUsageStatistics.Items.Add("")

            item = New ListViewItem("Other")
            item.Font = New Font(item.Font, FontStyle.Bold)
            lvUsageStatistics.Items.Add(item)

            item = New ListViewItem("Lessons Accessed")
            item.SubItems.Add(CvRequestDataAccess.GetLessonDetailRequestList.Count)
            lvUsageStatistics.Items.Add(item)

            item = New ListViewItem("Resources Downloaded")
            item.SubItems.Add(CvRequestDataAccess.GetBinaryRequest(BinaryRequests.ResourceFile).Count)
            lvUsageStatistics.Items.Add(item)

            item = New ListViewItem("Library Searches")
            ' Library searches add advanced searches and normal searches together.
            item.SubItems.Add(CvRequestDataAccess.GetSearchRequest(SearchRequests.AdvanceSearch).Count + CvRequestDataAccess.GetSearchRequest(SearchRequests.Normal).Count)
            lvUsageStatistics.Items.Add(item)

            ' VIDEOS ACCESSED BY USER
            lblVideoAccessedUser.Text = String.Format(" Videos Accessed by {0}", criteria.UserName)
            lvVideoAccessedUser.Items.Clear()
            ' Each per-type list starts with a bold Title row. It has no tag, so the double-click
            ' handler does not toggle it.
            item = New ListViewItem("Title")
            item.Font = New Font(item.Font, FontStyle.Bold)
            lvVideoAccessedUser.Items.Add(item)

            For Each info As CvRequestDataAccess.RecordRequestInfo In CvRequestDataAccess.GetRecordRequestInfoList(DetailRequests.Video)
                AddRecordToListView(lvVideoAccessedUser, info)
            Next

            ' AUDIO ACCESSED BY USER
            lblAudioAccessedUser.Text = String.Format(" Audio Accessed by {0}", criteria.UserName)
            lvAudioAccessedUser.Items.Clear()
            item = New ListViewItem("Title")
            item.Font = New Font(item.Font, FontStyle.Bold)
            lvAudioAccessedUser.Items.Add(item)
            For Each info As CvRequestDataAccess.RecordRequestInfo In CvRequestDataAccess.GetRecordRequestInfoList(DetailRequests.Audio)
                AddRecordToListView(lvAudioAccessedUser, info)
            Next

            ' IMAGE COLLECTIONS ACCESSED BY USER
            lblImageAccessedUser.Text = String.Format(" Image Collections Accessed by {0}", criteria.UserName)
            lvImageAccessedUser.Items.Clear()
            item = New ListViewItem("Title")
            item.Font = New Font(item.Font, FontStyle.Bold)
            lvImageAccessedUser.Items.Add(item)
            For Each info As CvRequestDataAccess.RecordRequestInfo In CvRequestDataAccess.GetRecordRequestInfoList(DetailRequests.ImageCollection)
                AddRecordToListView(lvImageAccessedUser, info)
            Next

            ' LEARNING OBJECTS ACCESSED BY USER
            lblLearningObjectAccessedUser.Text = String.Format(" Learning Objects Accessed by {0}", criteria.UserName)
            lvLearningObjectAccessedUser.Items.Clear()
            item = New ListViewItem("Title")
            item.Font = New Font(item.Font, FontStyle.Bold)
            lvLearningObjectAccessedUser.Items.Add(item)
            ' Learning objects get plain rows with no tag, so they have no chapter rows to expand.
            For Each info As CvRequestDataAccess.RecordRequestInfo In CvRequestDataAccess.GetRecordRequestInfoList(DetailRequests.LearningObject)
                Dim learningObjectItem As New ListViewItem
                learningObjectItem.Text = info.Record.Title
                learningObjectItem.SubItems.Add(info.AccessCount)
                lvLearningObjectAccessedUser.Items.Add(learningObjectItem)
            Next

            ' LAST USER ACCESSED ITEM
            lblLastAccessedUser.Text = " Last Accessed"
            lvLastUseUser.Items.Clear()

            ' The last record download is preferred. The last lesson request is queried only when
            ' there is no record request at all, so any record access is shown in place of a
            ' lesson access.
            Dim lastRecordInfo As CvRequestDataAccess.RecordBinaryRequestInfo = CvRequestDataAccess.GetLastRecordBinaryRequestInfo
            Dim lastLessonInfo As CvRequestDataAccess.LessonDetailRequestInfo = Nothing
            If lastRecordInfo Is Nothing Then
                lastLessonInfo = CvRequestDataAccess.GetLastLessonRequestInfo
            End If


            If Not (lastRecordInfo Is Nothing) Then
                item = New ListViewItem("Last Use Date")
                item.SubItems.Add(lastRecordInfo.RequestInfo.RequestDate.ToLongDateString)
                lvLastUseUser.Items.Add(item)
                item = New ListViewItem("Last Use Time")
                item.SubItems.Add(lastRecordInfo.RequestInfo.RequestTime.ToShortTimeString)
                lvLastUseUser.Items.Add(item)
                item = New ListViewItem("Last Accessed")
                item.SubItems.Add(lastRecordInfo.Record.Title)
                lvLastUseUser.Items.Add(item)
                lvLastUseUser.Enabled = True
            Else
                If Not lastLessonInfo Is Nothing Then
                    item = New ListViewItem("Last Use Date")
                    item.SubItems.Add(lastLessonInfo.RequestInfo.RequestDate.ToLongDateString)
                    lvLastUseUser.Items.Add(item)
                    item = New ListViewItem("Last Use Time")
                    item.SubItems.Add(lastLessonInfo.RequestInfo.RequestTime.ToShortTimeString)
                    lvLastUseUser.Items.Add(item)
                    item = New ListViewItem("Last Accessed (Lesson)")
                    item.SubItems.Add(lastLessonInfo.Lesson.Name)
                    lvLastUseUser.Items.Add(item)
                    lvLastUseUser.Enabled = True
                Else
                    ' With neither kind of request, the list is left empty and disabled.
                    lvLastUseUser.Enabled = False
                End If
            End If

        Catch ex As Exception
            MsgBox("An error has occurred whilst processing ElvaRia. Error: -1322" + vbNewLine + vbNewLine + ex.Message + vbNewLine + vbNewLine + ex.ToString, MsgBoxStyle.Exclamation, "ElvaRia Publisher")
        End Try

        btnRefresh.Enabled = True
    End Sub

    ''' <summary>
    ''' Rebinds both filter combos to fresh user and domain lists. Each list gets a synthetic ALL
    ''' entry at index 0, the same shape Load builds.
    ''' </summary>
    Private Sub RefreshCriteriaDataSource()
        Dim lstUserName As List(Of CvRequestDataAccess.ClientNameInfo) = CvRequestDataAccess.GetClientNameList
        Dim userNameDataItem As New CvRequestDataAccess.ClientNameInfo
        userNameDataItem.FullName = "ALL USERS"
        lstUserName.Insert(0, userNameDataItem)

        Me.cmbFilterByUser.DataSource = lstUserName

        Dim lstDomains As List(Of CvRequestDataAccess.DomainNameInfo) = CvRequestDataAccess.GetClientDomainList
        Dim domainDataItem As New CvRequestDataAccess.DomainNameInfo
        domainDataItem.Name = "ALL DOMAINS"
        lstDomains.Insert(0, domainDataItem)

        Me.cmbFilterByDomain.DataSource = lstDomains
    End Sub

    ''' <summary>
    ''' Writes an XML file listing every library record of the four types that has neither a
    ''' recorded access nor a downloaded resource, then opens the folder in the shell. The rows go
    ''' into a single Records table with ID, Title and Type columns. They are grouped by type in the
    ''' order video, audio, image collection, learning object.
    ''' </summary>
    Private Sub PrintNotAccessedRecords()
        Using dsLib As New System.Data.DataSet()
            dsLib.Tables.Add("Records")
            dsLib.Tables("Records").Columns.Add("ID")
            dsLib.Tables("Records").Columns.Add("Title")
            dsLib.Tables("Records").Columns.Add("Type")

            ' Computed once and shared by all four type queries.
            Dim recordWithResourceAccessIdList As List(Of Integer) = GetRecordResourceAccessed()

            Dim recordNotAccessedList As List(Of CvdbRecord) = GetRecordNotAccessedList(DetailRequests.Video, ClkPackage.ObjectType.Video, recordWithResourceAccessIdList)
            SaveToDataSet(recordNotAccessedList, dsLib)
            recordNotAccessedList = GetRecordNotAccessedList(DetailRequests.Audio, ClkPackage.ObjectType.Audio, recordWithResourceAccessIdList)
            SaveToDataSet(recordNotAccessedList, dsLib)
            recordNotAccessedList = GetRecordNotAccessedList(DetailRequests.ImageCollection, ClkPackage.ObjectType.Image, recordWithResourceAccessIdList)
            SaveToDataSet(recordNotAccessedList, dsLib)
            recordNotAccessedList = GetRecordNotAccessedList(DetailRequests.LearningObject, ClkPackage.ObjectType.LearningObject, recordWithResourceAccessIdList)
            SaveToDataSet(recordNotAccessedList, dsLib)

            ' The folder sits under the binary data path and is created on first use.
            Dim folderroot As String = String.Format("{0}Temp\Usage Report\", CvLibraryServerInfo.BinaryDataPath)
            If Not Directory.Exists(folderroot) Then
                Directory.CreateDirectory(folderroot)
            End If
            ' The timestamp has second resolution, so two exports within the same second get the
            ' same file name.
            Dim filename As String = String.Format("{0}RecordsNotAccessed_{1}.xml", folderroot, DateTime.Now.ToString("yyyyMMddHHmmss"))
            dsLib.WriteXml(filename)

            Process.Start(folderroot)
        End Using
    End Sub

    ''' <summary>
    ''' Returns the distinct IDs of records that own at least one resource file someone downloaded.
    ''' Resource-file requests without a BinaryFile are skipped. The distinct downloaded file IDs
    ''' are joined to the keys of CvLibraryData.ResourceList, and each matching resource's RecordID
    ''' is taken once. Example: downloads of files 7, 7 and 9, where resources 7 and 9 both belong
    ''' to record 3, give [3].
    ''' </summary>
    Private Function GetRecordResourceAccessed() As List(Of Integer)
        Dim resourceAccessList As List(Of CvBinaryRequest) = CvRequestDataAccess.GetBinaryRequest(BinaryRequests.ResourceFile)
        Dim resourceBinaryAccessList As IEnumerable(Of CvBinaryRequest) = From resourceBinaryAccess As CvBinaryRequest In resourceAccessList _
                                                                            Where resourceBinaryAccess.BinaryFile IsNot Nothing
        Dim resourceBinaryOrderedAccessList As IOrderedEnumerable(Of CvBinaryRequest) = From resourceBinaryAccess As CvBinaryRequest _
                                                                           In resourceBinaryAccessList _
                                                                       Order By resourceBinaryAccess.BinaryFile.ID
        Dim resourceIdList As IEnumerable(Of Integer) = From resourceBinaryAccess As CvBinaryRequest _
                                                                                       In resourceBinaryOrderedAccessList _
                                                                               Select resourceBinaryAccess.BinaryFile.ID Distinct

        Dim recordWithResoureAccessIdList As IEnumerable(Of Integer) = From resourcePair As KeyValuePair(Of Integer, ClkPackage.Resource) In CvLibraryData.ResourceList _
                                                                        Join resourceID In resourceIdList _
                                                                        On resourcePair.Key Equals resourceID _
                                                                        Order By resourcePair.Value.RecordID _
                                                                        Select resourcePair.Value.RecordID _
                                                                        Distinct

        Return recordWithResoureAccessIdList.ToList
    End Function

    ''' <summary>
    ''' Returns the records of one package type that appear neither among the accessed records for
    ''' detailRequestType nor in recordWithResourceAccessList, sorted by title and then ID. Both
    ''' exclusions are left anti-joins: a Group Join with DefaultIfEmpty keeps only rows that have
    ''' no partner. For the record list the missing partner is Nothing; for the Integer ID list it
    ''' is 0, the Integer default. Example: video records 1, 2 and 3, where 1 was viewed and 2 had a
    ''' resource downloaded, give [3].
    ''' </summary>
    Private Function GetRecordNotAccessedList(ByVal detailRequestType As DetailRequests, ByVal objectType As ClkPackage.ObjectType, _
                                      ByVal recordWithResourceAccessList As List(Of Integer)) As List(Of CvdbRecord)
        Dim recordList As List(Of CvdbRecord) = CvRequestDataAccess.GetRecordRequestList(detailRequestType)

        Dim result As List(Of CvdbRecord) = (From recordPair As KeyValuePair(Of Integer, CvdbRecord) In CvLibraryData.RecordList _
                                             Where recordPair.Value.Package_Type = objectType _
                                             Group Join accessedRecord In recordList _
                                             On recordPair.Key Equals accessedRecord.ID Into AccessedList = Group _
                                             From recordNotAccess In AccessedList.DefaultIfEmpty _
                                             Where recordNotAccess Is Nothing _
                                             Select record = recordPair.Value _
                                             Group Join accessedRecordID In recordWithResourceAccessList _
                                             On record.ID Equals accessedRecordID Into AccessedList = Group _
                                             From accessedRecordID In AccessedList.DefaultIfEmpty _
                                             Where accessedRecordID = 0 _
                                             Order By record.Title, record.ID _
                                             Select record).ToList

        Return result
    End Function

    ''' <summary>
    ''' Appends one row per record to the Records table. Type holds the enum name of Package_Type.
    ''' </summary>
    Private Sub SaveToDataSet(ByVal recordList As List(Of CvdbRecord), ByVal destDsLib As DataSet)
        Dim table As DataTable = destDsLib.Tables("Records")

        For Each record As CvdbRecord In recordList
            table.Rows.Add(New Object() {record.ID, record.Title, record.Package_Type.ToString})
        Next
    End Sub

    ''' <summary>
    ''' False until Load finishes. Setting the dates and binding the combos during Load raises their
    ''' change events, and this flag stops those handlers from running the report before the filters
    ''' are complete.
    ''' </summary>
    Private formLoaded As Boolean = False
    ''' <summary>
    ''' Runs once. It loads the data and sets both tabs to the last six months up to today. It sets
    ''' the shared Criteria to all users and all domains, binds the filter combos and builds the
    ''' user-tab report. Finally it puts a loading placeholder in the tree; the tree itself is built
    ''' later, when the type filter is first set.
    ''' </summary>
    Private Sub UsageReportForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not formLoaded Then
            LoadLibraryContent()
            LoadRequestContent()

            lblLibraryRecords.Text = " My Library:"
            lblVideoAccessedLib.Text = " Videos Accessed:"
            lblLearningObjectAccessedLib.Text = " Learning Objects Accessed:"
            lblAudioAccessedLib.Text = " Audio Accessed:"
            lblImageAccessLib.Text = " Image Collections Accessed:"


            ' AddMonths moves to the last valid day of the target month when the current day does
            ' not exist in that month.
            dtpDateFromUser.Value = DateTime.Today.AddMonths(-6)
            dtpDateToUser.Value = DateTime.Today

            dtpDateFromLib.Value = DateTime.Today.AddMonths(-6)
            dtpDateToLib.Value = DateTime.Today

            Dim curCriteria As New CvReportCriteria
            curCriteria.DateFrom = dtpDateFromUser.Value
            curCriteria.DateTo = dtpDateToUser.Value
            curCriteria.Domain = "ALL DOMAINS"
            curCriteria.UserName = "ALL USERS"
            CvRequestDataAccess.Criteria = curCriteria

            ' A synthetic entry that sets only FullName is put at the top of the list. Selecting
            ' that same instance makes it the initial choice.
            Dim lstUserName As List(Of CvRequestDataAccess.ClientNameInfo) = CvRequestDataAccess.GetClientNameList
            Dim userNameDataItem As New CvRequestDataAccess.ClientNameInfo
            userNameDataItem.FullName = "ALL USERS"
            lstUserName.Insert(0, userNameDataItem)

            Me.cmbFilterByUser.DisplayMember = "FullName"
            Me.cmbFilterByUser.ValueMember = "FullName"
            Me.cmbFilterByUser.DataSource = lstUserName
            Me.cmbFilterByUser.SelectedItem = userNameDataItem

            Dim lstDomains As List(Of CvRequestDataAccess.DomainNameInfo) = CvRequestDataAccess.GetClientDomainList
            Dim domainDataItem As New CvRequestDataAccess.DomainNameInfo
            domainDataItem.Name = "ALL DOMAINS"
            lstDomains.Insert(0, domainDataItem)

            Me.cmbFilterByDomain.DisplayMember = "Name"
            Me.cmbFilterByDomain.ValueMember = "Name"
            Me.cmbFilterByDomain.DataSource = lstDomains
            Me.cmbFilterByDomain.SelectedItem = domainDataItem

            ParseRequestsLog()

            tvLibraryRecords.Nodes.AddRange(New TreeNode() {New TreeNode("Loading data. Please wait  ...                                                                        ")})
            tvLibraryRecords.Refresh()
            formLoaded = True
        End If
    End Sub

    ''' <summary>
    ''' Switching tabs swaps the shared Criteria to that tab's filters, because both tabs query
    ''' through the same static property.
    ''' </summary>
    Private Sub tabMain_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tabMain.SelectedIndexChanged
        If tabMain.SelectedIndex = 0 Then
            ' criteria by User
            CvRequestDataAccess.Criteria = GetCriteriaByUser()
        ElseIf tabMain.SelectedIndex = 1 Then
            ' criteria by Content
            CvRequestDataAccess.Criteria = GetCriteriaByContent()
            ' On the first visit to the content tab, the type filter is set to All. This raises
            ' its change event and builds the tree.
            If String.IsNullOrEmpty(Me.cmbFilterByType.SelectedItem) Then
                Me.cmbFilterByType.SelectedItem = "All"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reloads the library data. ThreadAbortException is passed on. Other failures are logged under
    ''' their own identifier and shown to the user but not rethrown, so the form keeps running with
    ''' whatever data the refresh left. FileNotFoundException must be caught before IOException
    ''' because it derives from IOException; in the other order, the general message would be shown
    ''' for a missing file.
    ''' </summary>
    Private Sub LoadLibraryContent()
        Try
            CvLibraryData.Refresh()
        Catch ex1 As Threading.ThreadAbortException
            Throw ex1
        Catch ex2 As FileNotFoundException
            Log.LoggerManager(Of CvLogger).RecordMessage(ex2, Nothing, "{82D3E0BF-87B0-4495-87F7-06BE466830C6}")

            Dim errorMsg As String = Nothing
            errorMsg = String.Format("ElvaRia database file could not be found:{0}{0}{1}{0}{0}Please contact your system administrator.", vbNewLine, CvLibraryServerInfo.DatabaseFilePath)
            MessageBox.Show(Me, errorMsg, "ElvaRia Publisher", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Catch ex3 As IOException
            Log.LoggerManager(Of CvLogger).RecordMessage(ex3, Nothing, "{D3A732F0-E389-4093-8F28-0E15024E1BC3}")

            Dim errorMsg As String = Nothing
            errorMsg = String.Format("An error has occurred whilst accessing ElvaRia database.{0}{0}{1}{0}{0}Error: {2}", vbNewLine, CvLibraryServerInfo.DatabaseFilePath, ex3.Message)
            MessageBox.Show(Me, errorMsg, "ElvaRia Publisher", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Catch ex4 As Exception
            Log.LoggerManager(Of CvLogger).RecordMessage(ex4, Nothing, "{F561313D-E178-4673-A0EB-29A28BB656A7}")

            Dim errorMsg As String = Nothing
            errorMsg = String.Format("An error has occurred whilst loading ElvaRia content.{0}{0}{1}", vbNewLine, ex4.Message)
            MessageBox.Show(Me, errorMsg, "ElvaRia Publisher", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as LoadLibraryContent, applied to the request log. The messages name the
    ''' request log path instead of the database path.
    ''' </summary>
    Private Sub LoadRequestContent()
        Try
            CvRequestData.Refresh()
        Catch ex1 As Threading.ThreadAbortException
            Throw ex1
        Catch ex2 As FileNotFoundException
            Log.LoggerManager(Of CvLogger).RecordMessage(ex2, Nothing, "{9501E808-2770-4858-9E59-DED0D2613CE7}")

            Dim errorMsg As String = Nothing
            errorMsg = String.Format("ElvaRia Publisher Service request log could not be found:{0}{0}{1}{0}{0}Error: -1320{0}{0}Please contact your system administrator.", vbNewLine, CvLibraryServerInfo.RequestLogFilePath)
            MessageBox.Show(Me, errorMsg, "ElvaRia Publisher", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Catch ex3 As IOException
            Log.LoggerManager(Of CvLogger).RecordMessage(ex3, Nothing, "{041E8B17-E3A0-4FDD-B1C4-8B3E671712CC}")

            Dim errorMsg As String = Nothing
            errorMsg = String.Format("An error has occurred whilst processing ElvaRia Publisher Service request log.{0}{0}{1}{0}{0}Error: {2}", vbNewLine, CvLibraryServerInfo.RequestLogFilePath, ex3.Message)
            MessageBox.Show(Me, errorMsg, "ElvaRia Publisher", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Catch ex4 As Exception
            Log.LoggerManager(Of CvLogger).RecordMessage(ex4, Nothing, "{739B8B7B-AA97-48F1-A99D-B476D3B24C4D}")

            Dim errorMsg As String = Nothing
            errorMsg = String.Format("An error has occurred whilst processing ElvaRia Publisher Service statistics. Error: -1322{0}{0}{1}", vbNewLine, ex4.Message)
            MessageBox.Show(Me, errorMsg, "ElvaRia Publisher", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Creates an empty request log when none exists, so the path is present before the request
    ''' data is first loaded. OpenOrCreate leaves a file created in the meantime untouched, and the
    ''' stream is closed at once.
    ''' </summary>
    Private Function CreateSourceFileIfNotExists() As Boolean
        If Not File.Exists(CvLibraryServerInfo.RequestLogFilePath) Then
            Using fs As New FileStream(CvLibraryServerInfo.RequestLogFilePath, FileMode.OpenOrCreate)
                'do nothing
            End Using
        End If
    End Function

    ''' <summary>
    ''' The order matters: index 0 is the open box and index 1 the closed box.
    ''' </summary>
    Private Sub InitializeImageLists()
        Me.imgList2.Images.Add(My.Resources.VideoAccessedUserIcon.OpenBox)
        Me.imgList2.Images.Add(My.Resources.VideoAccessedUserIcon.CloseBox)
    End Sub

    ''' <summary>
    ''' Builds the user-tab criteria from the date pickers and the active filter. In user mode, a
    ''' typed name wins, then the selected item's Name, then the combo text; an empty result means
    ''' ALL USERS, and the domain is always ALL DOMAINS. In domain mode, the user is ALL USERS and
    ''' the domain is the selected item's Name. A ThreadAbortException yields Nothing; any other
    ''' error is logged and yields an empty CvReportCriteria.
    ''' </summary>
    Private Function GetCriteriaByUser() As CvReportCriteria
        Try
            Dim criteria As New CvReportCriteria
            criteria.DateFrom = dtpDateFromUser.Value
            criteria.DateTo = dtpDateToUser.Value

            If Me.intFilterBy = BY_USER Then
                Dim userNameDataItem As CvRequestDataAccess.ClientNameInfo = DirectCast(Me.cmbFilterByUser.SelectedItem, CvRequestDataAccess.ClientNameInfo)
                If Not String.IsNullOrEmpty(customUserName) Then
                    criteria.UserName = customUserName
                Else
                    If Not userNameDataItem Is Nothing Then
                        criteria.UserName = userNameDataItem.Name
                    Else
                        criteria.UserName = Me.cmbFilterByUser.Text
                    End If
                End If
                If String.IsNullOrEmpty(criteria.UserName) Then
                    criteria.UserName = "ALL USERS"
                End If
                criteria.Domain = "ALL DOMAINS"
            Else
                criteria.UserName = "ALL USERS"
                Dim domainDataItem As CvRequestDataAccess.DomainNameInfo = DirectCast(Me.cmbFilterByDomain.SelectedItem, CvRequestDataAccess.DomainNameInfo)
                criteria.Domain = domainDataItem.Name
            End If

            Return criteria
        Catch ex1 As Threading.ThreadAbortException
            Return Nothing
        Catch ex As Exception
            Log.LoggerManager(Of CvLogger).RecordMessage(ex, Nothing, "{B7C0B460-6485-4f83-921F-4EE753F13DBB}")

            Return New CvReportCriteria
        End Try
    End Function

    ''' <summary>
    ''' Content-tab criteria. Only the content-tab dates vary; the user and domain are always ALL.
    ''' </summary>
    Private Function GetCriteriaByContent() As CvReportCriteria
        Try
            Dim criteria As New CvReportCriteria
            criteria.DateFrom = dtpDateFromLib.Value
            criteria.DateTo = dtpDateToLib.Value
            criteria.Domain = "ALL DOMAINS"
            criteria.UserName = "ALL USERS"
            Return criteria
        Catch ex1 As Threading.ThreadAbortException
            Return Nothing
        Catch ex As Exception
            Log.LoggerManager(Of CvLogger).RecordMessage(ex, Nothing, "{6E46C8C1-9CD5-4688-A00B-900DDE0FE9D9}")

            Return New CvReportCriteria
        End Try
    End Function

#Region "ExportToExcel"

    ''' <summary>
    ''' Register the controllers to be used in this form.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RegisterControllers()
        ' The form is registered in the container as IProgressDisplayer. The controller receives
        ' the container, so progress can reach the status label through Message.
        Dim container As New System.ComponentModel.Design.ServiceContainer()
        'Register the ProgressDisplay service that will be shared by the controllers.
        container.AddService(GetType(IProgressDisplayer), Me)

        'Create the export controller instance.
        exporter = New CvExportController(container)

        ' The two handlers added here are the only places where the export button is re-enabled
        ' after an export starts.
        AddHandler exporter.ProcedureAborted, AddressOf OnExportAborted
        AddHandler exporter.ProcedureFinished, AddressOf OnExportFinished
    End Sub

    ''' <summary>
    ''' Unregister the controllers when done.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UnregisterControllers()
        ' RemoveHandler with AddressOf to the same methods matches the delegates added in
        ' RegisterControllers. The form therefore stops receiving export events before the
        ' controller is disposed.
        If Not exporter Is Nothing Then
            RemoveHandler exporter.ProcedureAborted, AddressOf OnExportAborted
            RemoveHandler exporter.ProcedureFinished, AddressOf OnExportFinished

            exporter.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Asks for a target file, suggesting a name from the controller, and starts the export in the
    ''' controller. The export button is disabled here and stays disabled until OnExportFinished or
    ''' OnExportAborted re-enables it. Cancelling the dialog changes nothing. Errors are logged and
    ''' the full exception text is shown.
    ''' </summary>
    Private Function ExportToExcel() As Boolean
        Try
            sfdSaveReport.FileName = CvExportController.GenerateExcelFileName()
            Dim result As DialogResult = sfdSaveReport.ShowDialog(Me)

            If result = DialogResult.OK Then
                CvUiUtil.UpdateControlEnableStatus(btnExportUser, False)
                Dim excelFilePath As String = sfdSaveReport.FileName
                ' The chosen path is stored on the controller, and OnExportFinished reads it back
                ' to open the file.
                exporter.DestinationFilePath = excelFilePath
                exporter.Start(Nothing)
            End If
        Catch ex As Exception
            Log.LoggerManager(Of CvLogger).RecordMessage(ex, "Error occurred while export data to Excel.", "{C390CB31-E1A1-445d-9645-46CB8D004D9F}")

            MsgBox(ex.ToString, MsgBoxStyle.Exclamation, Me.Text)
        End Try
    End Function

    ''' <summary>
    ''' Created in the constructor by RegisterControllers, so it is set before any export can start.
    ''' </summary>
    Private exporter As CvExportController

    ''' <summary>
    ''' Builds the abort message from CvEventArgs. With no exception, it uses the generic error text
    ''' plus any message. A ThreadAbortException is reported as a user cancel. Any other exception
    ''' gives the controller's message, or default advice, followed by the exception text. If e is
    ''' not a CvEventArgs, DirectCast fails, the error is only logged and the export button stays
    ''' disabled.
    ''' </summary>
    Private Sub OnExportAborted(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim msg As String = String.Empty

        Dim packageEventArgs As CvEventArgs = Nothing

        Try
            packageEventArgs = DirectCast(e, CvEventArgs)

            If packageEventArgs.Exception Is Nothing Then
                'Warning, continuing ...
                msg = "ElvaRia Usage Report encountered an error in the export process." + vbCrLf + vbCrLf + "Please restart the program and try again later." + vbCrLf + vbCrLf + "If the problem remains please contact ElvaRia Support."

                If Not String.IsNullOrEmpty(packageEventArgs.Message) Then
                    msg = msg + vbNewLine + vbNewLine + "Error details: " + vbNewLine + packageEventArgs.Message
                End If
            Else
                If TypeOf (packageEventArgs.Exception) Is Threading.ThreadAbortException Then
                    'A thread abort indicates that the user has aborted the process.
                    msg = "ElvaRia Usage Report export process was cancelled by the user."
                Else
                    'Process aborted
                    msg = "ElvaRia Usage Report encountered an error in the export process." + vbCrLf + vbCrLf

                    If String.IsNullOrEmpty(packageEventArgs.Message) Then
                        msg = msg + "Please restart the program and try again later." + vbCrLf + vbCrLf + "If the problem remains, please contract ElvaRia Tech Support Team for further assisstance." + vbCrLf + vbCrLf
                    Else
                        msg = msg + packageEventArgs.Message + vbCrLf + vbCrLf
                    End If

                    msg = msg + "Error details: " + vbNewLine + packageEventArgs.Exception.Message
                End If
            End If

            CvUiUtil.ShowMessage(Me, msg, Text, MessageBoxIcon.Error, MessageBoxButtons.OK, MessageBoxDefaultButton.Button1)

            CvUiUtil.UpdateControlEnableStatus(btnExportUser, True)
        Catch ex1 As Threading.ThreadAbortException
            Throw ex1
        Catch ex As Exception
            Log.LoggerManager(Of CvLogger).RecordMessage(ex, "Error occurred while handling export aborted event.", "{1781CEC9-37F9-466d-B5E1-AC70685D9BBA}")

        End Try
    End Sub

    ''' <summary>
    ''' On success, opens the exported file through the shell. If the shell cannot open it, a
    ''' message with the saved path is shown instead. The export button is then re-enabled.
    ''' </summary>
    Private Sub OnExportFinished(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim ctrlImport As CvExportController = Nothing

        Try
            ctrlImport = DirectCast(sender, CvExportController)

            Try
                'Open the exported report file.
                Process.Start(ctrlImport.DestinationFilePath)
            Catch ex As Exception
                CvUiUtil.ShowMessage(Me, "Export ElvaRia Usage Report successfully." + vbCrLf + vbCrLf + "Report has been saved to file: " + vbCrLf + ctrlImport.DestinationFilePath, Text, MessageBoxIcon.Information, MessageBoxButtons.OK, MessageBoxDefaultButton.Button1)
            End Try

            CvUiUtil.UpdateControlEnableStatus(btnExportUser, True)
        Catch ex1 As Threading.ThreadAbortException
            Throw ex1
        Catch ex As Exception
            Log.LoggerManager(Of CvLogger).RecordMessage(ex, "Error occurred while handler export finished event.", "{BF1FB523-B1E3-4d70-A557-4C4E1849697A}")

        End Try
    End Sub

#End Region
End Class
