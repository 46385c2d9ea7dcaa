' Manages three kinds of settings on the access manager form: LDAP mapping profiles, per-rating
' video permissions and the lesson tree. Profiles are rows of a "Mapping" table in mappingDataset,
' which is written to and reread from the XML file at
' CvLibraryServerInfo.ProfileConfigurationFilePath. The profile buttons share the isEditingProfile
' flag: New clears it and Edit sets it, and Save then either inserts a row or updates the selected
' one before RefreshProfiles reloads the combo box from the file. Rating permissions are integer
' Tags on ratingListView items, changed by dragging items between the allowed and denied lists and
' then written to CV_AccessRatings through OleDb. The lesson tree is rebuilt recursively from
' globalDataset, keeping which nodes were selected or expanded.
Imports System.ComponentModel
Imports System.IO
Imports System.ServiceProcess

Imports Microsoft.Win32
Imports System.DirectoryServices

Imports ElvaRia.Components.MediaEditor
Imports ElvaRia.Components
Imports System.Data.Oledb

Imports ElvaRiaPackageUtil.SQL

Imports TreeViewMS

Partial Public Class AccessManagerForm
    Inherits System.Windows.Forms.Form

    Private Sub SaveProfile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles saveProfileButton.Click
        ' dTbl is Nothing here when no profile has been saved yet; the first-save branch below
        ' assigns it after creating the table.
        Dim dTbl As DataTable = mappingDataset.Tables("Mapping")
        Me.editButton.Enabled = True
        Me.saveProfileButton.Enabled = False
        deleteButton.Enabled = True
        If isEditingProfile = False Then

            ' On the first save the table and its seven string columns are created, and the file
            ' is written at once so that it holds the schema even before a row is added.
            If mappingDataset.Tables.Contains("Mapping") = False Then
                'Create table
                mappingDataset.Tables.Add("Mapping")
                dTbl = mappingDataset.Tables("Mapping")
                dTbl.Columns.Add("ProfileName")
                dTbl.Columns.Add("Mapped_member")
                dTbl.Columns.Add("Mapped_memberOf")
                dTbl.Columns.Add("Mapped_cn")
                dTbl.Columns.Add("Mapped_sAMAccountName")
                dTbl.Columns.Add("Mapped_groupFilter")
                dTbl.Columns.Add("Mapped_userFilter")
                mappingDataset.WriteXml(CvLibraryServerInfo.ProfileConfigurationFilePath)
            End If

            ' Rows.Contains(key) needs a primary key on the table; keying on ProfileName makes a
            ' duplicate name detectable before insertion.
            Dim primaryKeys As DataColumn()
            ReDim primaryKeys(1)
            primaryKeys(0) = dTbl.Columns("ProfileName")
            dTbl.PrimaryKey = primaryKeys

            ' On a duplicate name the buttons go back to their editing state and the method
            ' returns before anything is written, so the user can change the name and save again.
            If dTbl.Rows.Contains(profileTextBox.Text) = True Then
                MsgBox("The profile : " + profileTextBox.Text + " already exists, please choose another name")
                Me.editButton.Enabled = False
                Me.saveProfileButton.Enabled = True
                deleteButton.Enabled = False
                Exit Sub
            End If

            Dim dRow As DataRow = dTbl.NewRow()
            dRow("ProfileName") = profileTextBox.Text
            dRow("Mapped_member") = member_mapped_textbox.Text
            dRow("Mapped_memberOf") = memberOf_mapped_textbox.Text
            ' DataColumnCollection lookups fall back to a case-insensitive match, so "mapped_cn"
            ' finds the column created as "Mapped_cn"; the same holds for the other lower-case
            ' names here.
            dRow("mapped_cn") = cn_mapped_textbox.Text
            dRow("mapped_sAMAccountName") = samAccountName_mapped_textbox.Text
            dRow("mapped_groupFilter") = groupFilterStringTextBox.Text
            dRow("mapped_userFilter") = userFilterStringBox.Text
            dTbl.Rows.Add(dRow)

            newProfileButton.Enabled = True
            profileBox.Enabled = True
            setDefaultButton.Enabled() = True

        Else
            ' Edit mode updates the row whose ProfileName equals the combo box selection. The
            ' profile name column itself is not rewritten, so typing a new name in profileTextBox
            ' does not rename the profile.
            If mappingDataset.Tables.Contains("Mapping") Then
                For Each ddRow As DataRow In dTbl.Rows
                    If profileBox.SelectedItem = ddRow("ProfileName") Then
                        ddRow("Mapped_member") = member_mapped_textbox.Text
                        ddRow("Mapped_memberOf") = memberOf_mapped_textbox.Text
                        ddRow("mapped_cn") = cn_mapped_textbox.Text
                        ddRow("mapped_sAMAccountName") = samAccountName_mapped_textbox.Text

                        ddRow("mapped_groupFilter") = groupFilterStringTextBox.Text
                        ddRow("mapped_userFilter") = userFilterStringBox.Text
                    End If
                Next
            End If

        End If
        ' Both branches persist the whole dataset, so the file always matches the in-memory table
        ' after a save.
        mappingDataset.WriteXml(CvLibraryServerInfo.ProfileConfigurationFilePath)

        member_mapped_textbox.ReadOnly = True
        memberOf_mapped_textbox.ReadOnly = True
        cn_mapped_textbox.ReadOnly = True
        samAccountName_mapped_textbox.ReadOnly = True
        profileTextBox.ReadOnly = True
        groupFilterStringTextBox.ReadOnly = True
        userFilterStringBox.ReadOnly = True
        isEditingProfile = False


        ' RefreshProfiles rereads the file and selects index 0; the next line then moves to the
        ' last entry, which after an insert is the new profile because rows are appended at the
        ' end.
        RefreshProfiles()
        profileBox.SelectedIndex = profileBox.Items.Count - 1
        newProfileButton.Enabled = True
        setDefaultButton.Enabled() = True

        deleteButton.Visible = True
        editButton.Visible = True
        saveProfileButton.Visible = False
        saveProfileButton.Enabled = False
        saveProfileButton.SendToBack()

        ' Left is 152 while New or Edit shows Save beside Cancel; 232 is its resting position once
        ' the edit ends.
        saveProfileButton.Left = 232

        cancelProfileButton.SendToBack()
    End Sub

    ''' <summary>
    ''' Fills the mapping text boxes from the row matching the selected profile name. The "Active
    ''' Directory" entry has its edit, delete and cancel buttons disabled.
    ''' </summary>
    Private Sub ProfileBox_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles profileBox.SelectedIndexChanged
        Dim dTbl As DataTable
        If profileBox.SelectedItem = "Active Directory" Then
            editButton.Enabled = False
            deleteButton.Enabled = False
            cancelProfileButton.Enabled = False
        Else
            editButton.Enabled = True
            deleteButton.Enabled = True
            cancelProfileButton.Enabled = True
        End If

        Try
            If mappingDataset.Tables.Contains("Mapping") Then
                dTbl = mappingDataset.Tables("Mapping")
                For Each ddRow As DataRow In dTbl.Rows
                    ' A match copies all seven columns into the text boxes; if several rows share
                    ' the name, the last one wins because the loop does not stop.
                    If profileBox.SelectedItem = ddRow("ProfileName") Then
                        member_mapped_textbox.Text = ddRow("Mapped_member")
                        memberOf_mapped_textbox.Text = ddRow("Mapped_memberOf")
                        cn_mapped_textbox.Text = ddRow("mapped_cn")
                        samAccountName_mapped_textbox.Text = ddRow("mapped_sAMAccountName")
                        profileTextBox.Text = ddRow("ProfileName")
                        groupFilterStringTextBox.Text = ddRow("mapped_groupFilter")
                        userFilterStringBox.Text = ddRow("mapped_userFilter")
                    End If
                Next
            End If
        Catch ex As Exception
            ' Any failure is only logged, tagged with a fixed identifier for this call site, and
            ' the text boxes keep whatever was assigned before the error.
            ElvaRiaPackageUtil.Log.LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{27D6C752-C76B-434C-B2B5-BD803B15D393}")
        End Try
    End Sub


    ''' <summary>
    ''' Reloads profiles from the XML file. Clear removes rows but keeps the table schema, so
    ''' ReadXml refills the same "Mapping" table, and names are added to the combo box in file
    ''' order.
    ''' </summary>
    Public Sub RefreshProfiles()
        mappingDataset.Clear()
        mappingDataset.ReadXml(CvLibraryServerInfo.ProfileConfigurationFilePath)
        profileBox.Items.Clear()
        Dim dTbl As DataTable
        If mappingDataset.Tables.Contains("Mapping") Then
            dTbl = mappingDataset.Tables("Mapping")
            For Each ddRow As DataRow In dTbl.Rows
                profileBox.Items.Add(ddRow("ProfileName"))
            Next
        End If
        ' Setting SelectedIndex raises SelectedIndexChanged, which loads the first profile into
        ' the text boxes. This needs at least one profile in the list; with an empty list index 0
        ' is out of range and the ComboBox throws.
        profileBox.SelectedIndex = 0
    End Sub
    ''' <summary>
    ''' Puts the form into insert mode: the combo box is locked, all seven fields are cleared and
    ''' made writable, and isEditingProfile is False so that the next Save adds a new row.
    ''' </summary>
    Private Sub NewProfileButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles newProfileButton.Click
        profileBox.Enabled = False
        Me.profileTextBox.Enabled = True
        newProfileButton.Enabled = False

        member_mapped_textbox.ReadOnly = False
        memberOf_mapped_textbox.ReadOnly = False
        cn_mapped_textbox.ReadOnly = False
        samAccountName_mapped_textbox.ReadOnly = False
        profileTextBox.ReadOnly = False
        groupFilterStringTextBox.ReadOnly = False
        userFilterStringBox.ReadOnly = False
        isEditingProfile = False

        member_mapped_textbox.Clear()
        memberOf_mapped_textbox.Clear()
        cn_mapped_textbox.Clear()
        samAccountName_mapped_textbox.Clear()
        profileTextBox.Clear()
        groupFilterStringTextBox.Clear()
        userFilterStringBox.Clear()

        editButton.Enabled = False
        saveProfileButton.Enabled = True

        cancelProfileButton.Enabled = True

        deleteButton.Visible = False
        editButton.Visible = False

        setDefaultButton.Enabled = False

        ' Moves Save to the editing position next to Cancel; SaveProfile_Click moves it back to
        ' 232.
        saveProfileButton.Left = 152

        saveProfileButton.Visible = True
        cancelProfileButton.Visible = True


        profileTextBox.Focus()
    End Sub

    ''' <summary>
    ''' Puts the form into update mode for the selected profile. isEditingProfile set True makes
    ''' SaveProfile_Click take its update branch, and New, Delete and Set Default are disabled until
    ''' the save completes.
    ''' </summary>
    Private Sub EditButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles editButton.Click
        member_mapped_textbox.ReadOnly = False
        memberOf_mapped_textbox.ReadOnly = False
        cn_mapped_textbox.ReadOnly = False
        samAccountName_mapped_textbox.ReadOnly = False
        profileTextBox.ReadOnly = False
        editButton.Enabled = False
        saveProfileButton.Enabled = True
        deleteButton.Enabled = False
        newProfileButton.Enabled = False
        setDefaultButton.Enabled = False
        groupFilterStringTextBox.ReadOnly = False

        userFilterStringBox.ReadOnly = False

        saveProfileButton.Left = 152

        saveProfileButton.BringToFront()
        saveProfileButton.Visible = True


        cancelProfileButton.Visible = True

        cancelProfileButton.BringToFront()
        cancelProfileButton.Enabled = True

        isEditingProfile = True

    End Sub

    ''' <summary>
    ''' Finds the row for the selected profile, removes it, persists the file and reloads the list.
    ''' The row is removed after the loop, because removing it during For Each would change the
    ''' collection being enumerated.
    ''' </summary>
    Private Sub DeleteButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles deleteButton.Click
        Try
            Dim dTbl As DataTable = Nothing
            Dim dRow As DataRow = Nothing
            If mappingDataset.Tables.Contains("Mapping") Then
                dTbl = mappingDataset.Tables("Mapping")
                For Each ddRow As DataRow In dTbl.Rows
                    If profileBox.SelectedItem = ddRow("ProfileName") Then
                        dRow = ddRow
                    End If
                Next
            End If
            ' dRow holds the last matching row. If no row matched it is Nothing, and the resulting
            ' exception is shown and logged by the Catch below.
            dTbl.Rows.Remove(dRow)
            mappingDataset.WriteXml(CvLibraryServerInfo.ProfileConfigurationFilePath)
            RefreshProfiles()
        Catch ex As Exception
            MsgBox("Access Manager encountered an error " & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical, Me.Text)
            ElvaRiaPackageUtil.Log.LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{13277EF9-944E-459E-8479-2388A6754BBC}")
        End Try
    End Sub

    ''' <summary>
    ''' Records the selected profile as the default under HKLM, then shows it and applies it through
    ''' SetProfileVariables.
    ''' </summary>
    Private Sub SetDefaultButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles setDefaultButton.Click
        Try
            ' The inner Try keeps a registry failure to a log entry. OpenSubKey returns Nothing
            ' when the key is missing, and writing to HKLM can be refused, but in either case the
            ' label and profile variables are still updated.
            Try
                Using regSubkey As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Elvaria\ElvaRia Library", True)
                    regSubkey.SetValue("LDAP_Profile", profileBox.SelectedItem)
                End Using
            Catch ex As Exception
                ElvaRiaPackageUtil.Log.LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{23B4598C-F143-45AA-85D0-58DE4570A32E}")
            End Try
            currentProfileUsedLabel.Text = profileBox.SelectedItem
            SetProfileVariables()
        Catch ex As Exception
            MsgBox("Access Manager encountered an error " & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical, Me.Text)
            ElvaRiaPackageUtil.Log.LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{3F8AEE44-83E3-4D05-89C0-DEB6794B236D}")
        End Try

    End Sub

    ''' <summary>
    ''' Restarts the library service so that saved settings take effect. Running: stop, confirm
    ''' Stopped, start again, report "restarted". Stop not confirmed: the user is asked to restart
    ''' manually and the second block does nothing. Not running: the user is asked whether to start
    ''' it.
    ''' </summary>
    Private Sub SaveButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles saveButton.Click
        Dim stoppedService As Boolean = False
        Dim startServiceChoice As Boolean = False
        Dim isServiceStarted As Boolean = False

        Try
            Cursor = Cursors.WaitCursor
            ' stop the service but... 
            If GetLibraryServerServiceStatus() = System.ServiceProcess.ServiceControllerStatus.Running Then
                ' The status is read again after the stop request; only a confirmed Stopped state
                ' counts as stopped, and any other state sets startServiceChoice, which suppresses
                ' every later start and message.
                ElvaRia.Components.MediaEditor.ServiceHelper.StopService(True, LIBRARY_SERIVCE_NAME)

                If GetLibraryServerServiceStatus() = System.ServiceProcess.ServiceControllerStatus.Stopped Then
                    stoppedService = True
                Else
                    MsgBox("Access Manager was unable to stop the service." & vbCrLf & vbCrLf & "Please restart ElvaRia Publisher Service Manually.", MsgBoxStyle.Information, "ElvaRia Publisher")
                    startServiceChoice = True
                End If
            End If
        Catch ex As Exception
            ' An exception here ends the method before the start phase, so no start is attempted.
            MsgBox("Access Manager was unable to stop the service " & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical, Me.Text)
            Exit Sub
        Finally
            Cursor = Cursors.Default
        End Try


        ' Not running at first and the user answers Yes: isServiceStarted is set and the final
        ' message says "started". Answering No shows "Changes were saved." and nothing more,
        ' because the status is not Running and stoppedService is False.
        Try
            Cursor = Cursors.WaitCursor
            ' If the service has been STOPPED, start it again!
            If stoppedService = True AndAlso GetLibraryServerServiceStatus() <> System.ServiceProcess.ServiceControllerStatus.Running Then
                ElvaRia.Components.MediaEditor.ServiceHelper.StartService(True, LIBRARY_SERIVCE_NAME)
            ElseIf stoppedService = False AndAlso startServiceChoice = False Then

                If MsgBox("Do you want to start ElvaRia Library Server Service?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "ElvaRia Library") = MsgBoxResult.Yes Then
                    ElvaRia.Components.MediaEditor.ServiceHelper.StartService(True, LIBRARY_SERIVCE_NAME)
                    isServiceStarted = True
                Else
                    MsgBox("Changes were saved.", MsgBoxStyle.Information, Me.Text)
                End If

            End If

            If startServiceChoice = False Then
                If GetLibraryServerServiceStatus() = System.ServiceProcess.ServiceControllerStatus.Running Then
                    If isServiceStarted = False Then
                        MsgBox("Changes were saved, and the service was restarted", MsgBoxStyle.Information, Me.Text)
                    Else
                        MsgBox("Changes were saved, and the service was started", MsgBoxStyle.Information, Me.Text)
                    End If
                ElseIf stoppedService = True Then
                    ' Show message
                    MsgBox("Access Manager was unable to start ElvaRia Publisher Service." & vbCrLf & vbCrLf & "Please start it manually.", MsgBoxStyle.Information, "ElvaRia Publisher")
                End If
            End If


        Catch ex As Exception
            MsgBox("Access Manager was unable to start the service " & vbCrLf & vbCrLf & ex.Message & ex.StackTrace, MsgBoxStyle.Critical, Me.Text)
            Exit Sub
        Finally
            Cursor = Cursors.Default
        End Try


    End Sub

    ''' <summary>
    ''' A new ServiceController is made and disposed for each call, so every call reads the current
    ''' status. A service name that does not exist makes Status throw, which SaveButton_Click's Try
    ''' blocks catch.
    ''' </summary>
    Private Function GetLibraryServerServiceStatus() As ServiceControllerStatus
        Using CVLibraryServerService As New ServiceController(LIBRARY_SERIVCE_NAME)
            Return CVLibraryServerService.Status
        End Using
    End Function

    ''' <summary>
    ''' Control.Invoke blocks until the UI thread has run IncrementProgressBar, so each pass waits
    ''' for the UI. The loop has no exit condition and runs until its thread is ended.
    ''' </summary>
    Private Sub InfiniteProgressBar()
        While True
            Me.Invoke(New IncrementProgressBarDelegate(AddressOf IncrementProgressBar), 1)
        End While
    End Sub

    ''' <summary>
    ''' ProgressBar.Increment stops at Maximum, so repeated calls leave the bar full.
    ''' </summary>
    Private Sub IncrementProgressBar(ByVal increment As Integer)
        ProgressBar1.Increment(increment)
    End Sub


    ''' <summary>
    ''' Writes each rating's Tag as PermissionValue on the CV_AccessRatings row whose Title is the
    ''' rating text. The connection is opened and closed for each item.
    ''' </summary>
    Private Sub SaveRatingPermissions(ByVal xmlpath As String, ByVal ratingPermissionsDataset As DataSet)
        ' The Try wraps the whole loop, so one failing update skips the ratings after it. The
        ' failure is shown to the user.
        Try
            For Each item As ListViewItem In ratingListView.Items
                Dim rating As String = item.Text.Trim

                ' For country code "64", compared without case, the displayed rating is mapped
                ' with ConvertNZRatingToAURating before it is used as the Title key.
                If String.Compare(_countryCode, "64", True) = 0 Then
                    rating = ConvertNZRatingToAURating(item.Text.Trim)
                End If

                Using update_videorating As New OleDbCommand("UPDATE CV_AccessRatings SET PermissionValue = @PermissionValue WHERE Title=@Title", dbConn.DataConnection)
                    Try
                        dbConn.DataConnection.Open()

                        ' OleDb binds parameters by position, not by name, so these must be added
                        ' in the order the placeholders appear in the SQL: PermissionValue first,
                        ' then Title.
                        update_videorating.Parameters.Add(New OleDbParameter("@PermissionValue", OleDbType.Integer))
                        update_videorating.Parameters.Add(New OleDbParameter("@Title", OleDbType.VarChar))

                        update_videorating.Parameters("@PermissionValue").Value = item.Tag
                        update_videorating.Parameters("@Title").Value = rating

                        update_videorating.ExecuteNonQuery()
                    Finally
                        dbConn.DataConnection.Close()
                    End Try
                End Using
            Next

        Catch ex As Exception
            Trace.WriteLine(ex.Message + ex.StackTrace)
            MsgBox("Access Manager was unable to update the database " & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical, Me.Text)
        End Try
    End Sub

    ''' <summary>
    ''' Deselecting also raises SelectedIndexChanged with no item selected; the count check skips
    ''' the refresh in that case, so RefreshRatingAccessLists runs only when there is a rating to
    ''' show.
    ''' </summary>
    Private Sub RatingListView_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ratingListView.SelectedIndexChanged
        Try
            If ratingListView.SelectedItems.Count > 0 Then
                RefreshRatingAccessLists()
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.Message + ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Dropping allowed items on the denied list adds each item's Tag to the selected rating's Tag.
    ''' Example: rating Tag 4, dropped items with Tags 1 and 2, new Tag 7. All ratings are then
    ''' saved and the lists rebuilt.
    ''' </summary>
    Private Sub VideoRatingAccessDeniedListView_DragDrop(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles videoRatingAccessDeniedListView.DragDrop
        ' Item(0) requires a selected rating in ratingListView; with none selected it throws.
        Dim selectedRating As ListViewItem = ratingListView.SelectedItems.Item(0)
        For Each selectedAllowedItem As ListViewItem In videoRatingAccessAllowedListView.SelectedItems
            selectedRating.Tag += selectedAllowedItem.Tag
        Next

        SaveRatingPermissions(CvLibraryServerInfo.ConfigurationDirPath, LoadRatingPermissionsFromDatabase())
        RefreshRatingAccessLists()
    End Sub

    ''' <summary>
    ''' The reverse move subtracts each dropped item's Tag. Example: rating Tag 7, item with Tag 2
    ''' moved back to allowed, new Tag 5.
    ''' </summary>
    Private Sub VideoRatingAccessAllowedListView_DragDrop(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles videoRatingAccessAllowedListView.DragDrop
        Dim selectedRating As ListViewItem = ratingListView.SelectedItems.Item(0)
        For Each selectedDeniedItem As ListViewItem In videoRatingAccessDeniedListView.SelectedItems
            selectedRating.Tag -= selectedDeniedItem.Tag
        Next

        SaveRatingPermissions(CvLibraryServerInfo.ConfigurationDirPath, LoadRatingPermissionsFromDatabase())
        RefreshRatingAccessLists()
    End Sub

    ''' <summary>
    ''' The drop is accepted only when the dragged item comes from the denied list, compared by
    ''' ListView name. A drag within the same list leaves Effect at None, so DragDrop never fires
    ''' for it.
    ''' </summary>
    Private Sub VideoRatingAccessAllowedListView_DragOver(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles videoRatingAccessAllowedListView.DragOver
        Dim selectedItem As ListViewItem = CType(e.Data.GetData("System.Windows.Forms.ListViewItem"), Windows.Forms.ListViewItem)
        If selectedItem.ListView.Name = "videoRatingAccessDeniedListView" Then
            e.Effect = DragDropEffects.All
        End If
    End Sub

    Private Sub VideoRatingAccessDeniedListView_DragOver(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles videoRatingAccessDeniedListView.DragOver
        Dim selectedItem As ListViewItem = CType(e.Data.GetData("System.Windows.Forms.ListViewItem"), Windows.Forms.ListViewItem)
        If selectedItem.ListView.Name = "videoRatingAccessAllowedListView" Then
            e.Effect = DragDropEffects.All
        End If
    End Sub

    ''' <summary>
    ''' Only the pressed item goes into the drag data; the drop handlers act on the source list's
    ''' SelectedItems, so a multi-selection moves together.
    ''' </summary>
    Private Sub VideoRatingAccessDeniedListView_ItemDrag(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ItemDragEventArgs) Handles videoRatingAccessDeniedListView.ItemDrag
        Try
            DoDragDrop(e.Item, DragDropEffects.Move)
        Catch ex As Exception
            MsgBox("Access Manager encountered an error " & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical, Me.Text)
        End Try
    End Sub

    Private Sub VideoRatingAccessAllowedListView_ItemDrag(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ItemDragEventArgs) Handles videoRatingAccessAllowedListView.ItemDrag
        Try
            DoDragDrop(e.Item, DragDropEffects.Move)
        Catch ex As Exception
            MsgBox("Access Manager encountered an error " & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical, Me.Text)
        End Try
    End Sub

    Private Sub videoRatingAccessDeniedListView_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles videoRatingAccessDeniedListView.KeyDown
        ' = binds tighter than And, so this tests Control together with KeyCode = A; Ctrl+A
        ' selects every item in the list, ready for a group drag.
        If e.Control And e.KeyCode = Keys.A Then
            For Each li As ListViewItem In videoRatingAccessDeniedListView.Items
                li.Selected = True
            Next
        End If
    End Sub

    Private Sub videoRatingAccessAllowedListView_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles videoRatingAccessAllowedListView.KeyDown
        If e.Control And e.KeyCode = Keys.A Then
            For Each li As ListViewItem In videoRatingAccessAllowedListView.Items
                li.Selected = True
            Next
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the lesson tree from globalDataset. It snapshots the selected and expanded nodes,
    ''' clears the tree, rebuilds it recursively, then restores the snapshot and selects the root if
    ''' nothing else is selected.
    ''' </summary>
    Private Sub refreshLessonTreeView()

        Dim selectedLessonCateoryItems As ArrayList = New ArrayList()
        Dim expandedLessonCateoryItems As ArrayList = New ArrayList()
        Dim selectedLessonItems As ArrayList = New ArrayList()
        Dim expandedLessonItems As ArrayList = New ArrayList()
        ' Snapshot failures are ignored; the lists stay empty, and the rebuild goes ahead with
        ' nothing reselected or re-expanded.
        Try
            If Not LessonTreeView Is Nothing Then
                If LessonTreeView.Nodes.Count > 0 Then
                    selectedLessonCateoryItems = ReturnSelectedLessonCategoryNodes(LessonTreeView.Nodes(0), selectedLessonCateoryItems)
                    expandedLessonCateoryItems = ReturnExpandedLessonCategoryNodes(LessonTreeView.Nodes(0), expandedLessonCateoryItems)
                    selectedLessonItems = ReturnSelectedLessonNodes(LessonTreeView.Nodes(0), selectedLessonItems)
                    expandedLessonItems = ReturnExpandedLessonNodes(LessonTreeView.Nodes(0), expandedLessonItems)
                End If
            End If
        Catch ex As Exception
            'no need to handle the exception -so do nothing

        End Try
        LessonTreeView.Nodes.Clear()
        Try
            Dim permissionValue As Integer = 0
            ' The root's value is the bitwise Or of every top-level category's and top-level
            ' lesson's PermissionValue. Example: 1 Or 4 gives 5.
            Dim childCategoriesRows() As DataRow = globalDataset.Tables("LessonCategories").Select("ParentID='0'")
            Dim i As Integer
            For i = 0 To childCategoriesRows.Length - 1
                permissionValue = CInt(childCategoriesRows(i)("PermissionValue")) Or permissionValue
            Next
            Dim lessonRows() As DataRow = globalDataset.Tables("Lessons").Select("CategoryID='0'")
            For i = 0 To lessonRows.Length - 1
                permissionValue = CInt(lessonRows(i)("PermissionValue")) Or permissionValue
            Next

            Dim lessonTreeRootNode As LessonCategoryNode

            lessonTreeRootNode = New LessonCategoryNode(0, 0, "ElvaRia Lessons", permissionValue)
            lessonTreeRootNode.Tag = permissionValue
            lessonTreeRootNode.ImageIndex = 2
            lessonTreeRootNode.SelectedImageIndex = 2

            ' The root is attached through Invoke so that the tree is changed on the UI thread;
            ' child nodes are attached the same way.
            Invoke(New addNodeDelegate(AddressOf AddNodeToNodes), LessonTreeView.Nodes, lessonTreeRootNode)
            AddLessonCategoryNodes(0, lessonTreeRootNode, globalDataset)
            AddLessonNodes(0, lessonTreeRootNode, globalDataset)
            lessonTreeRootNode.Expand()
            If Not LessonTreeView Is Nothing Then
                ' Selection and expansion are restored only after the whole tree exists, so nodes
                ' at every depth can be found.
                SelectLessonCategoryNodes(LessonTreeView.Nodes(0), selectedLessonCateoryItems)
                ExpandLessonCategoryNodes(LessonTreeView.Nodes(0), expandedLessonCateoryItems)
                SelectLessonNodes(LessonTreeView.Nodes(0), selectedLessonItems)
                ExpandLessonNodes(LessonTreeView.Nodes(0), expandedLessonItems)
            End If

            If LessonTreeView.SelectedNode Is Nothing Then LessonTreeView.SelectedNode = LessonTreeView.Nodes(0)
        Catch ex As Exception
            MsgBox(ex.Message + ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the LessonCategories rows whose ParentID equals parentID. The filter compares
    ''' against a quoted literal, matching how refreshLessonTreeView selects ParentID '0'.
    ''' </summary>
    Private Function GetChildLessonCategoriesList(ByVal LessonCategoriesDataset As DataSet, ByVal parentID As Integer) As ArrayList

        Dim refArrayList As ArrayList = New ArrayList()
        Try

            Dim childLessonCategoriesdbRows() As DataRow = LessonCategoriesDataset.Tables("LessonCategories").Select("ParentID='" & parentID & "'")
            Dim oneRow As DataRow
            For Each oneRow In childLessonCategoriesdbRows
                refArrayList.Add(oneRow)
            Next
            Return refArrayList
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Adds the child categories of NodeID under RootNode depth-first. Each child is converted to a
    ''' node, given its own subcategories by recursion and its lessons by AddLessonNodes, and then
    ''' attached to RootNode, so every subtree is complete before it joins its parent. The function
    ''' returns RootNode, which is why the recursive call yields the child node to attach. With no
    ''' children RootNode is returned unchanged. ParentID links must form a tree; a cycle would
    ''' recurse without end.
    ''' </summary>
    Private Function AddLessonCategoryNodes(ByVal NodeID As Integer, ByVal RootNode As TreeNode, ByVal LessonCategoriesDataset As DataSet) As LessonCategoryNode

        Try

            Dim returnList As ArrayList = GetChildLessonCategoriesList(LessonCategoriesDataset, NodeID)
            If returnList.Count = 0 Then
            Else
                Dim i As Integer
                For i = 0 To returnList.Count - 1
                    Dim tempLessonNode As LessonCategoryNode = CvTransformer.TransformToLessonCategoryNode(returnList(i))
                    tempLessonNode.ImageIndex = 0
                    tempLessonNode.SelectedImageIndex = 0

                    ' Tag mirrors PermissionValue, matching the root node, whose Tag is its
                    ' combined value.
                    tempLessonNode.Tag = tempLessonNode.PermissionValue
                    Dim addedNode As LessonCategoryNode = AddLessonCategoryNodes(tempLessonNode.CategoryID, tempLessonNode, LessonCategoriesDataset)
                    AddLessonNodes(tempLessonNode.CategoryID, tempLessonNode, LessonCategoriesDataset)
                    Invoke(New addNodeDelegate(AddressOf AddNodeToNodes), RootNode.Nodes, addedNode)
                Next

            End If
            Return RootNode
        Catch ex As Exception
            Throw ex
        End Try
    End Function


End Class
