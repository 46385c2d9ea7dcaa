' Removes, names and stores access groups, and loads the access manager form's settings at
' startup. Each OleDb command here opens the shared dbConn connection, runs one parameterized
' statement and closes the connection in a Finally, so the next command can open it again. Group
' edits start from tree-view events, write to CV_AccessGroup and CV_AccessGroupEntity, and then
' the tree and rating permission lists are rebuilt from the database. At load, the profile
' configuration XML and the ElvaRia Library registry key decide which profile's attribute names
' SetProfileVariables copies into the form's mapping fields. The country code decides the rating
' labels that LoadRatingPermissionValues uses as lookup keys.
Option Strict Off
Option Explicit On
Imports System.Security.Principal
Imports TreeViewMS
Imports Microsoft.Win32
Imports System.Security.Permissions
Imports System.IO
Imports System.DirectoryServices

Partial Public Class AccessManagerForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Deletes the stored record of every selected node. An AccessGroupNode loses its
    ''' CV_AccessGroup row, has its permission values adjusted and loses its CV_AccessGroupEntity
    ''' links. An AssignedLDAPGroupNode loses only its own link row. Other node types are skipped.
    ''' An exception ends the loop, so nodes handled before it stay deleted and the tree is not
    ''' repopulated.
    ''' </summary>
    Private Sub RemoveAccessGroup(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim SelectedNodes As ArrayList
            SelectedNodes = elvaRiaGroupsTreeView.SelectedNodes
            For Each selectedNode As TreeNode In SelectedNodes
                Trace.WriteLine(selectedNode.Text)
                If TypeOf selectedNode Is AccessGroupNode Then
                    Dim deleteNode As AccessGroupNode
                    deleteNode = selectedNode
                    Dim accessValue As Integer
                    ' The access value is read before the row is deleted because the Refactor*
                    ' calls below need it. reader.Item(1) takes the second column of SELECT *. If
                    ' no row matches, accessValue stays 0.
                    Using GetAccessValueCommand As New OleDb.OleDbCommand("SELECT * FROM CV_AccessGroup WHERE ID= @ID", dbConn.DataConnection)
                        GetAccessValueCommand.Parameters.Add(New OleDb.OleDbParameter("@ID", OleDb.OleDbType.Integer))
                        GetAccessValueCommand.Parameters("@ID").Value = deleteNode.ID
                        Try
                            ' Opening an OleDbConnection that is already open throws, so every
                            ' block here must leave the shared connection closed, which the
                            ' Finally guarantees.
                            dbConn.DataConnection.Open()
                            Using reader As OleDb.OleDbDataReader = GetAccessValueCommand.ExecuteReader
                                If reader.Read Then
                                    accessValue = reader.Item(1)
                                End If
                            End Using
                        Finally
                            dbConn.DataConnection.Close()
                        End Try
                    End Using


                    Using RemoveAccessGroupCommand As New OleDb.OleDbCommand("DELETE FROM CV_AccessGroup WHERE ID = @ID", dbConn.DataConnection)

                        Try
                            dbConn.DataConnection.Open()
                            RemoveAccessGroupCommand.Parameters.Add(New OleDb.OleDbParameter("@ID", OleDb.OleDbType.Integer))
                            RemoveAccessGroupCommand.Parameters("@ID").Value = deleteNode.ID
                            RemoveAccessGroupCommand.ExecuteNonQuery()
                        Finally

                            dbConn.DataConnection.Close()
                        End Try
                    End Using

                    ' RefreshDataset runs once after the delete and again after the Refactor*
                    ' calls, so each stage follows a reload of the data.
                    RefreshDataset()

                    ' Each Refactor* call gets the removed group's access value, one call per
                    ' permission area: categories, videos, chapters, resources, ratings, lesson
                    ' categories and lessons.
                    RefactorCategoryPermissionValues(accessValue)
                    RefactorVideoPermissionValues(accessValue)
                    RefactorChapterPermissionValues(accessValue)
                    RefactorResourcePermissionValues(accessValue)
                    RefactorRatingPermissionValues(accessValue)
                    RefactorLessonCategoryPermissionValues(accessValue)
                    RefactorLessonPermissionValues(accessValue)

                    RefreshDataset()

                    ' Link rows that point at the group are removed last, matched by AccessGroupID
                    ' rather than by their own ID.
                    Using RemoveFromAccessGroupEntityCmd As New OleDb.OleDbCommand("DELETE FROM CV_AccessGroupEntity WHERE AccessGroupID = @AccessGroupID", dbConn.DataConnection)
                        Try
                            dbConn.DataConnection.Open()
                            RemoveFromAccessGroupEntityCmd.Parameters.Add(New OleDb.OleDbParameter("@AccessGroupID", OleDb.OleDbType.Integer))
                            RemoveFromAccessGroupEntityCmd.Parameters("@AccessGroupID").Value = deleteNode.ID
                            RemoveFromAccessGroupEntityCmd.ExecuteNonQuery()
                        Finally
                            dbConn.DataConnection.Close()
                        End Try
                    End Using
                ElseIf TypeOf selectedNode Is AssignedLDAPGroupNode Then
                    Dim nodeToDelete As AssignedLDAPGroupNode
                    nodeToDelete = selectedNode
                    Using RemoveGroupCmd As New OleDb.OleDbCommand("DELETE FROM CV_AccessGroupEntity WHERE ID = @ID", dbConn.DataConnection)
                        Try
                            dbConn.DataConnection.Open()
                            ' The link ID of an assigned LDAP group is bound as LongVarChar from
                            ' getID(), unlike the Integer IDs used for access groups.
                            RemoveGroupCmd.Parameters.Add(New OleDb.OleDbParameter("@ID", OleDb.OleDbType.LongVarChar))
                            RemoveGroupCmd.Parameters("@ID").Value = nodeToDelete.getID()
                            RemoveGroupCmd.ExecuteNonQuery()
                        Finally
                            dbConn.DataConnection.Close()

                        End Try
                    End Using
                End If
            Next
            ' Once all nodes are handled, the tree is rebuilt from the database. The stale
            ' selection is cleared, and the rating lists and their Tag values are reloaded to
            ' match.
            PopulateElvaRiaGroups()
            elvaRiaGroupsTreeView.SelectedNodes.Clear()
            RefreshRatingAccessLists()
            LoadRatingPermissionValues(LoadRatingPermissionsFromDatabase())
            saveButton.Enabled = True

        Catch ex As Exception
            MsgBox("Access Manager was unable to remove the selected group" & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical, Text)
            ElvaRiaPackageUtil.Log.LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{20E70D6D-5B21-4256-8063-163D6E7280F9}")
        End Try
    End Sub

    ''' <summary>
    ''' Starts a Move drag whose data is the dragged LDAP tree node itself. Errors are shown to the
    ''' user but not logged.
    ''' </summary>
    Private Sub LdapGroupsTreeView_ItemDrag(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ItemDragEventArgs) Handles ldapGroupsTreeView.ItemDrag
        Try

            DoDragDrop(e.Item, DragDropEffects.Move)
        Catch ex As Exception
            MsgBox("Access Manager encountered an error " & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical, Text)
        End Try


    End Sub

    ''' <summary>
    ''' Checks, stores and sorts a group name once the user finishes editing a node. e.Label is
    ''' Nothing when the edit was cancelled or left unchanged, and the node then keeps its old Text.
    ''' Calling BeginEdit and returning puts the node back into edit mode, which is how empty,
    ''' duplicate and unnamed new names are refused. An accepted name is inserted or updated in
    ''' CV_AccessGroup, and the node is moved into alphabetical position.
    ''' </summary>
    Private Sub ElvaRiaGroupsTreeView_AfterLabelEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.NodeLabelEditEventArgs) Handles elvaRiaGroupsTreeView.AfterLabelEdit
        Try
            ' The name check covers the siblings of the edited node and skips the node being edited.
            For Each group As TreeNode In e.Node.Parent.Nodes
                ' In the Nothing-label case, the first sibling not in edit mode decides the
                ' outcome by Exit For or Exit Sub, so that check runs at most once.
                If Not group.IsEditing = True Then

                    If e.Label Is Nothing Then
                        ' A cancelled edit is accepted only when editExisting is set and
                        ' editExistingLabel still equals the node's text. Any other cancel, such
                        ' as on a newly added group, puts the node straight back into edit mode.
                        If editExisting = True And editExistingLabel = e.Node.Text Then
                            Exit For
                        Else
                            elvaRiaGroupsTreeView.LabelEdit = True
                            e.Node.BeginEdit()


                            Exit Sub
                        End If

                    Else


                        ' The typed label is trimmed but the sibling text is not. With a sibling
                        ' named 'Staff', typing ' Staff ' matches it.
                        If group.Text = e.Label.Trim() And Not e.Node.IsEditing Then

                            balloonToolTip.Style = CBalloonToolTip.ttStyleEnum.TTBalloon
                            balloonToolTip.Icon = CBalloonToolTip.ttIconType.TTIconInfo
                            balloonToolTip.Title = "ElvaRia Groups"
                            balloonToolTip.TipText = "An Access Group of that name already exists"
                            balloonToolTip.PopupOnDemand = True
                            balloonToolTip.CreateToolTip(elvaRiaGroupsTreeView.Handle.ToInt32)

                            ' The balloon appears at the mouse pointer. The pointer position is
                            ' converted from screen coordinates to the client coordinates of the
                            ' tree view, which is the same window handle the tooltip was created
                            ' for.
                            Dim pos As System.Drawing.Point
                            pos = e.Node.TreeView.PointToClient( _
                                       New System.Drawing.Point( _
                                               System.Windows.Forms.Cursor.Position.X, _
                                               System.Windows.Forms.Cursor.Position.Y))
                            balloonToolTip.Show(pos.X, pos.Y, elvaRiaGroupsTreeView.Handle.ToInt32)

                            elvaRiaGroupsTreeView.LabelEdit = True
                            e.Node.BeginEdit()
                            Exit Sub
                        End If
                    End If
                End If

            Next
            ' A non-empty label becomes the node text without trimming; only the name stored in
            ' the database is trimmed. The node is selected because the database step below works
            ' on SelectedNode.
            If Not e.Label Is Nothing Then

                If Not e.Label.Equals("") Then
                    e.Node.Text = e.Label
                    elvaRiaGroupsTreeView.SelectedNode = e.Node


                Else
                    e.Node.BeginEdit()

                    Exit Sub
                End If
            Else
                ' No new label and no existing text means the group was never named. Editing
                ' restarts, and the add, edit and remove menu items are disabled.
                If e.Node.Text.Equals("") Then
                    e.Node.BeginEdit()
                    Try
                        addGroupMenuItem.Enabled = False
                        editGroupMenuItem.Enabled = False
                        removeGroupMenuItem.Enabled = False
                    Catch error2 As Exception
                        Trace.WriteLine(error2.Message + error2.StackTrace)

                    End Try
                    Exit Sub


                End If

            End If

            ' Only an AccessGroupNode selection reaches the database. Other node types just get
            ' the label change and the sorting.
            If TypeOf elvaRiaGroupsTreeView.SelectedNode Is AccessGroupNode Then
                Dim selectedGroup As AccessGroupNode
                selectedGroup = elvaRiaGroupsTreeView.SelectedNode
                ' An ID of 0 marks a node not yet stored. GetNextAvailableAccessValue must return
                ' at least 1, or the insert is refused. In that case Exit Sub also skips resetting
                ' LabelEdit and the sorting.
                If selectedGroup.ID = 0 Then
                    Dim groupValue As Integer
                    groupValue = GetNextAvailableAccessValue()
                    If groupValue < 1 Then
                        MsgBox("Unable to add more groups to the database", MsgBoxStyle.Critical, "Access Manager: Problem adding group")
                        Exit Sub
                    End If
                    Using InsertGroupCmd As New OleDb.OleDbCommand("INSERT INTO CV_AccessGroup(AccessValue,AccessGroupName)VALUES (@AccessValue,@AccessGroupName)", dbConn.DataConnection)
                        Try
                            dbConn.DataConnection.Open()
                            ' OleDb binds parameters by position, so they are added in the same
                            ' order as their placeholders appear in the SQL. The UPDATE below
                            ' follows the same rule.
                            InsertGroupCmd.Parameters.Add(New OleDb.OleDbParameter("@AccessValue", OleDb.OleDbType.Integer))
                            InsertGroupCmd.Parameters.Add(New OleDb.OleDbParameter("@AccessGroupName", OleDb.OleDbType.LongVarChar))
                            InsertGroupCmd.Parameters("@AccessValue").Value = groupValue
                            InsertGroupCmd.Parameters("@AccessGroupName").Value = selectedGroup.Text.Trim()
                            If InsertGroupCmd.ExecuteNonQuery() > 0 Then
                                ' @@IDENTITY reports the last identity generated on a connection,
                                ' so it is read on the same open connection straight after the
                                ' insert. The node then holds the new row's ID, and later edits
                                ' take the UPDATE path.
                                InsertGroupCmd.CommandText = "SELECT @@IDENTITY"
                                selectedGroup.ID = CInt(InsertGroupCmd.ExecuteScalar())

                            Else
                                ' When no row is inserted, the node keeps ID 0 and the failure is
                                ' only logged, so the next label edit tries the insert again.
                                ElvaRiaPackageUtil.Log.LoggerManager(Of AccessManagerLogger).RecordMessage(Nothing, "Fail to add a new ElvaRia group.", "{13D4DF99-8D54-4F36-BE23-2DB47A06C710}")
                            End If
                        Finally
                            dbConn.DataConnection.Close()
                        End Try
                    End Using
                Else
                    ' A rename changes only AccessGroupName; the group's AccessValue stays as it
                    ' is.
                    Using UpdateGroupCmd As New OleDb.OleDbCommand("UPDATE CV_AccessGroup SET AccessGroupName = @AccessGroupName WHERE ID = @ID", dbConn.DataConnection)
                        Try
                            dbConn.DataConnection.Open()
                            UpdateGroupCmd.Parameters.Add(New OleDb.OleDbParameter("@AccessGroupName", OleDb.OleDbType.LongVarChar))
                            UpdateGroupCmd.Parameters.Add(New OleDb.OleDbParameter("@ID", OleDb.OleDbType.Integer))
                            UpdateGroupCmd.Parameters("@AccessGroupName").Value = selectedGroup.Text.Trim()
                            UpdateGroupCmd.Parameters("@ID").Value = selectedGroup.ID
                            UpdateGroupCmd.ExecuteNonQuery()
                        Finally
                            dbConn.DataConnection.Close()

                        End Try
                    End Using
                End If
                saveButton.Enabled = True

            End If
            elvaRiaGroupsTreeView.LabelEdit = False


            ' The duplicate-name balloon is destroyed once a name is accepted.
            balloonToolTip.Destroy()
            Try
                ' The node is moved in front of the first sibling whose text sorts after it. With
                ' siblings Alpha and Gamma and the node Beta last, Gamma is found at index 1. Beta
                ' is removed and then inserted at 1, giving Alpha, Beta, Gamma. If no sibling
                ' sorts after the node, it stays where it is. Exiting right after the move keeps
                ' the loop from running over the changed collection.
                For Each group As TreeNode In e.Node.Parent.Nodes
                    If group.Text.CompareTo(e.Node.Text) > 0 Then
                        Dim parentNode As TreeNode
                        parentNode = e.Node.Parent
                        e.Node.Remove()
                        parentNode.Nodes.Insert(group.Index, e.Node)
                        e.Node.TreeView.SelectedNode = e.Node
                        Exit For
                    End If
                Next
            Catch sortError As Exception

            End Try
        Catch ex As Exception
            MsgBox("Access Manager was unable to create/edit a ElvaRia group " & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical, Text)
            ElvaRiaPackageUtil.Log.LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{15C43638-63D8-469A-AAFE-BF5B1EEECF5A}")
        End Try

    End Sub

    ''' <summary>
    ''' Prepares the form step by step. It checks that the database opens, writes the manifest and
    ''' fills the group tree, then loads or creates the profile mappings and applies the registry
    ''' settings. It removes tabs by machine role, loads the hosts, category and lesson trees, and
    ''' sets the rating labels and their permission values. Most steps have their own Try, so a
    ''' failure in one does not stop the later ones.
    ''' </summary>
    Private Sub AccessManagerForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try
            ' The connection is opened only as a check and is closed again in Finally. If opening
            ' fails, the error is logged and the form closes without loading anything else.
            dbConn.DataConnection.Open()
        Catch ex As Exception
            MsgBox("Access Manager could not access the database, the database file may be missing or corrupted, please restart ElvaRia Library " & vbCrLf & vbCrLf & ex.ToString, MsgBoxStyle.Critical, Text)
            ElvaRiaPackageUtil.Log.LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{BEC06594-4F17-43BC-83AF-330F7E10E319}")
            Close()
            Exit Sub
        Finally

            dbConn.DataConnection.Close()

        End Try
        Try
            ManifestFileWriter.WriteManifest()
            PopulateElvaRiaGroups()
        Catch x As Exception
            MsgBox("Access Manager encountered an error" & vbCrLf & vbCrLf & x.Message, MsgBoxStyle.Critical, Text)
            ElvaRiaPackageUtil.Log.LoggerManager(Of AccessManagerLogger).RecordMessage(x, Nothing, "{075CDF53-0512-4E8A-9204-98EF8F106BEB}")
        End Try

        Try
            mappingDataset = New DataSet("Mappings")
            ' If the profile file cannot be read, a Mapping table is built with one Active
            ' Directory row of default attribute names and filters. It is written back to the same
            ' path so that SetProfileVariables and later loads can read it.
            mappingDataset.ReadXml(CvLibraryServerInfo.ProfileConfigurationFilePath)


        Catch ex As Exception

            mappingDataset.Tables.Add("Mapping")
            Dim profileMapTable As DataTable = mappingDataset.Tables.Item("Mapping")
            profileMapTable.Columns.Add("ProfileName")
            profileMapTable.Columns.Add("Mapped_member")
            profileMapTable.Columns.Add("Mapped_memberOf")
            profileMapTable.Columns.Add("Mapped_cn")
            profileMapTable.Columns.Add("Mapped_sAMAccountName")

            profileMapTable.Columns.Add("Mapped_groupFilter")
            profileMapTable.Columns.Add("Mapped_userFilter")
            Dim activeDirectoryDefaults As DataRow
            activeDirectoryDefaults = profileMapTable.NewRow()
            activeDirectoryDefaults.Item("ProfileName") = "Active Directory"
            activeDirectoryDefaults.Item("Mapped_member") = "member"
            activeDirectoryDefaults.Item("Mapped_memberOf") = "memberOf"
            ' DataColumnCollection lookups ignore case when the name is unique, so 'mapped_cn'
            ' here fills the 'Mapped_cn' column.
            activeDirectoryDefaults.Item("mapped_cn") = "cn"
            activeDirectoryDefaults.Item("mapped_sAMAccountName") = "sAMAccountName"
            activeDirectoryDefaults.Item("mapped_groupFilter") = "objectCategory=Group"
            activeDirectoryDefaults.Item("mapped_userFilter") = "objectClass=user"
            profileMapTable.Rows.Add(activeDirectoryDefaults)
            mappingDataset.WriteXml(CvLibraryServerInfo.ProfileConfigurationFilePath)

        End Try

        Try
            If mappingDataset.Tables.Contains("Mapping") Then
                Dim profileMapTable As DataTable = mappingDataset.Tables.Item("Mapping")

                ' Adds one combo entry per mapping row, in file order. Setting SelectedIndex to 0
                ' throws when there are no entries, and that error is ignored.
                For Each row As DataRow In profileMapTable.Rows

                    profileBox.Items.Add(row.Item("ProfileName"))
                Next

            End If


            profileBox.SelectedIndex = 0
        Catch ex As Exception

        End Try


        'END OF LOADING MAPPED VALUES'

        Dim registryKey As RegistryKey
        registryKey = Nothing



        Try
            ' The key is opened writable so a default can be stored. GetValue returns Nothing for
            ' a missing value, and with Option Strict Off Nothing compares equal to "", so a
            ' missing or an empty LDAP_Profile both become Active Directory.
            registryKey = Registry.LocalMachine.OpenSubKey("Software\Elvaria\ElvaRia Library", True)
            If registryKey.GetValue("LDAP_Profile") = "" Then
                registryKey.SetValue("LDAP_Profile", "Active Directory")
            End If

            ldapServerTextCheck = registryKey.GetValue("LDAP_ServerAddress")


            ' A profile name other than these two leaves both radio buttons unchecked.
            If CStr(registryKey.GetValue("LDAP_Profile")).Trim() = "Active Directory" Then
                ActiveDirectoryRadioBtn.Checked = True
            End If
            If CStr(registryKey.GetValue("LDAP_Profile")).Trim() = "eDirectory" Then
                eDirectoryRadioBtn.Checked = True
            End If
        Catch ex As Exception
            ElvaRiaPackageUtil.Log.LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{959F2A67-45F0-4578-91F4-DFE344531E5D}")
        End Try
        If registryKey IsNot Nothing Then registryKey.Close()
        registryKey = Nothing
        ' Runs after the default profile may have been written, so the label and the mapped fields
        ' reflect it.
        SetProfileVariables()

        '---MACHINE TYPE: LibraryServer only---
        If CvLibraryServerInfo.IsLibraryServer = False Then
            ' The second RemoveAt is applied after the first has shifted the tabs down by one.
            ' With tabs A, B, C, D, E, removing index 0 leaves B, C, D, E, and RemoveAt(3) then
            ' removes E, the original fifth tab.
            tabControl.TabPages.RemoveAt(0)
            tabControl.TabPages.RemoveAt(3)
            tabControl.SelectedIndex = 0
        End If


        ' An unreadable hosts file is reported here, so the rest of the form still loads.
        Try
            IntialiseHostInfo()
        Catch ex As Exception
            MsgBox("Access Manager encountered an error" & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical, Text)
            ElvaRiaPackageUtil.Log.LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{A45FE387-ABEF-45BE-80C5-C886E8432637}")
        End Try
        RefreshCategoriesTree()
        refreshLessonTreeView()

        ' When HostComboBox is empty, the host edit, remove and refresh buttons are disabled.
        If HostComboBox.Items.Count = 0 Then
            EditHostButton.Enabled = False
            RemoveHostButton.Enabled = False
            refreshButton.Enabled = False
        End If


        Try
            registryKey = Registry.LocalMachine.OpenSubKey("Software\Elvaria\ElvaRia Library", True)
            ' A missing, empty or "0" value shows Enable, and "1" shows Disable. Any other value
            ' leaves the button text unchanged.
            If registryKey.GetValue("LDAPEnabled") = "" Then
                LDAPEnableBtn.Text = "Enable Access Manager"
            ElseIf registryKey.GetValue("LDAPEnabled") = "1" Then
                LDAPEnableBtn.Text = "Disable Access Manager"
            ElseIf registryKey.GetValue("LDAPEnabled") = "0" Then
                LDAPEnableBtn.Text = "Enable Access Manager"
            End If
        Catch ex As Exception
            ElvaRiaPackageUtil.Log.LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{626B9217-B9BF-4C52-8707-98FC266B371D}")
        End Try


        If CvLibraryServerInfo.IsLibraryServer Then
            ' On a library server, the tab at index 4 is removed unless LDAPToolsEnabled is "1",
            ' and a key that could not be opened counts as not enabled. No tabs were removed above
            ' on this path, so index 4 is the original fifth tab.
            If registryKey Is Nothing OrElse Not registryKey.GetValue("LDAPToolsEnabled") = "1" Then
                tabControl.TabPages.RemoveAt(4)
                tabControl.SelectedIndex = 0
            End If

        End If
        If registryKey IsNot Nothing Then registryKey.Close()

        ' _countryCode picks the rating labels and icons, and each branch rewrites the first six
        ' list items. The leading spaces are display padding only, because
        ' LoadRatingPermissionValues trims them before using the text as a lookup key.
        If String.Compare(_countryCode, "44", True) = 0 Then
            '---GB---
            ratingListView.SmallImageList = UKRatingIconList
            ratingListView.Items(0).ImageIndex = 0
            ratingListView.Items(0).Text = "     UC"
            ratingListView.Items(1).ImageIndex = 1
            ratingListView.Items(1).Text = "     U"
            ratingListView.Items(2).ImageIndex = 2
            ratingListView.Items(2).Text = "     PG"
            ratingListView.Items(3).ImageIndex = 3
            ratingListView.Items(3).Text = "     12A"
            ratingListView.Items(4).ImageIndex = 4
            ratingListView.Items(4).Text = "     15"
            ratingListView.Items(5).ImageIndex = 5
            ratingListView.Items(5).Text = "     18"
        ElseIf String.Compare(_countryCode, "64", True) = 0 Then
            '---NEW ZEALAND---
            ratingListView.SmallImageList = NZRatingIconList
            ratingListView.Items(0).ImageIndex = 0
            ratingListView.Items(0).Text = "     G"
            ratingListView.Items(1).ImageIndex = 1
            ratingListView.Items(1).Text = "     PG"
            ratingListView.Items(2).ImageIndex = 2
            ratingListView.Items(2).Text = "     M"
            ratingListView.Items(3).ImageIndex = 3
            ratingListView.Items(3).Text = "     R13"
            ratingListView.Items(4).ImageIndex = 4
            ratingListView.Items(4).Text = "     R16"
            ratingListView.Items(5).ImageIndex = 5
            ratingListView.Items(5).Text = "     R18"
        ElseIf String.Compare(_countryCode, "27", True) = 0 Then
            '---SA---
            ratingListView.SmallImageList = UKRatingIconList
            ' The SA branch reuses UKRatingIconList, so its six labels take the UK icons by index.
            ratingListView.Items(0).ImageIndex = 0
            ratingListView.Items(0).Text = "     A"
            ratingListView.Items(1).ImageIndex = 1
            ratingListView.Items(1).Text = "     PG"
            ratingListView.Items(2).ImageIndex = 2
            ratingListView.Items(2).Text = "     7-9 PG"
            ratingListView.Items(3).ImageIndex = 3
            ratingListView.Items(3).Text = "     10-12 PG"
            ratingListView.Items(4).ImageIndex = 4
            ratingListView.Items(4).Text = "     16"
            ratingListView.Items(5).ImageIndex = 5
            ratingListView.Items(5).Text = "     18"
        Else
            '---AU---
        End If

        ' Runs last so that the rating items already carry their country-specific text, which is
        ' the key their permission values are matched by.
        LoadRatingPermissionValues(LoadRatingPermissionsFromDatabase())
    End Sub
    ''' <summary>
    ''' Fills a new dataset with every row of CV_AccessRatings, under the table name
    ''' RatingPermissions that LoadRatingPermissionValues reads.
    ''' </summary>
    Private Function LoadRatingPermissionsFromDatabase() As DataSet

        Dim RatingPermissions As New DataSet
        dbConn.Fill(RatingPermissions, "RatingPermissions", "SELECT * From CV_AccessRatings")
        Return RatingPermissions
    End Function

    ''' <summary>
    ''' Stores each rating item's PermissionValue in its Tag. For example, a GB item showing '
    ''' 12A' is looked up as Title='12A'. If several rows match, the last one's value remains; if
    ''' none match, the Tag keeps its earlier value.
    ''' </summary>
    Private Sub LoadRatingPermissionValues(ByVal ratingPermissionDataset As DataSet)
        For Each ratingItem As ListViewItem In ratingListView.Items
            Dim ratingKey As String = ratingItem.Text.Trim
            ' For NZ, labels are passed through ConvertNZRatingToAURating first, so rows are
            ' matched by the converted title rather than by the NZ label shown.
            If String.Compare(_countryCode, "64", True) = 0 Then
                ratingKey = ConvertNZRatingToAURating(ratingItem.Text.Trim)
            End If
            Dim rows As DataRow() = ratingPermissionDataset.Tables.Item("RatingPermissions").Select("Title='" & ratingKey & "'")
            For Each row As DataRow In rows
                Dim permissionValue As Integer = 0
                CvTransformer.TryToGetIntValue(row, "PermissionValue", permissionValue)
                ratingItem.Tag = permissionValue
            Next

        Next
    End Sub
    ''' <summary>
    ''' Reads the active LDAP profile name from the registry into currentProfileUsedLabel. It then
    ''' copies that profile's mapped attribute names and group filter from the profile file into the
    ''' form's fields. If the key cannot be opened, the failure is logged and the default name is
    ''' used.
    ''' </summary>
    Private Sub SetProfileVariables()

        Dim registryKey As RegistryKey
        registryKey = Nothing
        Dim ex As Exception


        Try
            registryKey = Registry.LocalMachine.OpenSubKey("Software\Elvaria\ElvaRia Library", True)
            currentProfileUsedLabel.Text = registryKey.GetValue("LDAP_Profile")
        Catch ex
            ElvaRiaPackageUtil.Log.LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{35DF5288-D519-422F-9464-86CB09CB11CD}")
        End Try

        ' A missing or empty LDAP_Profile shows as Active Directory, matching the default written
        ' in AccessManagerForm_Load.
        If registryKey Is Nothing OrElse registryKey.GetValue("LDAP_Profile") Is Nothing Then
            currentProfileUsedLabel.Text = "Active Directory"
        ElseIf registryKey.GetValue("LDAP_Profile").Equals("") Then
            currentProfileUsedLabel.Text = "Active Directory"
        End If
        If registryKey IsNot Nothing Then registryKey.Close()

        ' This reloads the profile file, replacing the dataset AccessManagerForm_Load built. If the file is
        ' still unreadable, this throws to the caller.
        mappingDataset = New DataSet("Mappings")
        mappingDataset.ReadXml(CvLibraryServerInfo.ProfileConfigurationFilePath)


        If mappingDataset.Tables.Contains("Mapping") Then


            Dim profileMapTable As DataTable
            profileMapTable = mappingDataset.Tables.Item("Mapping")


            ' Each row whose ProfileName equals the label text overwrites the fields, so with
            ' duplicate names the last row wins. If no row matches, the fields keep their previous
            ' values.
            For Each row As DataRow In profileMapTable.Rows

                If row.Item("ProfileName") = currentProfileUsedLabel.Text Then
                    member_mapped = row.Item("Mapped_member")
                    memberOf_mapped = row.Item("Mapped_memberOf")
                    cn_mapped = row.Item("mapped_cn")
                    sAMAccountName_mapped = row.Item("mapped_sAMAccountName")
                    ' The group filter goes both to the visible text box and to groupFilter.
                    ldapFilterTextBox.Text = row.Item("Mapped_groupFilter")
                    groupFilter = row.Item("Mapped_groupFilter")
                End If
            Next

        End If
    End Sub

End Class
