Imports System.DirectoryServices
Imports System.Text
Imports ElvaRiaPackageUtil.Log

''' <summary>
''' Cache data from ldap server and local database
''' </summary>
''' <remarks></remarks>
Friend Class DataCacheManager
    Implements IDisposable

    Private disposedValue As Boolean ' To detect redundant calls

#Region "IDisposable Support"
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Nothing is held that needs releasing, so both paths only mark the instance disposed.
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region "Interface methods"
    ''' <summary>
    ''' Cache group and user information
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetCacheGroupData(ByVal mappedInfo As AmMappedInfo, _
                                        ByVal globalDataset As DataSet, _
                                        ByVal defaultProfile As String, _
                                        ByVal groupFilterString As String, _
                                        ByVal userFilterString As String, _
                                        ByVal ldapGroupComparer As GroupComparer, _
                                        ByVal ldapuserComparer As UserComparer) As CacheGroupCollection
        Dim result As CacheGroupCollection
        result = New CacheGroupCollection()

        ' Each host is read in its own Try, so an exception from one host is logged and the
        ' remaining hosts are still read before UserList is sorted.
        Try
            Dim lstLdaps As List(Of LdapHostInfo)
            lstLdaps = AccessManagerConfigurationManager.ReadLDAPHostsListFromXML()

            For Each ldap As LdapHostInfo In lstLdaps
                Try
                    Me.CacheLdapHostInfo(mappedInfo, _
                                            globalDataset, _
                                            defaultProfile, _
                                            groupFilterString, _
                                            userFilterString, _
                                            ldapGroupComparer, _
                                            result, _
                                            ldap)
                Catch ex As Exception
                    LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{D827AAFF-4C8A-4898-A3A5-71958E5D02DE}")
                End Try
            Next

            ' Sorted with the caller's comparer, presumably so the caller can binary-search
            ' UserList.
            result.UserList.Sort(ldapuserComparer)

        Catch ex As Exception
            'Catching exception here, because we need to continue with the updating process even if the ldap error
            'This operation needs to be committed even if the application did not mapped to the server for current schedule. We assume that ldap error will be fixed eventually
            LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{D827AAFF-4C8A-4898-A3A5-71958E5D02DE}")
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Adds the access values mapped directly to the user's primary group, which AD does not
    ''' list in memberOf. It is called once per memberOf value, so the same lookup repeats for
    ''' each group. OR-ing the same value again changes nothing. A user with no memberOf values
    ''' never reaches this check. Only the primary group's own mapping counts; its parents and
    ''' children are not followed.
    ''' </summary>
    Private Sub CheckPrimaryGroup(ByVal mappedInfo As AmMappedInfo, _
                                        ByVal globalDataset As DataSet, _
                                        ByVal defaultProfile As String, _
                                        ByVal userFilterString As String, _
                                        ByVal hostObject As LdapHostInfo, _
                                        ByVal group As String, _
                                        ByVal oResult As SearchResult, _
                                        ByVal userResult As CachedUserResult)
        'In OpenLDAP, there no concept of PrimaryGroupID
        'If this line is not being simply skipped by exception, it does no harm anyway
        'http://support.microsoft.com/kb/297951
        Dim primaryGroupSearchPath As String = Nothing
        Try
            If defaultProfile = "Active Directory" Then
                'Search primary group SID
                primaryGroupSearchPath = hostObject.Address.Substring(0, hostObject.Address.LastIndexOf("/") + 1)
                primaryGroupSearchPath &= "<SID={0}>"
                'Get user objectSid
                Dim resultPropertyValueCollection As System.DirectoryServices.ResultPropertyValueCollection
                resultPropertyValueCollection = oResult.Properties("objectSid")
                ' If the user has no objectSid, userSid stays Nothing and
                ' CreatePrimaryGroupSID throws. The Catch below logs it and the user keeps
                ' only the values from memberOf.
                Dim userSid() As Byte = Nothing
                If resultPropertyValueCollection.Count > 0 Then
                    userSid = DirectCast(resultPropertyValueCollection(0), Byte())
                End If

                'Get user primary group ID
                resultPropertyValueCollection = oResult.Properties("primaryGroupID")
                Dim primaryGroupID As Integer = 0
                If resultPropertyValueCollection.Count > 0 Then
                    primaryGroupID = CInt(resultPropertyValueCollection(0))
                End If

                primaryGroupSearchPath = String.Format(primaryGroupSearchPath, BuildOctetString(CreatePrimaryGroupSID(userSid, primaryGroupID)))

                Using oPrimaryDE As New DirectoryEntry(primaryGroupSearchPath)
                    oPrimaryDE.AuthenticationType = AuthenticationTypes.None
                    oPrimaryDE.Username = hostObject.UserName
                    oPrimaryDE.Password = hostObject.Password
                    Using oPrimarySearcher As New DirectorySearcher(oPrimaryDE)
                        oPrimarySearcher.PageSize = 900

                        Using PrimaryResults As SearchResultCollection = oPrimarySearcher.FindAll()
                            For Each oPrimaryResult As SearchResult In PrimaryResults
                                Dim distinctName As String = CStr(oPrimaryResult.Properties("distinguishedName")(0))
                                'Check read permission for the primary group
                                distinctName = distinctName.Replace("'", "''")

                                Dim relActionRows() As DataRow = globalDataset.Tables("AccessGroupEntity").Select("DNIdentifier='" + distinctName + "'")
                                For Each actionRow As DataRow In relActionRows
                                    ' AccessGroupID is concatenated as text into the quoted ID
                                    ' literal.
                                    Dim groupRows() As DataRow = globalDataset.Tables("AccessGroup").Select("ID='" & actionRow("AccessGroupID") & "'")

                                    For Each groupRow As DataRow In groupRows
                                        ' Values are combined with bitwise OR, so matches from
                                        ' several groups add up and repeats are harmless.
                                        ' Example: 1 Or 4 = 5, and Or 4 again stays 5.
                                        ' AccessValue must parse as an Integer. Otherwise the
                                        ' exception ends this user's primary-group check.
                                        userResult.PermissionValue = userResult.PermissionValue Or Integer.Parse(groupRow("AccessValue"))
                                        Try
                                            ' Logging is wrapped so a formatting or logging
                                            ' failure cannot stop the permission accumulation.
                                            AmLog.DetailedLog(String.Format("Matched(3) accessGroupRow: {0}, MappedSAMAccountName: {1}, group: {2}, uservalue: {3}", userFilterString, mappedInfo.SAMAccountName, group, userResult.PermissionValue))
                                        Catch
                                        End Try
                                    Next
                                Next
                            Next
                        End Using
                    End Using
                End Using
            End If
        Catch ex As Exception
            'Catching exception here, because Microsoft forget to include primaryGroupID for user object
            LoggerManager(Of AccessManagerLogger).RecordMessage(ex, String.Format("Error while checking primary group at LDAP Server: {0}", primaryGroupSearchPath), "{BD502E4E-7863-4789-85F8-8085B375714A}")
        End Try
    End Sub

#End Region

#Region "Private methods"
    Private Sub CacheUsersResult(ByVal mappedInfo As AmMappedInfo, _
                                    ByVal globalDataset As DataSet, _
                                    ByVal defaultProfile As String, _
                                    ByVal userFilterString As String, _
                                    ByVal ldapGroupComparer As GroupComparer, _
                                    ByVal groupData As CacheGroupCollection, _
                                    ByVal hostObject As LdapHostInfo, _
                                    ByVal group As String, _
                                    ByVal userResult As CachedUserResult)
        Try
            AmLog.DetailedLog(String.Format("Processing UserFilterString: {0}, MappedSAMAccountName: {1}, group: {2}", userFilterString, mappedInfo.SAMAccountName, group))
        Catch
        End Try

        ' DataTable.Select takes single-quoted literals, so each quote in a DN is doubled to
        ' keep the expression valid. Example: O'Neil becomes O''Neil.
        Dim escapedGroup As String = group.Replace("'", "''")

        'cache group relation
        Dim strGroup As String
        Dim listChildrenGroup As ArrayList
        listChildrenGroup = Nothing

        Dim index As Integer

        Try
            'Cache group that attach to the user directly
            Dim relActionRows() As DataRow = globalDataset.Tables("AccessGroupEntity").Select("DNIdentifier='" + escapedGroup + "'")
            For Each actionRow As DataRow In relActionRows
                Dim groupRows() As DataRow = globalDataset.Tables("AccessGroup").Select("ID='" & actionRow("AccessGroupID") & "'")

                For Each groupRow As DataRow In groupRows
                    ' Direct mapping of this memberOf group. A non-integer AccessValue throws
                    ' and skips the remaining rows for this group, but the parent and child
                    ' passes below still run.
                    userResult.PermissionValue = userResult.PermissionValue Or Integer.Parse(groupRow("AccessValue"))
                    Try
                        AmLog.DetailedLog(String.Format("Matched accessGroupRow: {0}, MappedSAMAccountName: {1}, group: {2}, uservalue: {3}", userFilterString, mappedInfo.SAMAccountName, group, userResult.PermissionValue))
                    Catch
                    End Try
                Next
            Next
        Catch ex As Exception
            LoggerManager(Of AccessManagerLogger).RecordMessage(ex, String.Format("Error occurs during caching process with group name: {0}", group), "{AFDF503F-33C7-4A22-A678-F42673577A7A}")
        End Try


        'Get parent result
        '    (if the parent data have been cached before it will be easier and faster)
        index = groupData.ParentList.BinarySearch(New LdapGroupInfo(group, New ArrayList()), ldapGroupComparer)
        If index >= 0 Then
            ' In ParentList entries, the list given at construction holds the ancestors found
            ' by GetParentList. It may be Nothing if that lookup failed, which the check below
            ' allows for.
            listChildrenGroup = DirectCast(groupData.ParentList(index).ChildList, ArrayList)
        End If

        ' strGroup keeps the DN last processed so the Catch below can name it.
        strGroup = Nothing

        Try
            If (listChildrenGroup IsNot Nothing) Then
                For Each data As Object In listChildrenGroup
                    strGroup = data
                    strGroup = strGroup.Replace("'", "''")

                    ' The same Select is repeated below to get the rows.
                    If globalDataset.Tables("AccessGroupEntity").Select("DNIdentifier='" + strGroup + "'") IsNot Nothing Then
                        Dim entityRows() As DataRow = globalDataset.Tables("AccessGroupEntity").Select("DNIdentifier='" + strGroup + "'")

                        For Each entityRow As DataRow In entityRows
                            If entityRow IsNot Nothing AndAlso globalDataset.Tables("AccessGroup").Select("ID='" & entityRow("AccessGroupID") & "'") IsNot Nothing Then
                                'Cached the group id and user group object

                                'If the found AccessGroupEntity is matched to the AccessGroup 
                                'Then the group is mapped to ElvaRia Object and usergroup inherited by group overwrite the current value of user group
                                Dim groupRows() As DataRow = globalDataset.Tables("AccessGroup").Select("ID='" & entityRow("AccessGroupID") & "'")

                                For Each groupRow As DataRow In groupRows
                                    If groupRow IsNot Nothing Then
                                        ' Values mapped to any ancestor of the group are
                                        ' added, so membership in a nested group carries the
                                        ' permissions of every group above it.
                                        userResult.PermissionValue = userResult.PermissionValue Or Integer.Parse(groupRow("AccessValue"))
                                        Try
                                            AmLog.DetailedLog(String.Format("Matched(1) accessGroupRow: {0}, MappedSAMAccountName: {1}, group: {2}, uservalue: {3}", userFilterString, mappedInfo.SAMAccountName, group, userResult.PermissionValue))
                                        Catch
                                        End Try
                                    End If
                                Next
                            End If
                        Next
                    End If
                Next
            End If

            'Get child result
            '(if the child data have been cached before it will be easier and faster)
            listChildrenGroup = Nothing
            ' ChildList entries hold the descendant groups found by GetChildrenList.
            If groupData.ChildList IsNot Nothing Then

                index = groupData.ChildList.BinarySearch(New LdapGroupInfo(group, New ArrayList()), ldapGroupComparer)
                If index >= 0 Then
                    If groupData.ChildList(index) IsNot Nothing Then
                        listChildrenGroup = CType(groupData.ChildList(index).ChildList, ArrayList)
                    End If
                End If

                If listChildrenGroup IsNot Nothing Then
                    For Each data As Object In listChildrenGroup
                        strGroup = data
                        strGroup = strGroup.Replace("'", "''")

                        If globalDataset.Tables("AccessGroupEntity").Select("DNIdentifier='" + strGroup + "'") IsNot Nothing Then
                            Dim entityRows() As DataRow = globalDataset.Tables("AccessGroupEntity").Select("DNIdentifier='" + strGroup + "'")

                            For Each entityRow As DataRow In entityRows
                                If entityRow IsNot Nothing AndAlso globalDataset.Tables("AccessGroup").Select("ID='" & entityRow("AccessGroupID") & "'") IsNot Nothing Then
                                    'Cached the group id and user group object

                                    'If the found AccessGroupEntity is matched to the AccessGroup 
                                    'Then the group is mapped to ElvaRia Object and usergroup inherited by group overwrite the current value of user group
                                    Dim groupRows() As DataRow = globalDataset.Tables("AccessGroup").Select("ID='" & entityRow("AccessGroupID") & "'")

                                    For Each groupRow As DataRow In groupRows
                                        If groupRow IsNot Nothing Then
                                            ' Values mapped to groups listed as children of this
                                            ' group are added the same way.
                                            userResult.PermissionValue = userResult.PermissionValue Or Integer.Parse(groupRow("AccessValue"))
                                            Try
                                                AmLog.DetailedLog(String.Format("Matched(2) accessGroupRow: {0}, MappedSAMAccountName: {1}, group: {2}, uservalue: {3}", userFilterString, mappedInfo.SAMAccountName, group, userResult.PermissionValue))
                                            Catch
                                            End Try
                                        End If
                                    Next
                                End If
                            Next
                        End If
                    Next

                End If
            End If

        Catch ex As Exception
            LoggerManager(Of AccessManagerLogger).RecordMessage(ex, String.Format("Error occurs during caching process with DNIdentifier: {0}", strGroup), "{6238EE5A-FBC8-4769-BEA8-75E6EE7837DF}")
        End Try

    End Sub

    Private Sub CacheGroupResult(ByVal mappedInfo As AmMappedInfo, _
                                    ByVal defaultProfile As String, _
                                    ByVal groupFilterString As String, _
                                    ByVal groupData As CacheGroupCollection, _
                                    ByVal hostObject As LdapHostInfo, _
                                    ByVal oResult As SearchResult)
        Dim resultPath As String() = oResult.Path.Split(New Char() {"/"c})

        'Cache group result
        If defaultProfile = "Active Directory" Then
            AmLog.DetailedLog("Caching :" & CStr(oResult.Properties("distinguishedName")(0)))
        Else
            AmLog.DetailedLog("Caching :" & resultPath(3))
        End If

        Dim listParentGroup As ArrayList = Nothing
        Dim listChildrenGroup As ArrayList = Nothing

        'Get parent result
        If defaultProfile = "Active Directory" Then

            'Initial  variable containing parent list (this dynamic array will contain list of ALL parent)
            listParentGroup = New ArrayList()
            ' The same DN keys the entry in both lists, matching what CacheUsersResult
            ' searches with.
            listParentGroup = GetParentList(CStr(oResult.Properties("distinguishedName")(0)), listParentGroup, hostObject.Address, hostObject.UserName, hostObject.Password, hostObject.ExcludeGroups)
            groupData.ParentList.Add(New LdapGroupInfo(CStr(oResult.Properties("distinguishedName")(0)), listParentGroup))

            'Initial  variable containing child list (this dynamic array will contain list of ALL children)
            listChildrenGroup = New ArrayList()
            listChildrenGroup = GetChildrenList(CStr(oResult.Properties("distinguishedName")(0)), listChildrenGroup, hostObject.Address, hostObject.UserName, hostObject.Password, hostObject.ExcludeGroups, _
                                                mappedInfo, groupFilterString)
            groupData.ChildList.Add(New LdapGroupInfo(CStr(oResult.Properties("distinguishedName")(0)), listChildrenGroup))
        ElseIf defaultProfile = "eDirectory" Then
            'Initial  variable containing parent list (this dynamic array will contain list of ALL parent)
            listParentGroup = New ArrayList()
            ' eDirectory groups get empty ancestor and child lists, so only direct mappings
            ' apply to their users. Any other profile adds no entries, and later binary
            ' searches simply miss.
            groupData.ParentList.Add(New LdapGroupInfo(resultPath(3), listParentGroup))
            'Initial  variable containing child list (this dynamic array will contain list of ALL children)
            listChildrenGroup = New ArrayList()
            groupData.ChildList.Add(New LdapGroupInfo(resultPath(3), listChildrenGroup))
        End If
    End Sub
#End Region


#Region "cache group and ldap user..."
    Private Sub CacheLdapHostInfo(ByVal mappedInfo As AmMappedInfo, _
                                    ByVal globalDataset As DataSet, _
                                    ByVal defaultProfile As String, _
                                    ByVal groupFilterString As String, _
                                    ByVal userFilterString As String, _
                                    ByVal ldapGroupComparer As GroupComparer, _
                                    ByVal groupResult As CacheGroupCollection, _
                                    ByVal hostObject As LdapHostInfo)


        'Cached the AccessGroupEntity and AccessGroup
        Using oRoot As New DirectoryEntry(hostObject.Address)
            oRoot.AuthenticationType = AuthenticationTypes.None
            oRoot.Username = hostObject.UserName
            oRoot.Password = hostObject.Password
            Using oSearcher As New DirectorySearcher(oRoot)
                ' Groups must be cached and sorted before users, because user processing
                ' binary-searches the group lists. Both calls share one searcher, so each
                ' resets its own filter and page size.
                CacheLdapGroupInfo(mappedInfo, defaultProfile, groupFilterString, ldapGroupComparer, groupResult, hostObject, oSearcher)
                CacheLdapUserInfo(mappedInfo, globalDataset, defaultProfile, userFilterString, ldapGroupComparer, groupResult, hostObject, oSearcher)
            End Using
        End Using


    End Sub

    Private Sub CacheLdapGroupInfo(ByVal mappedInfo As AmMappedInfo, ByVal defaultProfile As String, _
                                            ByVal groupFilterString As String, _
                                            ByVal ldapGroupComparer As GroupComparer, _
                                            ByVal groupData As CacheGroupCollection, _
                                            ByVal hostObject As LdapHostInfo, _
                                            ByVal oSearcher As DirectorySearcher)
        'Cache for Groups
        AmLog.DetailedLog("Caching groups")

        ' groupFilterString must be a filter body without outer parentheses. Example:
        ' objectClass=group becomes (objectClass=group).
        oSearcher.Filter = "(" & groupFilterString & ")"
        If (defaultProfile = "Active Directory") Then
            'preload 900 items which reduced time by 50% in loading (atleast above 2000 items)
            oSearcher.PageSize = 900
        End If

        Using ldapGroupsResults As SearchResultCollection = oSearcher.FindAll()
            For Each oResult As SearchResult In ldapGroupsResults
                CacheGroupResult(mappedInfo, defaultProfile, groupFilterString, groupData, hostObject, oResult)
            Next 'end of group loop
        End Using

        'sort
        groupData.ParentList.Sort(ldapGroupComparer)
        groupData.ChildList.Sort(ldapGroupComparer)

        ' Cleared because the same searcher is reused for the user search next.
        oSearcher.Filter = String.Empty
    End Sub

    Private Sub CacheLdapUserInfo(ByVal mappedInfo As AmMappedInfo, _
                                    ByVal globalDataset As DataSet, _
                                    ByVal defaultProfile As String, _
                                    ByVal userFilterString As String, _
                                    ByVal ldapGroupComparer As GroupComparer, _
                                    ByVal groupData As CacheGroupCollection, _
                                    ByVal hostObject As LdapHostInfo, _
                                    ByVal oSearcher As DirectorySearcher)
        Dim strUserPersonFilter = "objectCategory=person"
        ' The dictionary is per host, so an account found on two hosts gives two entries in
        ' UserList.
        Dim cachedUsers As Dictionary(Of String, CachedUserResult) = Nothing

        AmLog.DetailedLog("Caching users")
        'Cache for user
        oSearcher.Filter = "(&(" + strUserPersonFilter + ")(" + userFilterString + ")(" & mappedInfo.SAMAccountName & "=*))"

        If defaultProfile = "Active Directory" Then
            'preload 900 items which reduced time by 50% in loading (atleast above 2000 items)
            oSearcher.PageSize = 900
        End If

        'The same user account may appear more than once in the LDAP server, so the values of its groups are combined.
        cachedUsers = New Dictionary(Of String, CachedUserResult)

        Using ldapUserResults As SearchResultCollection = oSearcher.FindAll()
            Dim cacheStartTime As DateTime = DateTime.Now
            For Each oResult As SearchResult In ldapUserResults
                'Cache for user status
                Dim userResult As CachedUserResult = Nothing
                Dim useridentityString As String = Nothing
                If oResult.Properties(mappedInfo.SAMAccountName) IsNot Nothing AndAlso oResult.Properties(mappedInfo.SAMAccountName)(0) IsNot Nothing Then
                    ' Trimmed and lower-cased so repeated results for one account merge into a
                    ' single entry. GetUsersByGroup normalizes the same way so the two passes
                    ' share keys.
                    useridentityString = CStr(oResult.Properties(mappedInfo.SAMAccountName)(0)).Trim().ToLower()

                    ' An empty name cannot be a key, so the result is logged and skipped.
                    If String.IsNullOrEmpty(useridentityString) Then
                        LoggerManager(Of AccessManagerLogger).RecordMessage(Nothing, "User name is null.", "{530307F3-B287-4836-A758-7BBDBD4045E6}")
                        Continue For
                    End If

                    If Not cachedUsers.TryGetValue(useridentityString, userResult) Then
                        userResult = New CachedUserResult() With {.UserName = useridentityString}
                    End If

                    If oResult.Properties.Contains(mappedInfo.MemberOf) AndAlso oResult.Properties.Contains(mappedInfo.MemberOf) Then
                        For Each strGroup As String In oResult.Properties(mappedInfo.MemberOf)
                            'Check if userDN is member of particular usergroup in session
                            'the group should be mapped to the usergroup mapped to ElvaRia Object in the Access Manager

                            CacheUsersResult(mappedInfo, globalDataset, defaultProfile, userFilterString, ldapGroupComparer, groupData, hostObject, strGroup, userResult)

                            CheckPrimaryGroup(mappedInfo, globalDataset, defaultProfile, userFilterString, hostObject, strGroup, oResult, userResult)
                        Next
                    End If

                    ' Written back even when no group matched, so every found account is
                    ' cached with whatever PermissionValue CachedUserResult starts with.
                    cachedUsers(useridentityString) = userResult
                    Try
                        AmLog.DetailedLog(String.Format("Added cached user list, username:{0}, permission:{1}", userResult.UserName, userResult.PermissionValue))
                    Catch
                    End Try
                End If
            Next

            AmLog.DetailedLog("End caching of users - " & DateTime.Now.Subtract(cacheStartTime).TotalMilliseconds & " milliseconds")
            ' This counts search results, including skipped ones, not distinct users cached.
            AmLog.DetailedLog("Number of users cached : " & ldapUserResults.Count)
        End Using

        'cache same user accounts (e.g. GlobalIdentityNeeds)
        If defaultProfile = "Active Directory" Then
            ' For AD, each cached group's direct members are fetched and given that group's
            ' values. This also adds accounts the main user search did not return. Existing
            ' entries are merged by the same lower-cased key.
            For Each parentGroup As LdapGroupInfo In groupData.ParentList
                If parentGroup IsNot Nothing Then
                    Dim users As List(Of String) = GetUsersByGroup(parentGroup.GroupName, hostObject, mappedInfo)
                    If users IsNot Nothing Then
                        For Each user As String In users
                            Dim userResult As CachedUserResult = Nothing
                            If Not cachedUsers.TryGetValue(user, userResult) Then
                                userResult = New CachedUserResult() With {.UserName = user}
                            End If
                            CacheUsersResult(mappedInfo, globalDataset, defaultProfile, userFilterString, ldapGroupComparer, groupData, hostObject, parentGroup.GroupName, userResult)
                            cachedUsers(user) = userResult
                        Next
                    End If
                End If
            Next
        End If

        'append users
        groupData.UserList.AddRange(cachedUsers.Values)
    End Sub

    Private Function GetUsersByGroup(ByVal groupName As String, ByVal hostObject As LdapHostInfo, ByVal mappedInfo As AmMappedInfo) As List(Of String)
        Dim userList As List(Of String) = Nothing
        Dim strUsersPersonFilter = "objectCategory=person"
        Dim strUsersClassFilter = "objectClass=user"
        Const groupAttribName As String = "memberOf"
        Try
            Dim serverPort As String = GetLDAPHostPort(hostObject.Address)
            If String.IsNullOrEmpty(serverPort) Then
                Return userList
            End If

            ' Binding to the server root with no base DN searches from the server's default
            ' naming context.
            Using oRoot As New DirectoryEntry(serverPort)
                Using oSearcher As New DirectorySearcher(oRoot)
                    oRoot.AuthenticationType = AuthenticationTypes.None
                    oRoot.Username = hostObject.UserName
                    oRoot.Password = hostObject.Password
                    ' memberOf matches direct membership only. groupName is escaped for the
                    ' filter.
                    oSearcher.Filter = "(&(" + strUsersPersonFilter + ")(" + strUsersClassFilter + ")(" & mappedInfo.SAMAccountName & "=*)" & "(" & groupAttribName & "=" & AccessManagerForm.EscapeLdapFilterValue(groupName) & "))"
                    oSearcher.PageSize = 900
                    Using ldapUsersResults As SearchResultCollection = oSearcher.FindAll()
                        userList = New List(Of String)
                        For Each oResult As SearchResult In ldapUsersResults
                            ' The key is read from the attribute mappedInfo names, as in the
                            ' main user pass.
                            If oResult.Properties(mappedInfo.SAMAccountName) IsNot Nothing AndAlso oResult.Properties(mappedInfo.SAMAccountName)(0) IsNot Nothing Then
                                userList.Add(oResult.Properties(mappedInfo.SAMAccountName)(0).ToString().Trim().ToLower())
                            End If
                        Next
                    End Using

                End Using
            End Using
        Catch ex As Exception
            LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{05457E60-4E52-42B5-B6C6-C1302DDB23CE}")
        End Try

        Return userList
    End Function

    Private Function GetLDAPHostPort(ByVal ldapUrl As String) As String
        Dim innerResult As String = Nothing
        Try
            Dim startindex As Integer = ldapUrl.IndexOf("/", 7)
            If startindex < 0 Then
                innerResult = ldapUrl
            ElseIf startindex = 7 Then
                innerResult = ldapUrl
            Else
                innerResult = ldapUrl.Substring(0, startindex)
            End If
        Catch ex As Exception
            LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{D0B02044-83AC-44CC-A2AA-F028FE8018C7}")
        End Try
        Return innerResult
    End Function

#End Region

#Region "these function used to cache parents and children of a group"
    ''' <summary>
    ''' Recursively collects every group that lists dn as a member, accumulating into al. Each
    ''' group is added before its own parents are searched, and the Contains check stops cycles.
    ''' An error at any depth returns Nothing, and assigning that back to al makes the caller's
    ''' next Contains throw. So the whole top-level result becomes Nothing.
    ''' </summary>
    Private Function GetParentList(ByVal dn As String, ByVal al As ArrayList, ByVal ldapAddress As String, ByVal username As String, ByVal password As String, ByVal IgnoreList As String) As ArrayList
        'This function based on recursive function
        'It keep looking the parent of dn passed in.
        'By looking the parent , I mean.. a group that has the member attribute = dn

        'Check whether the dn passed in contains any ignorables
        If IsInExcludeList(dn, IgnoreList) Then
            ' An excluded DN stops the walk upward from that DN. The caller has already added
            ' it to the list, so it still appears there.
            Return al
        End If

        Try
            Using oRoot As New DirectoryEntry(ldapAddress)
                Using oSearcher As New DirectorySearcher(oRoot)
                    oRoot.AuthenticationType = AuthenticationTypes.None
                    oRoot.Username = username
                    oRoot.Password = password

                    'Filter for find groups containing the user
                    oSearcher.Filter = "(member=" + AccessManagerForm.EscapeLdapFilterValue(dn) + ")"
                    oSearcher.PageSize = 900
                    ' Only the DN is needed to recurse, so loading just that attribute keeps
                    ' each query small.
                    oSearcher.PropertiesToLoad.Add("distinguishedName")
                    oSearcher.CacheResults = True

                    Using ldapUsersResults As SearchResultCollection = oSearcher.FindAll()
                        For Each oResult As SearchResult In ldapUsersResults
                            'If the group already exists in the ArrayList
                            'Do not add it (prevent forever recursive)
                            If Not al.Contains(oResult.Properties("distinguishedName")(0)) Then
                                al.Add(oResult.Properties("distinguishedName")(0))
                                ' The returned list replaces al. On error it is Nothing.
                                al = GetParentList(CStr(oResult.Properties("distinguishedName")(0)), al, ldapAddress, username, password, IgnoreList)
                            End If
                        Next
                    End Using
                    Return al
                End Using
            End Using


        Catch ex As Exception
            LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{F2FC8881-6B2A-48A8-809D-BC62BD136076}")
            ' Nothing tells the caller the walk failed, not that there are no parents.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recursively collects every member of dn that is itself a group, with the same
    ''' accumulate, cycle and Nothing-on-error rules as GetParentList. Each member costs one
    ''' IsGroup query.
    ''' </summary>
    Private Function GetChildrenList(ByVal dn As String, ByVal al As ArrayList, ByVal LdapAddress As String, ByVal Username As String, ByVal Password As String, ByVal IgnoreList As String, ByVal mappedInfo As AmMappedInfo, ByVal groupFilterString As String) As ArrayList
        'This function based on recursive function
        'It keep looking the children of dn passed in.
        'By looking the children , I mean.. a group's member(s)

        'Check whether the dn passed in contains any ignorables
        If IsInExcludeList(dn, IgnoreList) Then
            Return al
        End If

        Try
            Using oRoot As New DirectoryEntry(LdapAddress)
                Using oSearcher As New DirectorySearcher(oRoot)


                    'Load the necessary property
                    oSearcher.PropertiesToLoad.Add(mappedInfo.Member)
                    oSearcher.CacheResults = True

                    oRoot.AuthenticationType = AuthenticationTypes.None
                    oRoot.Username = Username
                    oRoot.Password = Password

                    'Filter for find the particular group
                    oSearcher.Filter = "(&(" + groupFilterString + ")(distinguishedName=" + AccessManagerForm.EscapeLdapFilterValue(dn) + "))"

                    'Retrieve the member(s) of the current group
                    Using ldapUsersResults As SearchResultCollection = oSearcher.FindAll()
                        For Each oResult As SearchResult In ldapUsersResults
                            If oResult.Properties.Contains(mappedInfo.Member) Then
                                For Each GroupObj As Object In oResult.Properties(mappedInfo.Member)

                                    'Check whether the member(s) is group 
                                    If IsGroup(CStr(GroupObj), LdapAddress, Username, Password, groupFilterString) AndAlso Not al.Contains(GroupObj.ToString()) Then
                                        'Member(s) is group
                                        'Add the group to ArrayList and advance to the next child recursive function
                                        al.Add(GroupObj.ToString())
                                        al = GetChildrenList(GroupObj.ToString(), al, LdapAddress, Username, Password, IgnoreList, mappedInfo, groupFilterString)
                                    End If
                                Next
                            End If
                        Next
                        Return al
                    End Using
                End Using
            End Using
        Catch ex As Exception
            LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{48081039-0705-4D0C-A354-27106F3D56C1}")
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' Case-sensitive substring match against each comma-separated entry. Example: "CN=Temp"
    ''' also excludes "CN=Temporary". Empty entries from ",," or a trailing comma are ignored.
    ''' IgnoreList must not be Nothing.
    ''' </summary>
    Private Function IsInExcludeList(ByVal dn As String, ByVal IgnoreList As String) As Boolean
        'Check through every groups in the exclude list
        For Each ignorableItem As String In IgnoreList.Split(","c)
            If dn.Contains(ignorableItem) And ignorableItem.Length > 0 Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' True when exactly this DN also matches the group filter. Any error returns False.
    ''' </summary>
    Private Function IsGroup(ByVal dn As String, ByVal ldapAddress As String, ByVal username As String, ByVal password As String, ByVal groupFilterString As String) As Boolean
        Try
            Using oRoot As New DirectoryEntry(ldapAddress)
                Using oSearcher As New DirectorySearcher(oRoot)
                    oRoot.AuthenticationType = AuthenticationTypes.None
                    oRoot.Username = username
                    oRoot.Password = password

                    'Search for object that matches the group filter and dn 
                    oSearcher.Filter = "(&(" + groupFilterString + ")(distinguishedName=" + AccessManagerForm.EscapeLdapFilterValue(dn) + "))"

                    'PropertyNamesOnly - returns faster search result iff true
                    'We do not need to retrieve any property here.
                    oSearcher.PropertyNamesOnly = True

                    Using ldapGroupsResults As SearchResultCollection = oSearcher.FindAll()
                        'If there is any result returned, the object is a group
                        If ldapGroupsResults.Count > 0 Then
                            Return True
                        End If
                    End Using
                End Using
            End Using
            Return False
        Catch ex As Exception
            LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{143769F6-506A-41AD-949B-BFD324CC2CA8}")
            ' A failed query treats the object as a non-group.
            Return False
        End Try
    End Function
#End Region

#Region "Special function for openLdap and Active Directory"


    ''' <summary>
    ''' Writes each byte as two uppercase hex digits with no separator, the form the
    ''' &lt;SID=...&gt; binding path takes. Example: bytes {1, 5, 255} give "0105FF". Throws if
    ''' bytes is Nothing.
    ''' </summary>
    Private Function BuildOctetString(ByVal bytes() As Byte) As String
        Dim outSID As New StringBuilder()
        For i As Integer = 0 To bytes.Length - 1
            outSID.Append(bytes(i).ToString("X2"))
        Next
        Return outSID.ToString()
    End Function

    ''' <summary>
    ''' Builds the primary group's SID from the user's SID. A domain SID ends in a 4-byte
    ''' relative ID, so the last 4 bytes of the user SID are overwritten with primaryGroupID.
    ''' BitConverter uses machine byte order, which is little-endian on Windows and matches the
    ''' SID layout. Example: primaryGroupID 513 gives bytes 01 02 00 00. The array passed in is
    ''' changed in place and the same array is returned. A Nothing userSid throws here.
    ''' </summary>
    Private Function CreatePrimaryGroupSID(ByVal userSid() As Byte, ByVal primaryGroupID As Integer) As Byte()
        ' Convert PrimaryGroupId to bytes (32-bits)
        Dim groupSid() As Byte = BitConverter.GetBytes(primaryGroupID)

        ' Replace the final RID of the Domain SID to 
        ' to be the user's primary group instead
        For i As Integer = 0 To groupSid.Length - 1
            userSid.SetValue(groupSid(i), userSid.Length - (groupSid.Length - i))
        Next

        Return userSid
    End Function

#End Region

End Class
