' Edits lesson permissions and manages the LDAP hosts that the Access Manager form connects to.
' Dragging items between the allowed and denied list views adds or subtracts each item's Tag from
' the PermissionValue of the selected tree node. The new value is written to CV_LessonCategories
' or CV_Lessons on dbConn.DataConnection, which is opened and closed around each batch of updates.
' Category changes are then passed on to child categories and lessons, and the dataset, tree and
' lists are refreshed. The host section keeps a combo box in step with an XML hosts file, using
' button captions as its add, edit and cancel mode flags. The diagnose section runs directory
' searches against every configured host and counts the matches.
Imports System.DirectoryServices
Imports ElvaRiaPackageUtil.Log
Imports ElvaRiaPackageUtil
Imports System.Data.OleDb
Imports TreeViewMS

Imports ElvaRia.Res

Partial Public Class AccessManagerForm
    Inherits System.Windows.Forms.Form

#Region "Variables"

#End Region

#Region "Methods"

#Region "Lesson Tree Functions"

    ''' <summary>
    ''' Adds one LessonNode under rootNode for each row in the Lessons table whose CategoryID
    ''' matches. Each node gets image index 1 and carries its own PermissionValue in Tag. Nodes are
    ''' added through Me.Invoke, which runs AddNodeToNodes on the form's UI thread and waits for it,
    ''' so this method can be called from a worker thread.
    ''' </summary>
    Private Sub AddLessonNodes(ByVal CategoryID As Integer, ByVal rootNode As TreeNode, ByVal lessonDataset As DataSet)
        ' The integer is quoted inside the filter expression, so CategoryID 7 gives the filter
        ' CategoryID='7'. DataTable.Select converts the literal to the column's type when it
        ' compares.
        Dim lessonRows As DataRow() = lessonDataset.Tables("Lessons").Select("CategoryID='" & CategoryID & "'")
        For Each lessonRow As DataRow In lessonRows
            Dim lessonNode As LessonNode = CvTransformer.TransformToLessonNode(lessonRow)
            lessonNode.ImageIndex = 1
            lessonNode.SelectedImageIndex = 1
            ' Tag holds the node's permission value, the same value the access list drop handlers
            ' later add to or subtract from.
            lessonNode.Tag = lessonNode.PermissionValue
            ' Invoke blocks until the UI thread has added the node, so nodes appear in the same
            ' order as lessonRows.
            Me.Invoke(New addNodeDelegate(AddressOf AddNodeToNodes), New Object() {rootNode.Nodes, lessonNode})
        Next
    End Sub

    ''' <summary>
    ''' Accepts a drop only when the dragged item comes from the allowed list, found by the
    ''' control's Name. In any other case Effect stays None, so DragDrop never fires and an item
    ''' dropped back on its own list changes nothing.
    ''' </summary>
    Private Sub LessonAccessDeniedListView_DragOver(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles lessonAccessDeniedListView.DragOver
        ' GetData with the type name returns Nothing when the drag does not carry a ListViewItem;
        ' the ItemDrag handlers pass e.Item, so list drags always do.
        Dim itemBeingDragged As ListViewItem = e.Data.GetData("System.Windows.Forms.ListViewItem")
        If itemBeingDragged IsNot Nothing AndAlso itemBeingDragged.ListView.Name = "lessonAccessAllowedListView" Then
            e.Effect = DragDropEffects.All
        End If
    End Sub

    ''' <summary>
    ''' Mirrors the denied-list check: only items dragged out of the denied list may be dropped
    ''' here.
    ''' </summary>
    Private Sub LessonAccessAllowedListView_DragOver(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles lessonAccessAllowedListView.DragOver
        '#$# now only if we're dragging from the denied list view
        Dim itemBeingDragged As ListViewItem = e.Data.GetData("System.Windows.Forms.ListViewItem")
        If itemBeingDragged IsNot Nothing AndAlso itemBeingDragged.ListView.Name = "lessonAccessDeniedListView" Then
            e.Effect = DragDropEffects.All
        End If
    End Sub

    ''' <summary>
    ''' Grants access. Each item selected in the denied list adds its Tag to the selected node's
    ''' PermissionValue, and the running total is written after every item. For example, a value of
    ''' 5 with selected items tagged 2 and 8 is written as 7 and then 15.
    ''' </summary>
    Private Sub LessonAccessAllowedListView_DragDrop(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles lessonAccessAllowedListView.DragDrop
        'update all permission values selected (should be a selection of 1 if the tree is a node and many of there are categories)

        Me.Cursor = Cursors.WaitCursor

        If TypeOf LessonTreeView.SelectedNode Is LessonCategoryNode Then
            Dim lessonCategoryNode As LessonCategoryNode = LessonTreeView.SelectedNode
            Dim listViewItem As New System.Windows.Forms.ListViewItem
            Try
                dbConn.DataConnection.Open()
                ' Works from the denied list's whole selection rather than from e.Data, so every
                ' selected item moves, not only the one under the mouse.
                For Each listViewItem In lessonAccessDeniedListView.SelectedItems
                    Using queryCommand = New OleDb.OleDbCommand("UPDATE CV_LessonCategories SET PermissionValue = @PermissionValue WHERE ID = @ID", dbConn.DataConnection)
                        queryCommand.Parameters.Add(New OleDbParameter("@PermissionValue", OleDbType.Integer))
                        queryCommand.Parameters.Add(New OleDbParameter("@ID", OleDbType.Integer))

                        ' Tag is an Object, so the addition is resolved at run time and needs Tag
                        ' to hold a number.
                        queryCommand.Parameters("@PermissionValue").Value = lessonCategoryNode.PermissionValue + listViewItem.Tag
                        queryCommand.Parameters("@ID").Value = lessonCategoryNode.CategoryID

                        queryCommand.ExecuteNonQuery()
                    End Using

                    ' The node is updated inside the loop, so the next item's UPDATE builds on the
                    ' total just written.
                    lessonCategoryNode.PermissionValue = lessonCategoryNode.PermissionValue + listViewItem.Tag
                Next
            Finally
                dbConn.DataConnection.Close()
            End Try
            ' The connection is opened again because the propagation helpers run their work while
            ' it is open; the Finally closes it even if propagation throws.
            Try
                dbConn.DataConnection.Open()
                Call PropagatePermissionsToChildLessonCategories(lessonCategoryNode.CategoryID, lessonCategoryNode.PermissionValue)
                Call PropagatePermissionsToChildLessons(lessonCategoryNode.CategoryID, lessonCategoryNode.PermissionValue)
            Finally
                dbConn.DataConnection.Close()
            End Try
        ElseIf TypeOf LessonTreeView.SelectedNode Is LessonNode Then
            Dim lessonNode As LessonNode = LessonTreeView.SelectedNode
            Try
                dbConn.DataConnection.Open()
                For Each listViewItem As ListViewItem In lessonAccessDeniedListView.SelectedItems
                    Using queryCommand = New OleDb.OleDbCommand("UPDATE CV_Lessons SET PermissionValue = @PermissionValue WHERE LessonID = @ID", dbConn.DataConnection)
                        queryCommand.Parameters.Add(New OleDbParameter("@PermissionValue", OleDbType.Integer))
                        queryCommand.Parameters.Add(New OleDbParameter("@ID", OleDbType.Integer))

                        queryCommand.Parameters("@PermissionValue").Value = lessonNode.PermissionValue + listViewItem.Tag
                        queryCommand.Parameters("@ID").Value = lessonNode.LessonID

                        queryCommand.ExecuteNonQuery()
                    End Using

                    lessonNode.PermissionValue = lessonNode.PermissionValue + listViewItem.Tag
                Next
            Finally
                dbConn.DataConnection.Close()
            End Try
        End If
        ' Runs after either branch, and also when the selected node is neither type and nothing
        ' was written, so the tree and lists always show the stored values after a drop.
        RefreshDataset()
        Call refreshLessonTreeView()
        Call RefreshLessonAccessLists()
        Me.Cursor = Cursors.Default
    End Sub


    ''' <summary>
    ''' Starts a drag that carries the ListViewItem itself. The DragOver handlers answer with All,
    ''' which includes the Move offered here.
    ''' </summary>
    Private Sub LessonAccessAllowedListView_ItemDrag(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ItemDragEventArgs) Handles lessonAccessAllowedListView.ItemDrag
        Try
            Me.DoDragDrop(e.Item, DragDropEffects.Move)
        Catch ex As Exception
            MsgBox("Access Manager encountered an error " & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical, Me.Text)
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes the access lists only for permission nodes. Errors go to the trace output instead
    ''' of a dialog, so a failed refresh leaves the lists as they were.
    ''' </summary>
    Private Sub LessonTreeView_AfterSelect(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles LessonTreeView.AfterSelect
        Try
            If TypeOf LessonTreeView.SelectedNode Is LibraryObjectPermissionNode Then
                Call RefreshLessonAccessLists()
            End If
        Catch errorMessage As Exception
            System.Diagnostics.Trace.WriteLine(errorMessage.Message & errorMessage.StackTrace)
        End Try
    End Sub

    Private Sub lessonAccessAllowedListView_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles lessonAccessAllowedListView.KeyDown
        ' = binds tighter than And, so this reads Control And (KeyCode = A). Ctrl+A selects every
        ' item, and the drop handlers then move all of them.
        If e.Control And e.KeyCode = Keys.A Then
            For Each listViewItem As ListViewItem In lessonAccessAllowedListView.Items
                listViewItem.Selected = True
            Next
        End If
    End Sub

    Private Sub lessonAccessDeniedListView_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles lessonAccessDeniedListView.KeyDown
        If e.Control And e.KeyCode = Keys.A Then
            For Each listViewItem As ListViewItem In lessonAccessDeniedListView.Items
                listViewItem.Selected = True
            Next
        End If
    End Sub

    ''' <summary>
    ''' Revokes access, the inverse of the allowed-list drop. Each item selected in the allowed list
    ''' subtracts its Tag, so 15 with items tagged 8 and 2 is written as 7 and then 5.
    ''' </summary>
    Private Sub LessonAccessDeniedListView_DragDrop(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles lessonAccessDeniedListView.DragDrop
        'update all permission values selected (should be a selection of 1 if the tree is a node and many of there are categories)

        Me.Cursor = Cursors.WaitCursor

        If TypeOf LessonTreeView.SelectedNode Is LessonCategoryNode Then
            Dim lessonCategoryNode As LessonCategoryNode = LessonTreeView.SelectedNode
            Dim listViewItem As New System.Windows.Forms.ListViewItem
            ' In the category branch the connection is opened and closed once per item, inside the
            ' Using, not once for the whole loop.
            For Each listViewItem In lessonAccessAllowedListView.SelectedItems

                Using queryCommand = New OleDb.OleDbCommand("UPDATE CV_LessonCategories SET PermissionValue = @PermissionValue WHERE ID = @ID", dbConn.DataConnection)
                    Try
                        dbConn.DataConnection.Open()
                        queryCommand.Parameters.Add(New OleDbParameter("@PermissionValue", OleDbType.Integer))
                        queryCommand.Parameters.Add(New OleDbParameter("@ID", OleDbType.Integer))

                        queryCommand.Parameters("@PermissionValue").Value = lessonCategoryNode.PermissionValue - listViewItem.Tag
                        queryCommand.Parameters("@ID").Value = lessonCategoryNode.CategoryID

                        queryCommand.ExecuteNonQuery()
                    Finally
                        dbConn.DataConnection.Close()
                    End Try
                End Using

                ' Updated after the write, so the next item subtracts from the value just stored.
                lessonCategoryNode.PermissionValue = lessonCategoryNode.PermissionValue - listViewItem.Tag
            Next
            ' Children are updated with the Remove variants after all subtractions are done, using
            ' the category's final value.
            Try
                dbConn.DataConnection.Open()
                Call PropagatePermissionsToChildLessonCategoriesRemove(lessonCategoryNode.CategoryID, lessonCategoryNode.PermissionValue)
                Call PropagatePermissionsToChildLessonsRemove(lessonCategoryNode.CategoryID, lessonCategoryNode.PermissionValue)
            Finally
                dbConn.DataConnection.Close()
            End Try
        ElseIf TypeOf LessonTreeView.SelectedNode Is LessonNode Then
            Dim lessonNode As LessonNode = LessonTreeView.SelectedNode
            Dim listViewItem As New System.Windows.Forms.ListViewItem
            Try
                dbConn.DataConnection.Open()
                ' The lesson branch holds one open connection for the whole selection, like the
                ' grant handler.
                For Each listViewItem In lessonAccessAllowedListView.SelectedItems

                    Using queryCommand = New OleDb.OleDbCommand("UPDATE CV_Lessons SET PermissionValue = @PermissionValue WHERE LessonID = @ID", dbConn.DataConnection)
                        queryCommand.Parameters.Add(New OleDbParameter("@PermissionValue", OleDbType.Integer))
                        queryCommand.Parameters.Add(New OleDbParameter("@ID", OleDbType.Integer))

                        queryCommand.Parameters("@PermissionValue").Value = lessonNode.PermissionValue - listViewItem.Tag
                        queryCommand.Parameters("@ID").Value = lessonNode.LessonID

                        queryCommand.ExecuteNonQuery()
                    End Using

                    lessonNode.PermissionValue = lessonNode.PermissionValue - listViewItem.Tag

                Next
            Finally
                dbConn.DataConnection.Close()
            End Try
        End If
        RefreshDataset()
        Call refreshLessonTreeView()
        Call RefreshLessonAccessLists()
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub LessonAccessDeniedListView_ItemDrag(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ItemDragEventArgs) Handles lessonAccessDeniedListView.ItemDrag
        Try
            Me.DoDragDrop(e.Item, DragDropEffects.Move)
        Catch ex As Exception
            MsgBox("Access Manager encountered an error " & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical, Me.Text)
        End Try
    End Sub

#End Region

#Region "LDAP Host Functions"

    ''' <summary>
    ''' Rebuilds the host combo box from the XML hosts list and selects the last entry. With an
    ''' empty list the index becomes -1, which clears the selection, and the edit, remove and
    ''' refresh buttons are disabled. Setting SelectedIndex raises SelectedIndexChanged, which fills
    ''' in the credential boxes.
    ''' </summary>
    Private Sub RefreshHostList()
        ' Delete Strings in Combobox
        HostComboBox.Items.Clear()

        ' Each call reads the hosts afresh, so entries added or removed on disk appear here and
        ' any unsaved placeholder item is dropped.
        Dim hostsList As List(Of LdapHostInfo) = AccessManagerConfigurationManager.ReadLDAPHostsListFromXML()

        For Each hostInfo As LdapHostInfo In hostsList
            HostComboBox.Items.Add(hostInfo.Address)
        Next

        ' Select Last Item in Combobox
        HostComboBox.SelectedIndex = HostComboBox.Items.Count - 1

        ' Checked after the selection is set, so the buttons follow the rebuilt list and not the
        ' earlier one.
        If HostComboBox.Items.Count = 0 Then
            EditHostButton.Enabled = False
            RemoveHostButton.Enabled = False
            refreshButton.Enabled = False
        Else
            EditHostButton.Enabled = True
            RemoveHostButton.Enabled = True
            refreshButton.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' Fills the username and password boxes from the host whose address equals the combo text. If
    ''' addresses repeat, the last match wins. If nothing matches, the boxes keep their previous
    ''' contents unless the combo box is empty.
    ''' </summary>
    Private Sub HostComboBox_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HostComboBox.SelectedIndexChanged

        Try
            Dim hostsList As List(Of LdapHostInfo) = AccessManagerConfigurationManager.ReadLDAPHostsListFromXML()

            For Each hostInfo As LdapHostInfo In hostsList
                ' Compares the visible text rather than the index, so it also works while the box
                ' is in Simple style during an add.
                If HostComboBox.Text = hostInfo.Address Then
                    userNameTextBox.Text = hostInfo.UserName
                    passwordTextBox.Text = hostInfo.Password
                End If
            Next

            If HostComboBox.Items.Count = 0 Then
                userNameTextBox.Text = ""
                passwordTextBox.Text = ""
            End If

        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' The button caption works as a mode flag. The first click switches to add mode; the second
    ''' click checks the fields, saves the host to XML and returns the controls to browse mode.
    ''' </summary>
    Private Sub AddHost_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AddHostButton.Click

        ' Make it possible to enter text

        If AddHostButton.Text = "Add LDAP Host" Then

            ' Simple style lets the user type a new address, where DropDownList would only allow
            ' picking one.
            HostComboBox.DropDownStyle = ComboBoxStyle.Simple
            HostComboBox.Focus()
            ' A blank placeholder item is added and selected so the typed address has an entry to
            ' edit. RefreshHostList discards it after the save.
            HostComboBox.Items.Add("")

            HostComboBox.SelectedIndex = HostComboBox.Items.Count - 1

            AddHostButton.Text = "Save Host Info"

            userNameTextBox.Enabled = True
            passwordTextBox.Enabled = True

            EditHostButton.Enabled = False
            EditHostButton.Visible = False

            RemoveHostButton.Enabled = True

            RemoveHostButton.Text = "Cancel"

            refreshButton.Enabled = False

            Me.userNameTextBox.Text = ""
            Me.passwordTextBox.Text = ""
            Me.HostComboBox.Text = "LDAP://"
            Me.HostComboBox.SelectionStart = 7

            ' With Edit hidden, the Remove button, now labelled Cancel, moves up into Edit's slot
            ' at y 40. Saving or cancelling moves it back to y 64.
            RemoveHostButton.Location = New Point(608, 40)
            refreshButton.Visible = False

        Else
            ' Input validation

            Try
                ' Starts as Nothing. String concatenation treats Nothing as empty, and VB's <>
                ' counts Nothing equal to "", so the message box appears only when at least one
                ' check added text.
                Dim errorMessage As String = Nothing

                If HostComboBox.Text.Equals("") Then
                    errorMessage += "The LDAP Host field cannot be empty" + vbNewLine + vbNewLine
                End If

                If userNameTextBox.Text.Equals("") Then
                    errorMessage += "The username field cannot be empty" + vbNewLine + vbNewLine
                End If

                If passwordTextBox.Text.Equals("") Then
                    errorMessage += "The password field cannot be empty"
                End If

                ' Every empty field is reported in a single dialog, and nothing is saved until all
                ' three fields are filled.
                If errorMessage <> "" Then
                    MsgBox(errorMessage, MsgBoxStyle.Exclamation, Me.Text)
                    Exit Sub
                End If
            Catch ex As Exception
                ElvaRiaPackageUtil.Log.LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{03480AF3-8931-4AF8-B90B-B4618E3DC94A}")
            End Try
            ' End of validation
            Call AccessManagerConfigurationManager.AddLdapHostToXml(New LdapHostInfo With {.Address = HostComboBox.Text.Trim, .UserName = userNameTextBox.Text.Trim, .Password = passwordTextBox.Text.Trim})

            ' Restores browse mode: the caption flips back, the combo box becomes a pick list
            ' again and the credential boxes are locked.
            AddHostButton.Text = "Add LDAP Host"

            HostComboBox.DropDownStyle = ComboBoxStyle.DropDownList
            HostComboBox.Focus()

            EditHostButton.Enabled = True
            EditHostButton.Visible = True

            RemoveHostButton.Text = "Remove Host"

            Me.userNameTextBox.Enabled = False
            Me.passwordTextBox.Enabled = False

            RemoveHostButton.Visible = True
            refreshButton.Visible = True

            RemoveHostButton.Location = New Point(608, 64)

            ' Re-reading the file removes the placeholder item and shows the saved host.
            RefreshHostList()

        End If

    End Sub

    ''' <summary>
    ''' Makes sure the hosts file exists. If reading it fails for any reason, a dataset with an
    ''' empty LDAPHost table is written in its place. Unlike the read in RemoveHost_Click, this
    ''' replaces a file that exists but cannot be read.
    ''' </summary>
    Private Sub CreateLDAPHostsList()
        ' Read the XML catalog in DataSet
        Dim hostDataSet As DataSet = Nothing
        Try
            hostDataSet = New DataSet("LDAPHosts")
            hostDataSet.ReadXml(CvLibraryServerInfo.HostConfigurationFilePath)
        Catch ex As Exception
            ' Create XML
            hostDataSet.Tables.Add("LDAPHost")
            '   LDAP Host Table
            Dim hostTable As DataTable = hostDataSet.Tables("LDAPHost")
            ' These column names define the file layout; RemoveHost_Click matches rows on
            ' LDAPHostAddress.
            hostTable.Columns.Add("LDAPHostAddress")
            hostTable.Columns.Add("Username")
            hostTable.Columns.Add("Password")
            hostDataSet.WriteXml(CvLibraryServerInfo.HostConfigurationFilePath)
        End Try

    End Sub

    ''' <summary>
    ''' The same button removes the selected host when captioned Remove Host and cancels add or edit
    ''' mode when captioned Cancel. Any error is shown to the user and logged.
    ''' </summary>
    Private Sub RemoveHost_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RemoveHostButton.Click

        Dim itemsCount As Integer
        ' The index is saved before RefreshHostList moves the selection to the last entry, so
        ' cancel can put it back.
        itemsCount = HostComboBox.SelectedIndex

        Try
            ' In remove mode the user confirms, the file is loaded, the row whose address equals
            ' the selected item is taken out, and the file is written back before the list is
            ' rebuilt.
            If RemoveHostButton.Text = "Remove Host" Then
                If MsgBoxResult.No = MsgBox("Are you sure you want to remove : " & vbNewLine & vbNewLine & HostComboBox.SelectedItem, MsgBoxStyle.YesNo, Me.Text) Then
                    Exit Sub
                End If

                ' Read XML
                Dim hostDataSet As DataSet = Nothing
                Dim hostTable As DataTable = Nothing
                Try
                    hostDataSet = New DataSet("LDAPHosts")
                    hostDataSet.ReadXml(CvLibraryServerInfo.HostConfigurationFilePath)
                Catch ex As Exception
                    ' A hosts file that exists but cannot be read is reported, not overwritten.
                    If System.IO.File.Exists(CvLibraryServerInfo.HostConfigurationFilePath) Then Throw
                    ' Create XML
                    hostDataSet.Tables.Add("LDAPHost")
                    '   LDAP Host Table
                    hostTable = hostDataSet.Tables("LDAPHost")
                    hostTable.Columns.Add("LDAPHostAddress")
                    hostTable.Columns.Add("Username")
                    hostTable.Columns.Add("Password")
                    hostDataSet.WriteXml(CvLibraryServerInfo.HostConfigurationFilePath)
                End Try

                Dim selectedDataRow As DataRow = Nothing
                ' Rows are matched on address text. When addresses repeat, the last matching row
                ' is the one removed.
                If hostDataSet.Tables.Contains("LDAPHost") Then
                    hostTable = hostDataSet.Tables("LDAPHost")

                    ' SelectedItem and the cell are both Objects, so = compares them at run time.
                    For Each host As DataRow In hostTable.Rows
                        If HostComboBox.SelectedItem = host("LDAPHostAddress") Then
                            selectedDataRow = host
                        End If
                    Next
                End If

                ' The file is rewritten straight away, so the removal is kept even if the later
                ' refresh fails.
                hostTable.Rows.Remove(selectedDataRow)
                hostDataSet.WriteXml(CvLibraryServerInfo.HostConfigurationFilePath)

                userNameTextBox.Text = ""
                passwordTextBox.Text = ""

                RefreshHostList()

            Else
                ' Cancel branch: restores every caption, position and enabled state that add or
                ' edit mode changed.
                RemoveHostButton.Text = "Remove Host"

                refreshButton.Enabled = True

                AddHostButton.Enabled = True

                EditHostButton.Text = "Edit Host"

                EditHostButton.Enabled = True

                userNameTextBox.Enabled = False
                passwordTextBox.Enabled = False

                HostComboBox.DropDownStyle = ComboBoxStyle.DropDownList

                If AddHostButton.Text = "Save Host Info" Then
                    AddHostButton.Text = "Add LDAP Host"
                End If

                RemoveHostButton.Location = New Point(608, 64)
                EditHostButton.Location = New Point(608, 40)

                RemoveHostButton.Location = New Point(608, 64)
                refreshButton.Visible = True
                EditHostButton.Visible = True
                RefreshHostList()

                ' Restores the earlier selection only if it still exists. For example, with 3
                ' hosts plus the placeholder at index 3, the refreshed list has 3 items, so 2 >= 3
                ' fails and the last host stays selected.
                If HostComboBox.Items.Count - 1 >= itemsCount Then
                    HostComboBox.SelectedIndex = itemsCount
                End If
            End If
        Catch ex As Exception
            MsgBox("Access Manager encountered an error " & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical, Me.Text)
            ElvaRiaPackageUtil.Log.LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{4940FE07-C4CA-4376-8AA6-3263148AF260}")
        End Try
    End Sub

#End Region

#Region "Diagnose"

    ''' <summary>
    ''' Tests every configured host. The host name is shown in bold, followed by one line per check.
    ''' Each check has its own Try, so a failing check shows its exception message and the next
    ''' checks still run.
    ''' </summary>
    Private Sub DiagnoseButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles diagnoseButton.Click

        ' Get LDAP hosts
        Dim LDAPHosts As List(Of LdapHostInfo) = AccessManagerConfigurationManager.ReadLDAPHostsListFromXML()

        Dim hostRoot As DirectoryEntry
        HostResultListView.Items.Clear()

        For Each result As LdapHostInfo In LDAPHosts
            ' DirectoryEntry does not bind to the directory until it is first used, so a bad
            ' address only fails inside the checks below.
            hostRoot = New DirectoryEntry(result.Address)

            HostResultListView.Items.Add(result.Address)
            ' A new bold Font is built from the item's current font, since an item's font cannot
            ' be changed in place.
            HostResultListView.Items(HostResultListView.Items.Count - 1).Font = New Font(HostResultListView.Items(HostResultListView.Items.Count - 1).Font, FontStyle.Bold)

            ' Checks User Filter
            Try
                ' All four checks share hostRoot, and each one sets the credentials on it again
                ' before searching.
                HostResultListView.Items.Add("Users available : " & CheckUserFilter(hostRoot, result.UserName, result.Password) & " results ")
            Catch ex As Exception
                HostResultListView.Items.Add("Users available : " & ex.Message)
            End Try
            ' Checks member attribute

            Try
                HostResultListView.Items.Add("Member attribute : " & CheckMemberAttribute(hostRoot, result.UserName, result.Password) & " results ")
            Catch ex As Exception
                HostResultListView.Items.Add("Member attribute : " & ex.Message)
            End Try

            ' Checks CN attribute

            Try
                HostResultListView.Items.Add("CN attribute : " & CheckCNAttribute(hostRoot, result.UserName, result.Password) & " results ")
            Catch ex As Exception
                HostResultListView.Items.Add("CN attribute : " & ex.Message)
            End Try

            ' Checks sAMAccountName

            Try
                HostResultListView.Items.Add("sAMAccountName attribute : " & ChecksAMAccountNameAttribute(hostRoot, result.UserName, result.Password) & " results ")
            Catch ex As Exception
                HostResultListView.Items.Add("sAMAccountName attribute : " & ex.Message)
            End Try
            ' Releases the entry once all four checks for this host are done.
            hostRoot.Dispose()
        Next

    End Sub

    ''' <summary>
    ''' Counts the entries, in the whole subtree under oRoot, that match the filter typed into
    ''' userFilterStringBox.
    ''' </summary>
    Private Function CheckUserFilter(ByVal oRoot As DirectoryEntry, ByVal username As String, ByVal password As String) As Integer
        Dim Dsearch As New DirectorySearcher(oRoot)

        ' Get Users
        Dsearch.PropertiesToLoad.Add(userFilterStringBox.Text)
        Dsearch.CacheResults = True

        ' Credentials and the authentication type are set before FindAll because the entry binds
        ' at that point. None requests a simple bind with these credentials.
        oRoot.AuthenticationType = AuthenticationTypes.None
        oRoot.Username = username
        oRoot.Password = password

        ' The text is wrapped in parentheses, so objectClass=user becomes (objectClass=user).
        Dsearch.Filter = "(" & userFilterStringBox.Text & ")"
        Dsearch.SearchScope = SearchScope.Subtree

        ' Returning from inside the Using blocks still disposes the result collection and the
        ' searcher.
        Using Dsearch
            Using results As SearchResultCollection = Dsearch.FindAll
                Return results.Count
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Counts entries that have any value for the attribute named in member_mapped_textbox.
    ''' </summary>
    Private Function CheckMemberAttribute(ByVal oRoot As DirectoryEntry, ByVal username As String, ByVal password As String) As Integer
        Dim Dsearch As New DirectorySearcher(oRoot)

        ' Get Users
        Dsearch.PropertiesToLoad.Add(member_mapped_textbox.Text)
        Dsearch.CacheResults = True

        oRoot.AuthenticationType = AuthenticationTypes.None
        oRoot.Username = username
        oRoot.Password = password

        ' A presence filter: the text member becomes (member=*), which matches every entry where
        ' that attribute is set.
        Dsearch.Filter = "(" & member_mapped_textbox.Text & "=*)"
        Dsearch.SearchScope = SearchScope.Subtree

        Using Dsearch
            Using results As SearchResultCollection = Dsearch.FindAll
                Return results.Count
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Same presence count as CheckMemberAttribute, for the attribute named in
    ''' memberOf_mapped_textbox.
    ''' </summary>
    Private Function CheckMemberOfAttribute(ByVal oRoot As DirectoryEntry, ByVal username As String, ByVal password As String) As Integer
        Dim Dsearch As New DirectorySearcher(oRoot)

        ' Get Users
        Dsearch.PropertiesToLoad.Add(memberOf_mapped_textbox.Text)
        Dsearch.CacheResults = True

        oRoot.AuthenticationType = AuthenticationTypes.None
        oRoot.Username = username
        oRoot.Password = password

        Dsearch.Filter = "(" & memberOf_mapped_textbox.Text & "=*)"
        Dsearch.SearchScope = SearchScope.Subtree

        Return Dsearch.FindAll.Count
    End Function

    ''' <summary>
    ''' Presence count for the attribute named in cn_mapped_textbox, using the same bind and search
    ''' steps as the other checks.
    ''' </summary>
    Private Function CheckCNAttribute(ByVal oRoot As DirectoryEntry, ByVal username As String, ByVal password As String) As Integer
        Dim Dsearch As New DirectorySearcher(oRoot)

        ' Get Users
        Dsearch.PropertiesToLoad.Add(cn_mapped_textbox.Text)
        Dsearch.CacheResults = True

        oRoot.AuthenticationType = AuthenticationTypes.None
        oRoot.Username = username
        oRoot.Password = password

        ' The text cn gives (cn=*), which counts entries that have a value for that attribute.
        Dsearch.Filter = "(" & cn_mapped_textbox.Text & "=*)"
        Dsearch.SearchScope = SearchScope.Subtree

        Using Dsearch
            Using results As SearchResultCollection = Dsearch.FindAll
                Return results.Count
            End Using
        End Using

    End Function

    ''' <summary>
    ''' Presence count for the attribute named in samAccountName_mapped_textbox, searched over the
    ''' whole subtree.
    ''' </summary>
    Private Function ChecksAMAccountNameAttribute(ByVal oRoot As DirectoryEntry, ByVal username As String, ByVal password As String) As Integer
        Dim Dsearch As New DirectorySearcher(oRoot)

        ' Get Users
        Dsearch.PropertiesToLoad.Add(samAccountName_mapped_textbox.Text)
        Dsearch.CacheResults = True

        oRoot.AuthenticationType = AuthenticationTypes.None
        oRoot.Username = username
        oRoot.Password = password

        ' The text sAMAccountName gives (sAMAccountName=*).
        Dsearch.Filter = "(" & samAccountName_mapped_textbox.Text & "=*)"
        Dsearch.SearchScope = SearchScope.Subtree

        Using Dsearch
            Using results As SearchResultCollection = Dsearch.FindAll
                Return results.Count
            End Using
        End Using

    End Function

    ''' <summary>
    ''' Builds an AccessManager on the form's connection and runs its setup calls in this order
    ''' before checking one user against one permission value. The answer is shown in a message box.
    ''' </summary>
    Private Sub checkPermissionButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles checkPermissionButton.Click
        Dim manager As AccessManager = New AccessManager(dbConn.DataConnection)
        manager.InitialiseProfiles()
        manager.RefreshDataset()
        manager.CacheAllGroups()
        ' Integer.Parse throws a FormatException when checkPermissionValueTextBox does not hold a whole number.
        MsgBox("User has access ?: " & manager.DoesUserHavePermission(Me.checkUserNameTextBox.Text, Integer.Parse(Me.checkPermissionValueTextBox.Text)))
    End Sub

#End Region

#End Region

End Class
