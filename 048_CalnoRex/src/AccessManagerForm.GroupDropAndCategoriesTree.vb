' Lets an administrator drag LDAP directory groups from ldapGroupsTreeView onto access groups in
' elvaRiaGroupsTreeView. DragOver refuses any drop that is not on an AccessGroupNode or that would
' repeat a DN, and DragDrop writes one CV_AccessGroupEntity row per new group through dbConn
' before rebuilding the group tree. Access values are sums of powers of two, and helpers split
' such a sum into its bits or into the matching AccessGroup rows of the shared globalDataset.
' GetParentList walks nested directory group membership recursively. RefreshCategoriesTree
' rebuilds the categories tree from the Categories, Videos, chapter and Resources tables while
' keeping which nodes were selected or expanded, and the remaining handlers manage the save
' button, tooltips, select-all keys and profile editing buttons.
Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Collections
Imports System.Windows.Forms
Imports System.Data
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports System.IO
Imports System.Guid
Imports System.Exception
Imports Microsoft.Win32

Imports System.DirectoryServices
Imports System.Threading
Imports System.Deployment.Application

Imports ElvaRiaPackageUtil.Log
Imports ElvaRiaPackageUtil.ClkPackage
Imports ElvaRia.Res

Partial Public Class AccessManagerForm

    Inherits System.Windows.Forms.Form

#Region "Instance Variables"

#End Region

    Private Sub ElvaRiaGroupsTreeView_DragDrop(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles elvaRiaGroupsTreeView.DragDrop
        Try
            ' Enabled before any insert runs, so the save button stays on even if the inserts
            ' below fail.
            Me.saveButton.Enabled = True
            ' Every selected LDAP node is assigned, not only the one whose DN DragOver checked, so
            ' each one is tested against the target again below.
            Dim listOfGroups As ArrayList = ldapGroupsTreeView.SelectedNodes
            Dim currentNode As New LDAPGroupNode()
            Dim targetPoint As Point = (CType(sender, TreeView)).PointToClient(New Point(e.X, e.Y))
            ' WinForms raises DragDrop only when DragOver left an effect other than None, and
            ' DragOver does that only over an AccessGroupNode, so the node under the drop point is
            ' expected to be one.
            Dim targetNode As AccessGroupNode = elvaRiaGroupsTreeView.GetNodeAt(targetPoint)
            For Each currentNode In listOfGroups
                ' Groups already under the target are skipped silently, so dropping a mix of new
                ' and existing groups adds only the new ones.
                If CheckIfExistsInElvaRiaGroup(currentNode.getDN, targetNode) = False Then
                    ' OleDb binds parameters by position rather than by name, so the three
                    ' Parameters.Add calls must stay in the same order as the placeholders in this
                    ' statement.
                    Using insertIntoCVGroups As New OleDbCommand("INSERT INTO CV_AccessGroupEntity " & _
                                                               "(DNIdentifier,Name,AccessGroupID) " & _
                                                               "VALUES (@DNIdentifier,@Name,@AccessGroupID)", dbConn.DataConnection)


                        Try
                            ' The connection is opened and closed once per inserted row. The
                            ' Finally closes it even when ExecuteNonQuery throws, and the
                            ' exception then reaches the outer Catch, which stops the remaining
                            ' groups.
                            dbConn.DataConnection.Open()
                            insertIntoCVGroups.Parameters.Add(New OleDbParameter("@DNIdentifier", OleDbType.LongVarChar))
                            insertIntoCVGroups.Parameters.Add(New OleDbParameter("@Name", OleDbType.LongVarChar))
                            insertIntoCVGroups.Parameters.Add(New OleDbParameter("@AccessGroupID", OleDbType.Integer))

                            insertIntoCVGroups.Parameters("@DNIdentifier").Value = currentNode.getDN
                            insertIntoCVGroups.Parameters("@Name").Value = currentNode.Text
                            ' targetNode.ID links the new row to the access group it was dropped
                            ' on.
                            insertIntoCVGroups.Parameters("@AccessGroupID").Value = targetNode.ID
                            insertIntoCVGroups.ExecuteNonQuery()
                        Finally
                            dbConn.DataConnection.Close()
                        End Try
                    End Using

                End If
                'Target Node here to determine whick elvariaGroup was dropped on.
            Next
            ' Runs only after the whole loop has finished; if any insert throws, the outer Catch
            ' is reached first and this rebuild is skipped.
            PopulateElvaRiaGroups()
        Catch ex As Exception
            MsgBox("Access Manager was unable to assign an LDAP group" & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Critical, Me.Text)
            ElvaRiaPackageUtil.Log.LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{5B6D2428-FC73-41C6-8A63-04FBCDEF736C}")
        End Try
    End Sub
    ''' <summary>
    ''' Scans only the direct children of targetNode and returns True on the first DN that matches
    ''' exactly. The typed loop variable casts each child to AssignedLDAPGroupNode, so a child of
    ''' another type raises InvalidCastException. A node with no children gives False.
    ''' </summary>
    Private Function CheckIfExistsInElvaRiaGroup(ByVal dn As String, ByVal targetNode As AccessGroupNode) As Boolean
        For Each currentNode As AssignedLDAPGroupNode In targetNode.Nodes
            If currentNode.getDN = dn Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Keeps the powers of two whose bits are set, lowest first. For 13 (binary 1101): 1 And 13 = 1
    ''' is kept, 2 And 13 = 0 is skipped, 4 and 8 are kept, and the loop stops at 16 &gt; 13, giving
    ''' {1, 4, 8}. The elements are Doubles because Math.Pow returns Double. A value of zero or
    ''' below never enters the loop and gives an empty list.
    ''' </summary>
    Private Function ReturnFactorsOfValue(ByVal value As Integer) As ArrayList
        'Returns factors that would sum up to a given value
        Dim i As Integer
        Dim factorsArraylist As New ArrayList
        Do While Math.Pow(2, i) <= value
            ' The Integer result of And is converted to Boolean, so any non-zero bit counts as
            ' True.
            If (CInt(Math.Pow(2, i))) And value Then
                factorsArraylist.Add(Math.Pow(2, i))
            End If
            i += 1

        Loop
        Return factorsArraylist

    End Function
    ''' <summary>
    ''' Decodes number bit by bit like ReturnFactorsOfValue and, for each set bit, collects the
    ''' AccessGroup rows of globalDataset whose AccessValue equals that power. For number = 6 the
    ''' loop matches 2 and then 4, so rows with AccessValue 2 come before rows with AccessValue 4. A
    ''' bit with no matching row adds nothing, and any failure shows a message and yields an empty
    ''' list.
    ''' </summary>
    Private Function ReturnAccessibleGroups(ByVal number As Integer) As ArrayList
        Try


            Dim AccessGroupsAL As New ArrayList
            Dim CVGroupNameAL, CVGroupIDAL As New ArrayList
            Dim SqlStatement As String = Nothing
            Dim i As Integer
            Do While Math.Pow(2, i) <= number
                If (CInt(Math.Pow(2, i))) And number Then
                    SqlStatement = SqlStatement & Math.Pow(2, i).ToString & "+"
                    ' The power is written into the filter as text, for example AccessValue='4'.
                    For Each currentAccessGroupRow In globalDataset.Tables("AccessGroup").Select("AccessValue='" & Math.Pow(2, i) & "'")
                        AccessGroupsAL.Add(currentAccessGroupRow)
                    Next
                End If

                i = i + 1

            Loop

            Return AccessGroupsAL

        Catch ex As Exception
            MsgBox("Access Manager encountered an error" & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Critical, Me.Text)
            ElvaRiaPackageUtil.Log.LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{9BBC5FB8-DE3F-4194-9390-FFBB98F535CB}")
            Return New ArrayList
        End Try
    End Function

#Region "Functions for monitoring LDAP"
    ''' <summary>
    ''' Adds to al the distinguishedName of every directory entry whose member attribute lists dn,
    ''' then recurses on each of those entries. As a result al holds direct and indirect parent
    ''' groups in depth-first order: for a user in group A, where A is a member of B, al receives A
    ''' and then B. Each level binds to ldapAddress with the supplied credentials.
    ''' </summary>
    Private Function GetParentList(ByVal dn As String, ByVal al As ArrayList, ByVal ldapAddress As String, ByVal username As String, ByVal password As String) As ArrayList
        Try
            Dim myDE As DirectoryEntry
            ''Make the arraylist so we can access the group memberships in the Active Directory's Database in which it is memberOf 'Recursive Function'

            myDE = New DirectoryEntry(ldapAddress)
            Dim ds As New DirectorySearcher(myDE)

            ' AuthenticationTypes.None together with a user name and password makes the LDAP
            ' provider use a simple bind.
            myDE.AuthenticationType = AuthenticationTypes.None
            myDE.Username = username
            myDE.Password = password


            ' The DN is escaped before it goes into the filter, so parentheses, asterisks or
            ' backslashes inside it are matched literally instead of being read as filter syntax.
            ds.Filter = "(member=" & EscapeLdapFilterValue(dn) & ")"

            Dim mySearchResultColl As SearchResultCollection
            mySearchResultColl = ds.FindAll
            Dim mySearchResult As SearchResult

            For Each mySearchResult In mySearchResultColl

                ' Takes the first value of distinguishedName, which is single-valued. al is not
                ' checked for duplicates, so a group reached through two parents is added once per
                ' path.
                al.Add(mySearchResult.Properties("distinguishedName")(0))
                ' The nested call adds to the same al instance, so a failed nested call does not
                ' replace what this level had gathered.
                GetParentList(mySearchResult.Properties("distinguishedName")(0), al, ldapAddress, username, password)

            Next

            ' These objects are released only on the success path, after all nested calls for this
            ' level have returned.
            mySearchResultColl.Dispose()
            ds.Dispose()
            myDE.Dispose()

            Return al

        Catch ex As Exception
            ' A failure at this level shows the message with its stack trace and returns a new
            ' empty list. Entries already added to al remain in the caller's list, because that
            ' list is shared by reference.
            MsgBox("Access Manager was unable to update the database " & vbNewLine & vbNewLine & ex.Message & ex.StackTrace, MsgBoxStyle.Critical, Me.Text)
            ElvaRiaPackageUtil.Log.LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{A4151C14-0236-4BD1-96CB-9089ED374BDE}")
            Return New ArrayList
        End Try
    End Function

    ''' <summary>
    ''' Applies LDAP search filter escaping, turning each special character into a backslash
    ''' followed by its two-digit hex code. The backslash is replaced first so that the backslashes
    ''' added by the later replacements are not escaped again. For example, CN=a(b) becomes
    ''' CN=a\28b\29 and a\b becomes a\5cb. Nothing is returned as Nothing.
    ''' </summary>
    Friend Shared Function EscapeLdapFilterValue(ByVal value As String) As String
        If value Is Nothing Then
            Return Nothing
        End If
        Return value.Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(vbNullChar, "\00")
    End Function

    ''' <summary>
    ''' Requests an abort of getLDAPGroupThread only when it exists and is still running. Any
    ''' exception from this is written to the trace, and the close continues because e.Cancel is
    ''' never set.
    ''' </summary>
    Private Sub AccessManagerForm_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Try
            If getLDAPGroupThread IsNot Nothing Then
                If getLDAPGroupThread.IsAlive Then
                    getLDAPGroupThread.Abort()
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.Message & ex.StackTrace)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' When exactly one node is selected, a mouse press moves the selection to the node under the
    ''' pointer; with several selected, the multi-selection is left as it is. Over empty space
    ''' GetNodeAt returns Nothing, which clears SelectedNode.
    ''' </summary>
    Private Sub LdapGroupsTreeView_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ldapGroupsTreeView.MouseDown
        If ldapGroupsTreeView.SelectedNodes.Count = 1 Then
            Dim node As TreeNode = ldapGroupsTreeView.GetNodeAt(e.X, e.Y)
            ldapGroupsTreeView.SelectedNode = node
        End If
    End Sub
    ''' <summary>
    ''' Sets the drag cursor effect to Move only when the data carries a CalnoRex.LDAPGroupNode, the
    ''' pointer is over an AccessGroupNode and that group has no child with the same DN. Every other
    ''' case gives None, which also keeps DragDrop from being raised.
    ''' </summary>
    Private Sub ElvaRiaGroupsTreeView_DragOver(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles elvaRiaGroupsTreeView.DragOver

        Try
            Dim tvtarget As TreeView = CType(sender, TreeView)

            ' The True argument lets the data be obtained by conversion when it is not stored
            ' under exactly this format name.
            If e.Data.GetDataPresent("CalnoRex.LDAPGroupNode", True) = True Then

                Dim currentNode As LDAPGroupNode = e.Data.GetData("CalnoRex.LDAPGroupNode")
                ' e.X and e.Y are screen coordinates, so they are converted to client coordinates
                ' before hit testing.
                Dim pt As Point = (CType(sender, TreeView)).PointToClient(New Point(e.X, e.Y))
                If TypeOf (tvtarget.GetNodeAt(pt)) Is AccessGroupNode Then
                    If CheckIfExistsInElvaRiaGroup(currentNode.getDN, tvtarget.GetNodeAt(pt)) = False Then
                        e.Effect = DragDropEffects.Move
                    Else
                        e.Effect = DragDropEffects.None
                    End If


                Else
                    e.Effect = DragDropEffects.None
                End If

            Else
                'Cannot Drop here if the datatypes do not match

                e.Effect = DragDropEffects.None
            End If
        Catch ex As Exception
            ' An exception here is only logged, and e.Effect keeps whatever value it held before.
            ElvaRiaPackageUtil.Log.LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{EE7162F1-B256-4B01-8B04-2FC243AD5B2B}")
        End Try

    End Sub

#Region "userNameTextBox MouseHover, MouseLeave and KeyDown Events"
    ''' <summary>
    ''' Builds a balloon tooltip on the text box's window handle on every hover and shows it at an
    ''' offset taken from HostComboBox's width and the text box height. The MouseLeave handler
    ''' destroys it again.
    ''' </summary>
    Private Sub userNameTextBox_MouseHover(ByVal sender As Object, ByVal e As EventArgs) Handles userNameTextBox.MouseHover
        With balloonToolTip

            .Style = CBalloonToolTip.ttStyleEnum.TTBalloon
            .Icon = CBalloonToolTip.ttIconType.TTIconInfo
            .Title = "User DN"
            .TipText = "Enter the user name of user that has read access to the LDAP tree. On Windows XP/2003 please use the distinguished name e.g. CN=Teacher, CN=School, CN=Edu, CN=Au; for other systems use the short format e.g. dc\Teacher."
            .PopupOnDemand = True
            .CreateToolTip(userNameTextBox.Handle.ToInt32)

            .Show(HostComboBox.Width - 5, userNameTextBox.Height - 1, userNameTextBox.Handle.ToInt32)
        End With


    End Sub
    Private Sub ldapServerText_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs)
        balloonToolTip.Destroy()
    End Sub
    Private Sub userNameTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles userNameTextBox.TextChanged
        ' The save button is enabled only when the text differs from userNameTextCheck; changing
        ' the text back to that value does not disable it again.
        If userNameTextBox.Text <> userNameTextCheck Then
            saveButton.Enabled = True
        End If
    End Sub
    Private Sub userNameTextBox_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles userNameTextBox.MouseLeave
        balloonToolTip.Destroy()
    End Sub

    Private Sub accessAllowedListView_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles accessAllowedListView.KeyDown
        ' Ctrl+A selects every item in the allowed list.
        If e.Control = True And e.KeyCode = Keys.A Then
            For Each items As ListViewItem In accessAllowedListView.Items
                items.Selected = True
            Next
        End If
    End Sub

    Private Sub accessDeniedListView_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles accessDeniedListView.KeyDown
        ' Same Ctrl+A select-all behaviour, applied to the denied list.
        If e.Control = True And e.KeyCode = Keys.A Then
            For Each items As ListViewItem In accessDeniedListView.Items
                items.Selected = True
            Next
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Leaves profile editing mode: the mapping and filter fields become read-only, the profile
    ''' list is reloaded with its last entry selected, and the edit and delete buttons return to the
    ''' front. The check at the end overrides the Enabled values set earlier in this method.
    ''' </summary>
    Private Sub cancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cancelProfileButton.Click
        member_mapped_textbox.ReadOnly = True
        memberOf_mapped_textbox.ReadOnly = True
        cn_mapped_textbox.ReadOnly = True
        samAccountName_mapped_textbox.ReadOnly = True
        profileTextBox.ReadOnly = False
        groupFilterStringTextBox.ReadOnly = True
        userFilterStringBox.ReadOnly = True

        ''the isEditingProfile flag is also set to False
        isEditingProfile = False

        ''the ProfileBox is repopulated
        RefreshProfiles()
        ' With an empty list this sets -1, which leaves no item selected.
        profileBox.SelectedIndex = profileBox.Items.Count - 1

        ''Make set to default button enabled
        newProfileButton.Enabled = True
        setDefaultButton.Enabled = True
        profileBox.Enabled = True
        deleteButton.Visible = True
        deleteButton.Enabled = True
        editButton.Visible = True
        editButton.Enabled = True
        editButton.BringToFront()
        profileTextBox.ReadOnly = True

        ' The save button is moved back to 232 pixels from the left and sent behind editButton,
        ' which was brought to the front above.
        saveProfileButton.Left = 232
        saveProfileButton.Enabled = False
        saveProfileButton.SendToBack()

        cancelProfileButton.SendToBack()


        ' The profile named Active Directory cannot be edited, deleted or cancelled, so this final
        ' check turns off the buttons that were enabled just above. Every other profile keeps them
        ' on.
        If profileBox.SelectedItem = "Active Directory" Then
            editButton.Enabled = False
            deleteButton.Enabled = False
            cancelProfileButton.Enabled = False
        Else
            editButton.Enabled = True
            deleteButton.Enabled = True
            cancelProfileButton.Enabled = True
        End If
    End Sub

    Private Sub userNameTextBox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles userNameTextBox.KeyDown
        Dim detectKeyCode As Keys = e.KeyCode
    End Sub
    Private Sub passwordTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles passwordTextBox.TextChanged
        ' Follows the same rule as the user name field: the save button turns on only when the
        ' text differs from passwordTextCheck.
        If passwordTextBox.Text <> passwordTextCheck Then
            saveButton.Enabled = True
        End If
    End Sub
    Private Sub passwordTextBox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles passwordTextBox.KeyDown
        Dim detectKeyCode As Keys = e.KeyCode
    End Sub
#Region "elvariaCategoriesView Directives"
    ''' <summary>
    ''' Rebuilds elvariaCategoriesView from globalDataset while keeping the user's place in it. The
    ''' selected and expanded nodes of four node kinds are collected before the tree is cleared and
    ''' applied again once the new tree is built.
    ''' </summary>
    Private Sub RefreshCategoriesTree()
        Try

            ''This function is used to refresh the categories tree.

            RefreshDataset()


            ' Each pair of lists holds the selected and the expanded nodes of one node kind,
            ' gathered from the old tree.
            Dim selectedCategoryNodes As New ArrayList
            Dim expandedCategoryNodes As New ArrayList


            Dim selectedLibraryObjectNodes As New ArrayList
            Dim expandedLibraryObjectNodes As New ArrayList


            Dim selectedLibraryObjectChapterNodes As New ArrayList
            Dim expandedLibraryObjectChapterNodes As New ArrayList

            Dim selectedLibraryObjectResourceNodes As New ArrayList
            Dim expandedLibraryObjectResourceNodes As New ArrayList

            ' State capture has its own Try, so a failure there is only traced and the refresh
            ' continues, possibly with some lists still empty.
            Try
                ' TopNode is Nothing when the tree has no nodes, which guards the Nodes(0) calls
                ' below.
                If Not elvariaCategoriesView Is Nothing AndAlso Not elvariaCategoriesView.TopNode Is Nothing Then
                    'Save the state of selected categories in a selectedCategoryArrayList 
                    selectedCategoryNodes = ReturnSelectedCategoryNodes(elvariaCategoriesView.Nodes(0), selectedCategoryNodes)
                    expandedCategoryNodes = ReturnExpandedCategoryNodes(elvariaCategoriesView.Nodes(0), expandedCategoryNodes)

                    selectedLibraryObjectNodes = ReturnSelectedLibraryObjectNodes(elvariaCategoriesView.Nodes(0), selectedLibraryObjectNodes)
                    expandedLibraryObjectNodes = ReturnExpandedLibraryObjectNodes(elvariaCategoriesView.Nodes(0), expandedLibraryObjectNodes)

                    selectedLibraryObjectChapterNodes = ReturnSelectedLibraryObjectChapterNodes(elvariaCategoriesView.Nodes(0), selectedLibraryObjectChapterNodes)
                    expandedLibraryObjectChapterNodes = ReturnExpandedLibraryObjectChapterNodes(elvariaCategoriesView.Nodes(0), expandedLibraryObjectChapterNodes)

                    selectedLibraryObjectResourceNodes = ReturnSelectedLibraryObjectResourceNodes(elvariaCategoriesView.Nodes(0), selectedLibraryObjectResourceNodes)
                    expandedLibraryObjectResourceNodes = ReturnExpandedLibraryObjectResourceNodes(elvariaCategoriesView.Nodes(0), expandedLibraryObjectResourceNodes)


                End If
            Catch ex As Exception
                Trace.WriteLine(ex.Message & ex.StackTrace)
            End Try

            'Now refresh the categories tree
            '--Clear the current categories tree
            elvariaCategoriesView.Nodes.Clear()
            Dim oldStyleLibartyServiceName As String = LIBRARY_SERIVCE_NAME
            Dim permissionValue = dbConn.ExecuteScalar("SELECT SUM(AccessValue)FROM CV_AccessGroup")
            Dim perm As Integer
            If TypeOf permissionValue Is Integer Then
                perm = CInt(permissionValue)
            End If

            Dim rootNodePermissionValue As Integer = 0

            ' The root's permission value is the bitwise Or of every top-level category's
            ' PermissionValue: for 1 and 4 it becomes 5, and with no top-level categories it stays
            ' 0.
            For Each temporaryCategoryRow As DataRow In globalDataset.Tables("Categories").Select("ParentID='0'")
                rootNodePermissionValue = CInt(temporaryCategoryRow("PermissionValue")) Or rootNodePermissionValue
            Next
            ' BeginUpdate suspends repainting while nodes are added, and EndUpdate sits in a
            ' Finally so drawing resumes even if the build fails.
            elvariaCategoriesView.BeginUpdate()

            ' The root uses ID 0, the same value top-level categories hold in ParentID, so
            ' AddCategoryNodes(0, ...) attaches them directly below it.
            Dim rootNode As New CategoryNode(0, oldStyleLibartyServiceName, rootNodePermissionValue)
            rootNode.ImageIndex = 4
            rootNode.SelectedImageIndex = 4

            Try
                ' Each node is added through Me.Invoke, which runs AddNodeToNodes on the form's UI
                ' thread and waits for it to finish; this requires the form's handle to exist.
                Me.Invoke(New addNodeDelegate(AddressOf AddNodeToNodes), elvariaCategoriesView.Nodes, rootNode)
                AddCategoryNodes(0, rootNode, globalDataset)
            Finally
                elvariaCategoriesView.EndUpdate()
            End Try

            ' The root is expanded before any saved state is applied, so its children are visible
            ' even when nothing was recorded.
            rootNode.Expand()

            ' Each kind is expanded before it is selected, and kinds are restored from categories
            ' down to resources, so parents are expanded before the nodes below them.
            If expandedCategoryNodes.Count > 0 Then
                ExpandCategoryNodes(elvariaCategoriesView.Nodes(0), expandedCategoryNodes)
            End If

            If selectedCategoryNodes.Count > 0 Then
                SelectCategoryNodes(elvariaCategoriesView.Nodes(0), selectedCategoryNodes)
            End If

            If expandedLibraryObjectNodes.Count > 0 Then
                ExpandLibraryObjectNodes(elvariaCategoriesView.Nodes(0), expandedLibraryObjectNodes)
            End If

            If selectedLibraryObjectNodes.Count > 0 Then
                SelectLibraryObjectNodes(elvariaCategoriesView.Nodes(0), selectedLibraryObjectNodes)
            End If

            If expandedLibraryObjectChapterNodes.Count > 0 Then
                ExpandLibraryObjectChapterNodes(elvariaCategoriesView.Nodes(0), expandedLibraryObjectChapterNodes)
            End If

            If selectedLibraryObjectChapterNodes.Count > 0 Then
                SelectLibraryObjectChapterNodes(elvariaCategoriesView.Nodes(0), selectedLibraryObjectChapterNodes)
            End If

            If expandedLibraryObjectResourceNodes.Count > 0 Then
                ExpandLibraryObjectResourceNodes(elvariaCategoriesView.Nodes(0), expandedLibraryObjectResourceNodes)
            End If

            If selectedLibraryObjectResourceNodes.Count > 0 Then
                SelectLibraryObjectResourceNodes(elvariaCategoriesView.Nodes(0), selectedLibraryObjectResourceNodes)
            End If

            ' When no saved selection matched, the root is selected, so the tree has a selection
            ' after a successful refresh.
            If elvariaCategoriesView.SelectedNode Is Nothing Then
                elvariaCategoriesView.SelectedNode = elvariaCategoriesView.Nodes(0)
            End If

        Catch ex As Exception
            MsgBox("Access Manager encountered an error accessing the database" & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Critical, Me.Text)
            ElvaRiaPackageUtil.Log.LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{2B6D2274-37F7-4DCA-A86C-C0BD9D748E5C}")
        End Try
    End Sub
    ''' <summary>
    ''' TopNode is the first node visible at the current scroll position, so this selects the root
    ''' only when the tree is scrolled to the top.
    ''' </summary>
    Private Sub selectNodeFromTree(ByVal sourceTreeView As TreeView)

        sourceTreeView.SelectedNode = sourceTreeView.TopNode

    End Sub
    ''' <summary>
    ''' Works depth-first: each child category receives its own sub-categories and then its library
    ''' objects before it is attached to RootNode, so within a category the sub-categories come
    ''' before the library objects. The function returns the RootNode it was given, which makes
    ''' newRootNode below the same object as newCategoryNode. A category with no children returns
    ''' RootNode unchanged.
    ''' </summary>
    Private Function AddCategoryNodes(ByVal NodeID As Integer, ByVal RootNode As TreeNode, ByVal refreshCategoriesDataset As DataSet) As CategoryNode
        'This is a recursive function used to add Category nodes to the treeview of the categories view.
        Try

            Dim categoriesChildenNodes As ArrayList = GetChildrenNodeList(NodeID, refreshCategoriesDataset)
            If categoriesChildenNodes.Count <> 0 Then
                For nodeIndex As Integer = 0 To categoriesChildenNodes.Count - 1
                    Dim newCategoryNode As CategoryNode = CvTransformer.TransformToCategoryNode(categoriesChildenNodes(nodeIndex))
                    newCategoryNode.ImageIndex = 3
                    newCategoryNode.SelectedImageIndex = 3
                    Dim newRootNode As CategoryNode = AddCategoryNodes(newCategoryNode.CategoryID, newCategoryNode, refreshCategoriesDataset)
                    AddLibraryObjectNodes(newCategoryNode.CategoryID, newCategoryNode, refreshCategoriesDataset)
                    Me.Invoke(New addNodeDelegate(AddressOf AddNodeToNodes), RootNode.Nodes, newRootNode)
                Next

            End If

            Return RootNode

        Catch ex As Exception
            Throw ex

        End Try
    End Function
    ''' <summary>
    ''' Picks the child table and key column for an object type and returns the matching rows. For
    ''' Audio with parentId 12 it selects AudioChapters rows where AudioID='12', while Podcast reads
    ''' PodcastEpisodes by its VideoID column, and any other type falls back to VideoChapters.
    ''' Nothing is returned when the dataset lacks the table, so callers must check for it.
    ''' </summary>
    Private Function GetChapterDataRows(ByVal parentId As Integer, ByVal objectTypeId As ObjectType, ByVal sourceDataSet As DataSet) As DataRow()
        Dim tableName = String.Empty
        Dim whereClause = String.Empty

        If objectTypeId = ObjectType.Video Then
            tableName = "VideoChapters"
            whereClause = String.Format("VideoID='{0}'", parentId)

        ElseIf objectTypeId = ObjectType.Audio Then
            tableName = "AudioChapters"
            whereClause = String.Format("AudioID='{0}'", parentId)
        ElseIf objectTypeId = ObjectType.Image Then
            tableName = "ImageFiles"
            whereClause = String.Format("ImageID='{0}'", parentId)
        ElseIf objectTypeId = ObjectType.LearningObject Then
            tableName = "LearningObjectFiles"
            whereClause = String.Format("LearningObjectID='{0}'", parentId)
        ElseIf objectTypeId = ObjectType.Podcast Then
            tableName = "PodcastEpisodes"
            whereClause = String.Format("VideoID='{0}'", parentId)
        Else
            tableName = "VideoChapters"
            whereClause = String.Format("VideoID='{0}'", parentId)
        End If

        Dim dataRows As DataRow() = Nothing
        If sourceDataSet.Tables.Contains(tableName) Then
            dataRows = sourceDataSet.Tables(tableName).Select(whereClause)
        End If

        Return dataRows
    End Function
    ''' <summary>
    ''' Adds one chapter node under rootNode for each row from GetChapterDataRows, in the order the
    ''' rows are returned; a Nothing result, as for a missing table, adds nothing.
    ''' </summary>
    Private Sub AddChapterNodes(ByVal videoId As Integer, ByVal objectTypeID As Integer, ByVal rootNode As TreeNode, ByVal refreshCategoriesDataset As DataSet)

        Dim objectChapters As DataRow() = GetChapterDataRows(videoId, objectTypeID, refreshCategoriesDataset)

        If objectChapters IsNot Nothing Then

            For Each currentVideoChapter As DataRow In objectChapters
                Dim newLibraryObjectChapterNode As LibraryObjectChapterNode = Nothing

                newLibraryObjectChapterNode = CvTransformer.TransformToLibraryObjectChapterNode(currentVideoChapter, objectTypeID)

                newLibraryObjectChapterNode.ImageIndex = 10
                newLibraryObjectChapterNode.SelectedImageIndex = 10
                Me.Invoke(New addNodeDelegate(AddressOf AddNodeToNodes), rootNode.Nodes, newLibraryObjectChapterNode)

            Next

        End If
    End Sub
    ''' <summary>
    ''' Adds one resource node for each Resources row with the given VideoID. Unlike the chapter
    ''' lookup, this needs the Resources table to exist: a missing table gives Nothing and the
    ''' Select call throws.
    ''' </summary>
    Private Sub AddResourceNodes(ByVal videoId As Integer, ByVal objectTypeID As Integer, ByVal rootNode As TreeNode, ByVal refreshCategoriesDataset As DataSet)
        For Each currentVideoResource As DataRow In refreshCategoriesDataset.Tables("Resources").Select("VideoID='" & videoId & "'")
            Dim newLibraryObjectResourceNode As LibraryObjectResourceNode = CvTransformer.TransformToResourceNode(currentVideoResource)

            newLibraryObjectResourceNode.ImageIndex = 11
            newLibraryObjectResourceNode.SelectedImageIndex = 11

            Me.Invoke(New addNodeDelegate(AddressOf AddNodeToNodes), rootNode.Nodes, newLibraryObjectResourceNode)
        Next
    End Sub

    ''' <summary>
    ''' For each Videos row in the category, builds a library object node and picks its icon from
    ''' ObjectTypeID. It then hangs the object's chapter nodes and, after them, its resource nodes
    ''' below it before attaching it to rootNode, so under an object the chapters come before the
    ''' resources.
    ''' </summary>
    Private Sub AddLibraryObjectNodes(ByVal CategoryID As Integer, ByVal rootNode As TreeNode, ByVal refreshCategoriesDataset As DataSet)
        For Each currentRefreshCategoriesVideoTableRow As DataRow In refreshCategoriesDataset.Tables("Videos").Select("CategoryID='" & CategoryID & "'")
            Dim newLibraryObjectNode As LibraryObjectNode = CvTransformer.TransformToLibraryObjectNode(currentRefreshCategoriesVideoTableRow)
            ' Types not listed here, such as 2, keep whatever image index the node already has.
            Select Case newLibraryObjectNode.ObjectTypeID
                Case 1 'Video arrows
                    newLibraryObjectNode.ImageIndex = 6
                    newLibraryObjectNode.SelectedImageIndex = 6
                Case 3 'Filmstrip
                    newLibraryObjectNode.ImageIndex = 9
                    newLibraryObjectNode.SelectedImageIndex = 9
                Case 4
                    newLibraryObjectNode.ImageIndex = 5
                    newLibraryObjectNode.SelectedImageIndex = 5
                Case 5
                    newLibraryObjectNode.ImageIndex = 7
                    newLibraryObjectNode.SelectedImageIndex = 7
                Case 6
                    newLibraryObjectNode.ImageIndex = 8
                    newLibraryObjectNode.SelectedImageIndex = 8
            End Select


            AddChapterNodes(newLibraryObjectNode.VideoID, newLibraryObjectNode.ObjectTypeID, newLibraryObjectNode, refreshCategoriesDataset)

            AddResourceNodes(newLibraryObjectNode.VideoID, newLibraryObjectNode.ObjectTypeID, newLibraryObjectNode, refreshCategoriesDataset)

            Me.Invoke(New addNodeDelegate(AddressOf AddNodeToNodes), rootNode.Nodes, newLibraryObjectNode)
        Next
    End Sub
    ''' <summary>
    ''' Returns the Categories rows whose ParentID equals ParentID, in the order DataTable.Select
    ''' yields them; an empty list ends the recursion in AddCategoryNodes.
    ''' </summary>
    Private Function GetChildrenNodeList(ByVal ParentID As Integer, ByVal refreshCategoriesDataset As DataSet) As ArrayList
        Dim childrenNodeList As New ArrayList
        Try

            Dim xCategoryRow As DataRow
            For Each xCategoryRow In refreshCategoriesDataset.Tables("Categories").Select("ParentID='" & ParentID & "'")
                childrenNodeList.Add(xCategoryRow)
            Next

            Return childrenNodeList

        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region

    ''' <summary>
    ''' The access lists are refreshed only when the selected node is a LibraryObjectPermissionNode;
    ''' any other selection leaves them as they are.
    ''' </summary>
    Private Sub ElvariaCategoriesView_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles elvariaCategoriesView.AfterSelect


        ''Handles events once the treeview has an object selected

        If TypeOf elvariaCategoriesView.SelectedNode Is LibraryObjectPermissionNode Then

            RefreshAccessLists()

        End If

    End Sub



End Class
