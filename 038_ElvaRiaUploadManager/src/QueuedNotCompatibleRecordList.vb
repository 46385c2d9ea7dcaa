' Shows queued records that are flagged as incompatible in a grouped ListView, with one group per
' category, and offers a right-click menu to browse to a record or chapter, re-upload it, open its
' sync form or drop it from the upload queue. SetData must supply the panel data before
' LoadContent, because RefreshList reads everything from panelData.IncompatibleData and does
' nothing without it. A rebuild runs on the UI thread behind an interlocked flag and fills two
' maps. One map links each category or record to its list entry, and the other lists the chapters
' of each record that have errors. The mouse handler and the menu handlers look up both maps, and
' the removal handlers keep them in step with the list.
Imports System.Threading
Imports ElvaRia.Core
Imports ElvaRia.CvControls.Interfaces
Imports ElvaRia.CvcForms
Imports ElvaRia.Upload.Manager.Controller
Imports ElvaRiaPackageUtil
Imports ElvaRia.Upload.Components.IPC.ServiceIPC
Imports ElvaRia.Tracking.Utils

Partial Class QueuedNotCompatibleRecordList

#Region "Non-UI Fields and Properties"

    ''' <summary>
    ''' Rebuild guard used through Interlocked: 0 means free and 1 means a rebuild is running. A
    ''' RefreshList that finds it at 1 returns at once without waiting, so that refresh is skipped
    ''' rather than queued.
    ''' </summary>
    Private libraryListLocked As Integer = 0

    ''' <summary>
    ''' Comes from SetData and is shared with the parent form. It holds the IncompatibleData source
    ''' and LastSelectedContent, which lets a rebuild restore the user's last pick.
    ''' </summary>
    Private panelData As QueuedNotCompatibleRecordDetailsForm.ContentPanelData

    ''' <summary>
    ''' Read once when the control is created. It gives the licence name used as the root title and
    ''' the OnlineServiceInstalled flag that gates manual re-upload.
    ''' </summary>
    Private libInfo As ILibraryInfo = CvState.LibraryInfo

    'a mapping for content item and list item to avoid duplication of nodes
    Private contentItemList As New Dictionary(Of Object, Object)

    'contains the error detail for customized record and chapter list in error.
    Private recordErrorDetailList As Dictionary(Of CvdbRecordWithChapter, List(Of CvdbVideoChapter(Of CvdbRecordWithChapter))) =
        New Dictionary(Of CvdbRecordWithChapter, List(Of CvdbVideoChapter(Of CvdbRecordWithChapter)))

    ''' <summary>
    ''' These three are resolved in LoadContent and any of them may be Nothing. The menu visibility
    ''' logic and each handler test them before use, so a missing service only hides or disables its
    ''' actions.
    ''' </summary>
    Private rootForm As IRootForm
    Private libraryMainTree As ILibraryTreeView
    Private contentSyncStatusController As CvContentSyncStatusController

#End Region

#Region "Public functionality"

    Public Overrides Sub LoadContent()
        MyBase.LoadContent()

        ' RefreshList runs before the services are resolved because it needs only panelData and
        ' libInfo.
        RefreshList()

        rootForm = GetServiceInType(Of IRootForm)()
        libraryMainTree = GetServiceInType(Of ILibraryTreeView)()
        contentSyncStatusController = GetServiceInType(Of CvContentSyncStatusController)()
    End Sub

    ''' <summary>
    ''' Only stores the reference and triggers no rebuild, so callers follow it with LoadContent or
    ''' RefreshList.
    ''' </summary>
    Public Sub SetData(parentPanelData As QueuedNotCompatibleRecordDetailsForm.ContentPanelData)
        panelData = parentPanelData
    End Sub

#End Region

#Region "Private functionality"

    ''' <summary>
    ''' Stores the clicked item's Tag as LastSelectedContent so the next rebuild reselects it. On a
    ''' right-click it also builds the context menu for the current selection.
    ''' </summary>
    Private Sub lvLibrary_MouseDown(sender As Object, e As MouseEventArgs) Handles lvLibrary.MouseDown
        Try
            Dim targetView As ListView = DirectCast(sender, ListView)
            Dim clickedItem As ListViewItem = targetView.GetItemAt(e.X, e.Y)
            If clickedItem IsNot Nothing Then
                panelData.LastSelectedContent = clickedItem.Tag
            End If

            'if right-click on an item which is not selected, we only select that particular item.
            If e.Button = MouseButtons.Right AndAlso clickedItem IsNot Nothing AndAlso Not targetView.SelectedItems.Contains(clickedItem) Then
                ' Right-clicking an unselected item narrows the selection to that item, so the
                ' menu acts on what was clicked rather than on an older multi-selection.
                targetView.SelectedItems.Clear()
                clickedItem.Selected = True
            End If

            If e.Button = MouseButtons.Right Then
                ' The menu is detached first, so a right-click on blank space or on an item that
                ' is not a record shows no menu at all.
                targetView.ContextMenuStrip = Nothing
                If clickedItem IsNot Nothing AndAlso clickedItem.Tag IsNot Nothing AndAlso TypeOf clickedItem.Tag Is CvdbRecordWithChapter Then
                    ' Every item starts hidden, and the branches below turn on only the entries
                    ' that apply.
                    CvUiUtil.UnSafeHideAllMenuItems(cmSyncSettings)
                    If targetView.SelectedItems.Count = 1 Then

                        Dim recordWithChapter As CvdbRecordWithChapter = DirectCast(clickedItem.Tag, CvdbRecordWithChapter)

                        Dim isLibraryMainTreeInitialized As Boolean = libraryMainTree IsNot Nothing
                        ' A record with at least one error chapter gets Browse Chapter and any
                        ' other gets Browse Video. Both lead to miBrowseVideo_Click_All, which
                        ' makes the same choice again.
                        Dim isErrorChapterRequired As Boolean = recordErrorDetailList.ContainsKey(recordWithChapter)
                        If isLibraryMainTreeInitialized Then
                            If isErrorChapterRequired Then
                                miBrowseChapter.Visible = True
                            Else
                                miBrowseVideo.Visible = True
                            End If

                            sepBrowse.Visible = True
                        End If

                        '/ An incompatible video may still have the current branch installed, but
                        '/ may have additional branches as well.  If the miReupload option is being
                        '/ shown, then allow the user to reupload the selected video to the Online 
                        '/ Service.
                        '/ This situation could occur if the BRIGHTCOVE Branch is NOT INSTALLED, even 
                        '/ though the Support URL is brightcove.  In this situation, a user could
                        '/ Reset the Sync Status to NOT SYNCED.   Then, at the next upload
                        '/ process, the Token Collector will detect the newly installed 
                        '/ BRIGHTCOVE Branch and will automatically set the Sync Status
                        '/ to SYNCED.  The current code WILL attempt to upload
                        '/ a video the the Online Service regardless of whether the current branch
                        '/ is installed or not.  This allows the process to proceed to the production
                        '/ of the package file and will fail gracefully if the Branch
                        '/ is not installed with an error message to the user.  If the Branch is NOT
                        '/ installed, then it would be preferrable to bypass attempting to upload the
                        '/ package to the Online Web Service and instead PROGRESS the package directly
                        '/ from "Ready to Upload" to Ready for Production" in order to allow this
                        '/ record to be eventually reduced to "Ready to Upload Manually".

                        Dim chapterCount As Integer = If(recordWithChapter.Chapters Is Nothing, 0, recordWithChapter.Chapters.Count)
                        ' Re-upload is offered only for records with chapters. For example, with
                        ' Chapters Nothing or empty, chapterCount is 0 and all three flags stay
                        ' False, so neither re-upload entry appears.
                        Dim isReUploadRequired As Boolean = (chapterCount > 0)
                        Dim isServiceAvailable As Boolean = isReUploadRequired
                        Dim isReUploadAvailable As Boolean = isReUploadRequired

                        If isReUploadRequired Then
                            isServiceAvailable = (contentSyncStatusController IsNot Nothing)
                            miReupload.Visible = isServiceAvailable

                            ' Manual re-upload needs both the online service installed and a root
                            ' form to host the sync form.
                            isReUploadAvailable = (libInfo.OnlineServiceInstalled AndAlso rootForm IsNot Nothing)
                            miReuploadManually.Visible = isReUploadAvailable
                        End If

                        ' Removal is offered only for a record already marked Synchronized and
                        ' only when the controller exists to reset it.
                        Dim isRemoveFromUploadQueueAvailable As Boolean = (recordWithChapter.Synchronized AndAlso contentSyncStatusController IsNot Nothing)
                        miRemoveFromUploadQueue.Visible = isRemoveFromUploadQueueAvailable

                        ' The separator appears only when a re-upload entry and the remove entry
                        ' are both shown. For example, chapters > 0 with a controller, together
                        ' with Synchronized, turns it on.
                        If (isServiceAvailable OrElse isReUploadAvailable) AndAlso isRemoveFromUploadQueueAvailable Then
                            sepReupload.Visible = True
                        End If

                        ' The menu is attached during MouseDown so that it opens for this same
                        ' right-click.
                        targetView.ContextMenuStrip = cmSyncSettings

                    ElseIf targetView.SelectedItems.Count > 1 Then

                        ' With several records selected, Re-upload is shown without the chapter or
                        ' controller checks. miReupload_Click still exits when the controller is
                        ' missing.
                        miReupload.Visible = True
                        sepReupload.Visible = True

                        targetView.ContextMenuStrip = cmSyncSettings

                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Sets the control-wide tooltip to the hovered item's text and rewrites it only when the text
    ''' changes. Over blank space or an item without text, it clears the tooltip.
    ''' </summary>
    Private Sub lvLibrary_MouseMove(sender As Object, e As MouseEventArgs) Handles lvLibrary.MouseMove
        Try
            Dim targetView As ListView = DirectCast(sender, ListView)

            Dim mouseOverItem As ListViewItem = targetView.GetItemAt(e.X, e.Y)
            If mouseOverItem IsNot Nothing AndAlso Not String.IsNullOrEmpty(mouseOverItem.ToolTipText) Then
                If tipMgr.GetToolTip(targetView) <> mouseOverItem.ToolTipText Then
                    tipMgr.SetToolTip(targetView, mouseOverItem.ToolTipText)
                End If
            Else
                tipMgr.SetToolTip(targetView, String.Empty)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Browse Video and Browse Chapter share one handler path. The chosen target depends on
    ''' recordErrorDetailList, not on which entry was clicked.
    ''' </summary>
    Private Sub miBrowseVideo_Click(sender As Object, e As EventArgs) Handles miBrowseVideo.Click
        Try
            If libraryMainTree Is Nothing Then Exit Sub

            Dim targetView As ListView = lvLibrary
            miBrowseVideo_Click_All(targetView)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Same path as Browse Video, so it also lands on the record when no error chapter is recorded.
    ''' </summary>
    Private Sub miBrowseChapter_Click(sender As Object, e As EventArgs) Handles miBrowseChapter.Click
        Try
            If libraryMainTree Is Nothing Then Exit Sub

            Dim targetView As ListView = lvLibrary
            miBrowseVideo_Click_All(targetView)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Uses only the first selected item. It goes to the first error chapter in the order the
    ''' chapters were enumerated, and otherwise to the record itself.
    ''' </summary>
    Private Sub miBrowseVideo_Click_All(view As ListView)
        Try
            If view.SelectedItems Is Nothing OrElse view.SelectedItems.Count <= 0 Then Exit Sub
            Dim clickedItem As ListViewItem = view.SelectedItems.Item(0)
            If clickedItem Is Nothing OrElse clickedItem.Tag Is Nothing Then Exit Sub
            If TypeOf clickedItem.Tag Is CvdbRecordWithChapter Then
                Dim cvdbRecordWithChapter As CvdbRecordWithChapter = DirectCast(clickedItem.Tag, CvdbRecordWithChapter)
                Dim errorChapter As CvdbVideoChapter(Of CvdbRecordWithChapter) = Nothing
                If recordErrorDetailList.ContainsKey(cvdbRecordWithChapter) Then
                    Dim chapterList As List(Of CvdbVideoChapter(Of CvdbRecordWithChapter)) = recordErrorDetailList(cvdbRecordWithChapter)
                    If chapterList IsNot Nothing AndAlso chapterList.Count > 0 Then
                        errorChapter = chapterList(0)
                    End If
                End If
                If errorChapter IsNot Nothing Then
                    miBrowseVideo_Click_Chapter(errorChapter)
                Else
                    miBrowseVideo_Click_Record(cvdbRecordWithChapter)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Builds a one-step path to the record. The root form is minimized only when the main tree
    ''' reports the item as available, so that the tree is in view when it selects it.
    ''' </summary>
    Private Sub miBrowseVideo_Click_Record(record As CvdbRecordWithChapter)
        Dim recordObjectDetailList As New List(Of LibraryObjectDetails)
        recordObjectDetailList.Add(New LibraryObjectDetails() With {
                         .ObjectType = LibraryObjectTypes.Record,
                         .ObjectId = record.ID})

        If libraryMainTree.LibraryItemAvailable(recordObjectDetailList) Then
            If rootForm IsNot Nothing Then
                rootForm.Minimize()
            End If
            libraryMainTree.SelectLibraryItem(recordObjectDetailList)
        End If
    End Sub

    ''' <summary>
    ''' The record entry comes from chapter.RecordID and leads the path, and the chapter entry is
    ''' appended after it. The availability check uses the record-only path, while the selection
    ''' uses the record-then-chapter path.
    ''' </summary>
    Private Sub miBrowseVideo_Click_Chapter(chapter As CvdbVideoChapter(Of CvdbRecordWithChapter))
        Dim recordObjectDetailList As New List(Of LibraryObjectDetails)
        recordObjectDetailList.Add(New LibraryObjectDetails() With {
                         .ObjectType = LibraryObjectTypes.Record,
                         .ObjectId = chapter.RecordID})

        If libraryMainTree.LibraryItemAvailable(recordObjectDetailList) Then
            If rootForm IsNot Nothing Then
                rootForm.Minimize()
            End If

            Dim chapterObjectDetailList As New List(Of LibraryObjectDetails)
            chapterObjectDetailList.AddRange(recordObjectDetailList)
            chapterObjectDetailList.Add(New LibraryObjectDetails() With {
                                            .ObjectType = LibraryObjectTypes.Chapter,
                                            .ObjectId = chapter.ID})

            libraryMainTree.SelectLibraryItem(chapterObjectDetailList)
        End If
    End Sub

    ''' <summary>
    ''' For each selected record, asks the controller to set its sync status to True unless a sync
    ''' run is in progress. CallingComponent is set just before each call.
    ''' </summary>
    Private Sub miReupload_Click(sender As Object, e As EventArgs) Handles miReupload.Click
        Try
            If contentSyncStatusController Is Nothing Then Exit Sub
            Dim targetView As ListView = lvLibrary
            For Each selectedItem As ListViewItem In targetView.SelectedItems
                If selectedItem IsNot Nothing AndAlso selectedItem.Tag IsNot Nothing AndAlso TypeOf selectedItem.Tag Is CvdbRecordWithChapter Then
                    Dim cvdbRecordWithChapter As CvdbRecordWithChapter = DirectCast(selectedItem.Tag, CvdbRecordWithChapter)
                    If Not contentSyncStatusController.Running Then
                        contentSyncStatusController.CallingComponent = Me
                        contentSyncStatusController.ChangeRecordContentSyncStatus(cvdbRecordWithChapter, True)
                    End If

                    ' The record leaves IncompatibleData, the item map and the ListView whether or
                    ' not the status call ran. This keeps all three in step for later rebuilds and
                    ' menu lookups.
                    panelData.IncompatibleData.RemoveRecord(cvdbRecordWithChapter.ID)
                    contentItemList.Remove(cvdbRecordWithChapter)
                    selectedItem.Remove()
                End If

            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Acts on the first selected record only and opens the sync form for its ID under the root
    ''' form.
    ''' </summary>
    Private Sub miReuploadManually_Click(sender As Object, e As EventArgs) Handles miReuploadManually.Click
        Try
            If rootForm Is Nothing Then Exit Sub

            Dim selectedItem As ListViewItem = lvLibrary.SelectedItems(0)
            If selectedItem IsNot Nothing AndAlso selectedItem.Tag IsNot Nothing AndAlso TypeOf selectedItem.Tag Is CvdbRecordWithChapter Then

                Dim cvdbRecordWithChapter As CvdbRecordWithChapter = DirectCast(selectedItem.Tag, CvdbRecordWithChapter)

                'lets launch the sync form.
                CvUiUtil.ShowSyncForm(rootForm, cvdbRecordWithChapter.ID)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Mirrors miReupload_Click but passes False for the sync status. It removes the record from
    ''' the data, the map and the list the same way.
    ''' </summary>
    Private Sub miRemoveFromUploadQueue_Click(sender As Object, e As EventArgs) Handles miRemoveFromUploadQueue.Click
        Try
            If contentSyncStatusController Is Nothing Then Exit Sub
            Dim targetView As ListView = lvLibrary
            For Each selectedItem As ListViewItem In targetView.SelectedItems
                If selectedItem IsNot Nothing AndAlso selectedItem.Tag IsNot Nothing AndAlso TypeOf selectedItem.Tag Is CvdbRecordWithChapter Then
                    Dim cvdbRecordWithChapter As CvdbRecordWithChapter = DirectCast(selectedItem.Tag, CvdbRecordWithChapter)
                    If Not contentSyncStatusController.Running Then
                        contentSyncStatusController.CallingComponent = Me
                        contentSyncStatusController.ChangeRecordContentSyncStatus(cvdbRecordWithChapter, False)
                    End If

                    panelData.IncompatibleData.RemoveRecord(cvdbRecordWithChapter.ID)
                    contentItemList.Remove(cvdbRecordWithChapter)
                    selectedItem.Remove()
                End If

            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the whole list from panel data. It exits quietly when there is no data, no root
    ''' category, or when another rebuild holds the flag.
    ''' </summary>
    Public Sub RefreshList()
        Dim acquiredLock = False
        Try
            If panelData Is Nothing OrElse panelData.IncompatibleData Is Nothing Then Exit Sub
            ' CompareExchange sets the flag to 1 only if it was 0 and returns the old value. For
            ' example, with two overlapping calls, the first sees 0 and proceeds, and the second
            ' sees 1 and leaves.
            acquiredLock = (Interlocked.CompareExchange(libraryListLocked, 1, 0) = 0)
            If Not acquiredLock Then Exit Sub

            ' Category 0 serves as the root. It gets the licence name as its title on every
            ' rebuild but never gets its own group, because listing starts with its children.
            Dim rootCategory As CvCate(Of CvdbRecordWithChapter) = panelData.IncompatibleData.GetCategory(0)
            If rootCategory Is Nothing Then Exit Sub

            rootCategory.Title = libInfo.LicenceName

            AddCategoryItemsToList(lvLibrary, rootCategory)
        Catch ex As Exception

        Finally
            ' The flag is released only by the call that set it, so a call that lost the race
            ' never clears the winner's lock.
            If acquiredLock Then Interlocked.Exchange(libraryListLocked, 0)
        End Try
    End Sub

    Private Sub AddCategoryItemsToList(targetList As ListView, rootCategory As CvCate(Of CvdbRecordWithChapter))
        ' Invoke blocks until the UI thread finishes the rebuild, so the flag held by RefreshList
        ' covers the whole rebuild even when called from a worker thread.
        If targetList.InvokeRequired Then
            targetList.Invoke(New Action(Of ListView, CvCate(Of CvdbRecordWithChapter))(AddressOf AddCategoryItemsToList), targetList, rootCategory)
            Exit Sub
        End If

        ' Both maps must be emptied before the rebuild because CreateCategoryGroup and
        ' CreateRecordItem use Dictionary.Add, which throws on a key that is already present. A
        ' record listed under two categories is shown only once, under the first category met.
        contentItemList.Clear()
        recordErrorDetailList.Clear()

        ' Items and groups are also wiped, so every refresh starts from an empty view.
        targetList.Items.Clear()
        targetList.Groups.Clear()

        AddCategoryItems(targetList, rootCategory)

        ' Only records have list entries, so a remembered chapter is mapped to its parent record
        ' before the lookup.
        If panelData.LastSelectedContent IsNot Nothing Then
            Dim selectedRecord As CvdbRecordWithChapter = Nothing
            If TypeOf panelData.LastSelectedContent Is CvdbRecordWithChapter Then
                selectedRecord = DirectCast(panelData.LastSelectedContent, CvdbRecordWithChapter)
            ElseIf TypeOf panelData.LastSelectedContent Is CvdbVideoChapter(Of CvdbRecordWithChapter) Then
                Dim chapter As CvdbVideoChapter(Of CvdbRecordWithChapter) = DirectCast(panelData.LastSelectedContent, CvdbVideoChapter(Of CvdbRecordWithChapter))

                If chapter.CvdbRecordWithChapter IsNot Nothing Then
                    selectedRecord = chapter.CvdbRecordWithChapter
                End If
            End If

            ' When the remembered record is no longer listed, nothing is selected and focus is
            ' left alone.
            If selectedRecord IsNot Nothing AndAlso contentItemList.ContainsKey(selectedRecord) Then
                Dim theListViewItem As ListViewItem = DirectCast(contentItemList(selectedRecord), ListViewItem)

                theListViewItem.EnsureVisible()
                theListViewItem.Selected = True

                targetList.Focus()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing for a missing category. Otherwise it builds a group named "lstGrp" plus the
    ''' category ID, tags it with the category and records it in contentItemList.
    ''' </summary>
    Private Function CreateCategoryGroup(category As CvCate(Of CvdbRecordWithChapter)) As ListViewGroup
        If category Is Nothing Then
            Return Nothing
        End If

        Dim result As New ListViewGroup() With {
            .Header = category.Title,
            .HeaderAlignment = HorizontalAlignment.Left,
            .Name = String.Format("lstGrp{0}", category.ID),
            .Tag = category
            }

        contentItemList.Add(category, result)

        Return result
    End Function

    ''' <summary>
    ''' Returns Nothing for a missing record or one already in contentItemList. The item's own text
    ''' stays empty, so the title and the error message fill the second and third columns.
    ''' </summary>
    Private Function CreateRecordItem([record] As CvdbRecordWithChapter, categoryGroup As ListViewGroup) As ListViewItem
        If [record] Is Nothing OrElse contentItemList.ContainsKey([record]) Then
            Return Nothing
        End If

        Dim item As New ListViewItem() With {.Tag = [record],
                                             .Name = String.Format("lstItem{0}", [record].ID),
                                             .Group = categoryGroup}

        'title
        item.SubItems.Add([record].Title)
        ' Gets the first chapter error, else the record error, else an empty string. An empty
        ' result leaves the tooltip unset.
        Dim message As String = TryToGetSummarizedErrorMessage([record])
        item.SubItems.Add(message)

        If Not String.IsNullOrEmpty(message) Then
            item.ToolTipText = message
        End If

        ' An entry is added to recordErrorDetailList only when at least one chapter has an error.
        ' A ContainsKey hit elsewhere therefore means an error chapter exists.
        contentItemList.Add([record], item)
        Dim errorChapterList As List(Of CvdbVideoChapter(Of CvdbRecordWithChapter)) = TryToGetErrorChapterList([record])
        If errorChapterList IsNot Nothing AndAlso errorChapterList.Count > 0 Then
            recordErrorDetailList.Add([record], errorChapterList)
        End If

        Return item
    End Function

    ''' <summary>
    ''' Walks categories depth first, adding each group and then recursing before adding the
    ''' category's own records. ListView groups do not nest, so the tree becomes a flat preorder
    ''' list of headers. A category that fails ContainsCategory is skipped together with all its
    ''' descendants.
    ''' </summary>
    Private Sub AddCategoryItems(targetList As ListView, parentCategory As CvCate(Of CvdbRecordWithChapter))
        If parentCategory Is Nothing OrElse parentCategory.Children Is Nothing Then Exit Sub

        Dim result = From category As CvCate(Of CvdbRecordWithChapter) In parentCategory.Children
                     Where panelData.IncompatibleData.ContainsCategory(category.ID)
                     Select category

        For Each category As CvCate(Of CvdbRecordWithChapter) In result
            Dim newGroup As ListViewGroup = CreateCategoryGroup(category)
            If newGroup IsNot Nothing Then
                targetList.Groups.Add(newGroup)
                AddCategoryItems(targetList, category)
                ' Add child sections
                ' Add Child Items
                If category.Records IsNot Nothing AndAlso category.Records.Count <> 0 Then
                    ' Only records still present in IncompatibleData are listed, so records
                    ' removed by the menu handlers stay out of later rebuilds.
                    Dim [set] = From record As CvdbRecordWithChapter In category.Records
                                Where panelData.IncompatibleData.ContainsRecord(record.ID)
                                Select record
                    For Each [record] In [set]
                        Dim newItem As ListViewItem = CreateRecordItem([record], newGroup)
                        If newItem IsNot Nothing Then
                            targetList.Items.Add(newItem)
                        End If
                    Next
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Chapter errors win over the record error. For example, with chapters A (no error) and B
    ''' (message "x"), the result is "x". With no chapter errors it falls back to the record error,
    ''' and then to String.Empty rather than Nothing.
    ''' </summary>
    Private Function TryToGetSummarizedErrorMessage([record] As CvdbRecordWithChapter) As String
        If [record].Chapters IsNot Nothing AndAlso [record].Chapters.Count > 0 Then
            For Each chapter As ICvdbChapter In [record].Chapters.Values
                Dim errorDescription As String = TryToGetChapterErrorMessage(chapter)
                If Not String.IsNullOrEmpty(errorDescription) Then
                    Return errorDescription
                End If
            Next
        End If

        Dim recordErrorMessage As String = TryToGetRecordErrorMessage([record])
        If Not String.IsNullOrEmpty(recordErrorMessage) Then
            Return recordErrorMessage
        Else
            Return String.Empty
        End If
    End Function

    Private Function TryToGetRecordErrorMessage(record As CvdbRecordWithChapter) As String
        ' Nothing from GetRecordError means the record has no record-level error, and this
        ' function then returns Nothing.
        Dim recordError As RecordState = panelData.IncompatibleData.GetRecordError(record.ID)

        If recordError IsNot Nothing Then
            Return recordError.Message
        End If

        Return Nothing
    End Function

    Private Function TryToGetChapterErrorMessage(chapter As ICvdbChapter) As String
        ' Looks up the chapter's error by ID, and a Nothing result yields Nothing here.
        Dim err As ProcessError = panelData.IncompatibleData.GetChapterError(chapter.ID)

        If err IsNot Nothing Then
            Return err.Message
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Collects the chapters that have a non-empty error message, in the order Chapters.Values
    ''' yields them, cast to the chapter type the browse path takes. It always returns a list, which
    ''' is empty when nothing fails.
    ''' </summary>
    Private Function TryToGetErrorChapterList([record] As CvdbRecordWithChapter) As List(Of CvdbVideoChapter(Of CvdbRecordWithChapter))
        Dim errList As List(Of CvdbVideoChapter(Of CvdbRecordWithChapter))
        errList = New List(Of CvdbVideoChapter(Of CvdbRecordWithChapter))
        If [record].Chapters IsNot Nothing AndAlso [record].Chapters.Count > 0 Then
            For Each chapter As ICvdbChapter In [record].Chapters.Values
                Dim errorDescription As String = TryToGetChapterErrorMessage(chapter)
                If Not String.IsNullOrEmpty(errorDescription) Then
                    errList.Add(DirectCast(chapter, CvdbVideoChapter(Of CvdbRecordWithChapter)))
                End If
            Next
        End If
        Return errList
    End Function

#End Region
End Class
