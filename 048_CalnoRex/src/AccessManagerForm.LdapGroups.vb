Imports System.Data.OleDb
Imports System.DirectoryServices
Imports ElvaRiaPackageUtil.Log

Partial Class AccessManagerForm
    Inherits System.Windows.Forms.Form

    Private dbConn As ElvaRiaPackageUtil.Database
    Private refreshTreeMarshall As RefreshTree
    Private globalDataset As New System.Data.DataSet()
    Private oRoot As DirectoryEntry
    Private getLDAPGroupThread As Threading.Thread
    Private addGroupMenuItem As System.Windows.Forms.MenuItem
    Private editGroupMenuItem As System.Windows.Forms.MenuItem
    Private removeGroupMenuItem As System.Windows.Forms.MenuItem
    Private existingGroups As ArrayList
    Private member_mapped As String
    Private cn_mapped As String
    Private balloonToolTip As New CBalloonToolTip()
    Private editExisting As Boolean
    Private editExistingLabel As String
    Private groupFilter As String
    Private m_CurrentSelectedHostComboxIndex As Integer = 0
    Private m_CurrentLdapHostInfo As LdapHostInfo = Nothing
    Private _countryCode As String = "61"
    Private groupsTreeToolTip As New System.Windows.Forms.ToolTip()

    Private WithEvents refreshButton As System.Windows.Forms.Button
    Private WithEvents elvaRiaGroupsTreeView As TreeViewMS.TreeViewMS
    Private WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Private WithEvents passwordTextBox As System.Windows.Forms.TextBox
    Private WithEvents No As System.Windows.Forms.Label

    Public Sub New()
        InitializeComponent()
        dbConn = New ElvaRiaPackageUtil.Database(CvLibraryServerInfo.DatabaseFilePath)
        _countryCode = ElvaRia.Resources.CountryCode
    End Sub

    Private Sub RefreshButton_Click(sender As Object, e As EventArgs) Handles refreshButton.Click
        Try
            If HostComboBox.Items.Count = 0 Then
                MsgBox("The LDAP Hosts list is empty, please add a LDAP Host", MsgBoxStyle.Exclamation, Text)
                Return
            End If
            existingGroups = New ArrayList()
            getLDAPGroupThread = New Threading.Thread(AddressOf GetLDAPGroups)
            getLDAPGroupThread.Priority = Threading.ThreadPriority.Lowest
            getLDAPGroupThread.Start()
            refreshButton.Enabled = False
            HostComboBox.Enabled = False
            AddHostButton.Enabled = False
            EditHostButton.Enabled = False
            RemoveHostButton.Enabled = False
            ProgressBar1.Value = 0
        Catch ex As Exception
            MsgBox("Access Manager encountered an error while starting a thread " & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical, Text)
            LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{ACD04A6F-7D60-455C-8635-AE2A266C38A3}")
        End Try
    End Sub

    Private Sub GetLDAPGroups()
        Dim searcher As DirectorySearcher
        Dim results As SearchResultCollection = Nothing
        Dim result As SearchResult
        Dim errorMessage As String
        Dim abortRefresh As Boolean = False
        Try
            ldapGroupsTreeView.Invoke(New MethodInvoker(Sub()
                ldapGroupsTreeView.Nodes.Clear()
                errorMessage = Nothing
                If userNameTextBox.Text.Equals("") Then
                    errorMessage = "The username field cannot be empty" & vbCrLf & vbCrLf & "Please enter an username" & vbCrLf & vbCrLf
                End If
                If passwordTextBox.Text.Equals("") Then
                    errorMessage &= "The password field cannot be empty" & vbCrLf & vbCrLf & "Please enter a password"
                End If
                If errorMessage <> "" Then
                    MsgBox(errorMessage, MsgBoxStyle.Exclamation, Text)
                    EnableHostControls()
                    ProgressBar1.Value = 0
                    abortRefresh = True
                End If
            End Sub))
        Catch ex As Exception
            LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{FB32ED39-D7D5-4B9D-BB63-BBAE0D5B9F8E}")
        End Try
        If abortRefresh Then Return

        Try
            Dim hosts As List(Of LdapHostInfo) = AccessManagerConfigurationManager.ReadLDAPHostsListFromXML()
            ldapGroupsTreeView.Invoke(New MethodInvoker(Sub() ProgressBar1.Maximum = hosts.Count * 100))
            Dim hostCount As Integer = 0
            For Each host As LdapHostInfo In hosts
                hostCount += 1
                Dim hostNode As New TreeNode()
                hostNode.Text = host.Address
                If oRoot IsNot Nothing Then oRoot.Dispose()
                oRoot = New DirectoryEntry(host.Address)
                oRoot.AuthenticationType = AuthenticationTypes.None
                oRoot.Username = host.UserName
                oRoot.Password = host.Password
                searcher = New DirectorySearcher(oRoot)
                Try
                    searcher.Filter = ldapFilterTextBox.Text
                    searcher.SearchScope = SearchScope.Subtree
                    results = searcher.FindAll()
                    If results IsNot Nothing Then
                        For Each result In results
                            Dim pathParts As String() = result.Path.Split("/"c)
                            Dim groupName As String = ""
                            Try
                                If ActiveDirectoryRadioBtn.Checked Then
                                    groupName = CStr(result.Properties(cn_mapped)(0))
                                End If
                                If eDirectoryRadioBtn.Checked Then
                                    groupName = pathParts(3)
                                End If
                            Catch ex As Exception
                                Trace.WriteLine(ex.Message)
                            End Try
                            Dim groupNode As New LDAPGroupNode()
                            groupNode.Text = groupName
                            groupNode.ImageIndex = 0
                            groupNode.SelectedImageIndex = 0
                            groupNode.setDN(pathParts(pathParts.Length - 1))
                            If result.Properties.Contains(member_mapped) Then
                                For Each memberDn As String In result.Properties(member_mapped)
                                    Dim childNode As New LDAPGroupNode()
                                    If IsGroup(memberDn.ToString(), host.Address, host.UserName, host.Password) Then
                                        childNode.Text = GetGroupCommonName(memberDn.ToString(), host.Address, host.UserName, host.Password)
                                        childNode.setCommonName(childNode.Text)
                                        childNode.setDN(memberDn.ToString())
                                        existingGroups.Add(memberDn.ToString().Trim())
                                        groupNode.Nodes.Add(AddChildrenGroups(convertDNtoCN(memberDn.ToString()), childNode, existingGroups, host.Address, host.UserName, host.Password))
                                    End If
                                Next
                            End If
                            If Not existingGroups.Contains(pathParts(pathParts.Length - 1)) Then
                                hostNode.Nodes.Add(groupNode)
                            End If
                            existingGroups.Add(pathParts(pathParts.Length - 1))
                        Next
                        hostNode.ImageIndex = 1
                        hostNode.SelectedImageIndex = 1
                        If results.Count = 0 Then
                            hostNode.Text = "No matches found"
                        End If
                        refreshTreeMarshall = New RefreshTree(AddressOf RefreshLDAPGroups)
                        Dim args As Object() = New Object() {hostNode}
                        ldapGroupsTreeView.Invoke(refreshTreeMarshall, args)
                    End If
                Catch ex As Threading.ThreadAbortException
                Catch ex As Exception
                    ldapGroupsTreeView.Invoke(New MethodInvoker(Sub()
                        ProgressBar1.Increment(100)
                        ProgressBar1.Text = "testing"
                    End Sub))
                    MsgBox("Access Manager was unable to retrieve a list of LDAP groups from the server :" & vbCrLf & vbCrLf & host.Address & vbCrLf & vbCrLf & ex.Message & ex.StackTrace, MsgBoxStyle.Critical, Text)
                    LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{9958E255-05E1-4F00-B3DF-14BC2751CA6F}")
                Finally
                    If results IsNot Nothing Then results.Dispose()
                    results = Nothing
                    searcher.Dispose()
                End Try
                existingGroups = New ArrayList()
            Next
            ldapGroupsTreeView.Invoke(New MethodInvoker(Sub()
                ldapGroupsTreeView.Sorted = True
                EnableHostControls()
                ProgressBar1.Value = 100
            End Sub))
        Catch ex As Exception
            Trace.WriteLine(ex.Message)
            Try
                ldapGroupsTreeView.Invoke(New MethodInvoker(AddressOf EnableHostControls))
            Catch uiEx As Exception
                Trace.WriteLine(uiEx.Message)
            End Try
        End Try
    End Sub

    Private Sub EnableHostControls()
        HostComboBox.Enabled = True
        AddHostButton.Enabled = True
        EditHostButton.Enabled = True
        RemoveHostButton.Enabled = True
        refreshButton.Enabled = True
    End Sub

    Private Sub RefreshLDAPGroups(nodes As TreeNode)
        ldapGroupsTreeView.Nodes.Add(nodes)
        ldapGroupsTreeView.ExpandAll()
    End Sub

    Private Function IsGroup(dn As String, ldapAddress As String, username As String, password As String) As Boolean
        Dim entry As New DirectoryEntry(ldapAddress)
        Dim searcher As New DirectorySearcher(entry)
        Try
            entry.AuthenticationType = AuthenticationTypes.None
            entry.Username = username
            entry.Password = password
            If ActiveDirectoryRadioBtn.Checked Then
                searcher.Filter = "(&(objectCategory=Group)(distinguishedName=" & EscapeLdapFilterValue(dn) & "))"
            End If
            If eDirectoryRadioBtn.Checked Then
                searcher.Filter = "(&(objectClass=groupOfNames)(cn=" & EscapeLdapFilterValue(dn) & "))"
            End If
            Trace.WriteLine("Filter is :" & searcher.Filter.ToString())
            searcher.PropertyNamesOnly = True
            Using results As SearchResultCollection = searcher.FindAll()
                If results.Count > 0 Then
                    Trace.WriteLine("Group found")
                    Return True
                End If
            End Using
        Catch ex As Exception
            MsgBox("Access Manager encountered an error accessing the LDAP server" & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical, Text)
            LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{012EB976-AE2C-44DD-A54A-CEA626BEEFBE}")
        Finally
            searcher.Dispose()
            entry.Dispose()
        End Try
        Return False
    End Function

    Private Function GetGroupCommonName(dn As String, ldapAddress As String, username As String, password As String) As String
        Dim entry As New DirectoryEntry(ldapAddress)
        Dim searcher As New DirectorySearcher(entry)
        Try
            entry.AuthenticationType = AuthenticationTypes.None
            entry.Username = username
            entry.Password = password
            searcher.Filter = "(&(objectCategory=Group)(distinguishedName=" & EscapeLdapFilterValue(dn) & "))"
            Trace.WriteLine("Get common name : " & searcher.Filter)
            searcher.PropertiesToLoad.Add(cn_mapped)
            Using results As SearchResultCollection = searcher.FindAll()
                If results.Count > 0 Then
                    For Each result As SearchResult In results
                        Return CStr(result.Properties(cn_mapped)(0))
                    Next
                End If
            End Using
            Return Nothing
        Catch ex As Exception
            MsgBox("Access Manager encountered an error accessing the LDAP server" & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical, Text)
            LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{3FA0603F-AACE-49BF-85A0-1B7AF6F60563}")
            Return Nothing
        Finally
            searcher.Dispose()
            entry.Dispose()
        End Try
    End Function

    Private Function AddChildrenGroups(dn As String, rootNode As TreeNode, existingGroups2 As ArrayList, ldapAddress As String, username As String, password As String) As TreeNode
        Dim entry As New DirectoryEntry(ldapAddress)
        Dim searcher As New DirectorySearcher(entry)
        Dim results As SearchResultCollection = Nothing
        Try
            entry.AuthenticationType = AuthenticationTypes.None
            entry.Username = username
            entry.Password = password
            searcher.Filter = "(&(" & groupFilter & ")(" & cn_mapped & "=" & EscapeLdapFilterValue(dn) & "))"
            searcher.PropertiesToLoad.Add("member")
            results = searcher.FindAll()
            If results.Count > 0 Then
                For Each result As SearchResult In results
                    If result.Properties.Contains(member_mapped) Then
                        For Each member As Object In result.Properties(member_mapped)
                            Dim childNode As New LDAPGroupNode()
                            If Not existingGroups2.Contains(member.ToString()) AndAlso IsGroup(member.ToString(), ldapAddress, username, password) Then
                                childNode.Text = GetGroupCommonName(member.ToString(), ldapAddress, username, password)
                                childNode.setCommonName(childNode.Text)
                                childNode.setDN(convertDNtoCN(member.ToString()))
                                existingGroups2.Add(member.ToString())
                                rootNode.Nodes.Add(AddChildrenGroups(convertDNtoCN(member.ToString()), childNode, existingGroups2, ldapAddress, username, password))
                            End If
                        Next
                    End If
                Next
            End If
            Return rootNode
        Catch ex As Exception
            MsgBox("Access Manager encountered an error accessing the LDAP server" & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical, Text)
            LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{7E67C048-407B-4F14-9CF3-681CA097F6B7}")
            Return rootNode
        Finally
            If results IsNot Nothing Then results.Dispose()
            searcher.Dispose()
            entry.Dispose()
        End Try
    End Function

    Private Sub PopulateElvaRiaGroups()
        Try
            elvaRiaGroupsTreeView.Nodes.Clear()
            globalDataset.Clear()
            dbConn.Fill(globalDataset, "AccessGroupEntity", "SELECT * From CV_AccessGroupEntity")
        Catch ex As Exception
            MsgBox("Access Manager encountered an error while accessing the database" & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical, Text)
            LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{D4E8C5B2-F7F4-4D75-8A45-EB65E0B6128D}")
        End Try

        Try
            Dim rootNode As New TreeNode()
            rootNode.Text = "ElvaRia Groups"
            rootNode.ImageIndex = 4
            rootNode.SelectedImageIndex = 4
            Using command As New OleDbCommand("SELECT * FROM CV_AccessGroup ORDER BY AccessGroupName", dbConn.DataConnection)
                Try
                    dbConn.DataConnection.Open()
                    Using reader As OleDbDataReader = command.ExecuteReader()
                        If reader.HasRows Then
                            While reader.Read()
                                Dim groupNode As New AccessGroupNode(0, "")
                                groupNode.Text = CStr(reader("AccessGroupName"))
                                groupNode.AccessValue = CInt(reader("AccessValue"))
                                Dim groupId As Integer = CInt(reader("ID"))
                                groupNode.ID = groupId
                                For Each entityRow As DataRow In globalDataset.Tables("AccessGroupEntity").Select("AccessGroupID ='" & CStr(groupId) & "'")
                                    Dim ldapNode As New AssignedLDAPGroupNode(CStr(entityRow("Name")))
                                    ldapNode.setID(CInt(entityRow("ID")))
                                    ldapNode.setDN(CStr(entityRow("DNIdentifier")))
                                    ldapNode.ImageIndex = 0
                                    ldapNode.SelectedImageIndex = 0
                                    ldapNode.Tag = entityRow("DNIdentifier")
                                    groupNode.Nodes.Add(ldapNode)
                                Next
                                groupNode.ImageIndex = 13
                                groupNode.SelectedImageIndex = 13
                                rootNode.Nodes.Add(groupNode)
                            End While
                        End If
                    End Using
                Finally
                    dbConn.DataConnection.Close()
                End Try
            End Using
            elvaRiaGroupsTreeView.Nodes.Add(rootNode)
            elvaRiaGroupsTreeView.ExpandAll()
            elvaRiaGroupsTreeView.Refresh()
        Catch ex As Exception
            MsgBox("Access Manager encountered an error while accessing the database" & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical, Text)
            LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{FF6E308F-2BB2-4707-84C6-3A2F8E532B69}")
        End Try
    End Sub

    Private Sub ElvaRiaGroupsTreeView_MouseDown(sender As Object, e As MouseEventArgs) Handles elvaRiaGroupsTreeView.MouseDown
        Try
            Dim selectedNode As TreeNode = elvaRiaGroupsTreeView.SelectedNode
            If e.Button = MouseButtons.Right Then
                Dim clickedNode As TreeNode = elvaRiaGroupsTreeView.GetNodeAt(e.X, e.Y)
                If clickedNode IsNot Nothing AndAlso Not elvaRiaGroupsTreeView.SelectedNodes.Contains(clickedNode) Then
                    Trace.WriteLine("Selecting :" & clickedNode.Text)
                    elvaRiaGroupsTreeView.SelectedNode = clickedNode
                    selectedNode = elvaRiaGroupsTreeView.SelectedNode
                End If
            End If
            If e.Button = MouseButtons.Right Then
                Dim groupContextMenu As New ContextMenu()
                If TypeOf selectedNode Is AccessGroupNode Then
                    addGroupMenuItem = New MenuItem()
                    addGroupMenuItem.Text = "Add Group"
                    groupContextMenu.MenuItems.Add(addGroupMenuItem)
                    AddHandler addGroupMenuItem.Click, AddressOf AddAccessGroup
                    editGroupMenuItem = New MenuItem()
                    editGroupMenuItem.Text = "Edit Group"
                    groupContextMenu.MenuItems.Add(editGroupMenuItem)
                    AddHandler editGroupMenuItem.Click, AddressOf EditAccessGroup
                    removeGroupMenuItem = New MenuItem()
                    removeGroupMenuItem.Text = "Remove Group"
                    groupContextMenu.MenuItems.Add(removeGroupMenuItem)
                    AddHandler removeGroupMenuItem.Click, AddressOf RemoveAccessGroup
                    elvaRiaGroupsTreeView.ContextMenu = groupContextMenu
                ElseIf TypeOf selectedNode Is AssignedLDAPGroupNode Then
                    removeGroupMenuItem = New MenuItem()
                    removeGroupMenuItem.Text = "Remove LDAP Group"
                    groupContextMenu.MenuItems.Add(removeGroupMenuItem)
                    AddHandler removeGroupMenuItem.Click, AddressOf RemoveAccessGroup
                    elvaRiaGroupsTreeView.ContextMenu = groupContextMenu
                ElseIf TypeOf selectedNode Is TreeNode Then
                    addGroupMenuItem = New MenuItem()
                    addGroupMenuItem.Text = "Add Group"
                    groupContextMenu.MenuItems.Add(addGroupMenuItem)
                    AddHandler addGroupMenuItem.Click, AddressOf AddAccessGroup
                    elvaRiaGroupsTreeView.ContextMenu = groupContextMenu
                End If
            End If
        Catch ex As Exception
            MsgBox("Access Manager encountered an error" & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical, Text)
            LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{FC455FD2-F4D4-45BD-A3CC-A24117C14354}")
        End Try
    End Sub

    Private Sub AddAccessGroup(sender As Object, e As EventArgs)
        If elvaRiaGroupsTreeView.Nodes(0).GetNodeCount(False) > 29 Then
            MsgBox("Access Manager only allows for a maximum of 30 groups to be added.", MsgBoxStyle.Information, "Access Manager: Too many groups")
            Return
        End If
        Try
            Dim groupNode As New AccessGroupNode(0, "")
            groupNode.ImageIndex = 13
            groupNode.SelectedImageIndex = 13
            elvaRiaGroupsTreeView.Nodes(0).Nodes.Add(groupNode)
            elvaRiaGroupsTreeView.LabelEdit = True
            elvaRiaGroupsTreeView.SelectedNode = groupNode
            If Not elvaRiaGroupsTreeView.SelectedNode.IsEditing Then
                elvaRiaGroupsTreeView.SelectedNode.BeginEdit()
            End If
        Catch ex As Exception
            MsgBox("Access Manager encountered an error" & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical, Text)
            LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{A7FAE107-75B6-41AC-A63E-11FC3F27A504}")
        End Try
    End Sub

    Private Sub EditAccessGroup(sender As Object, e As EventArgs)
        Try
            editExisting = True
            editExistingLabel = elvaRiaGroupsTreeView.SelectedNode.Text
            If elvaRiaGroupsTreeView.SelectedNode IsNot Nothing Then
                elvaRiaGroupsTreeView.LabelEdit = True
                If Not elvaRiaGroupsTreeView.SelectedNode.IsEditing Then
                    elvaRiaGroupsTreeView.SelectedNode.BeginEdit()
                End If
            End If
        Catch ex As Exception
            MsgBox("Access Manager encountered an error" & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical, Text)
            LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{C7C9506E-B6E9-4C62-A8A2-43430D988F07}")
        End Try
    End Sub
End Class
