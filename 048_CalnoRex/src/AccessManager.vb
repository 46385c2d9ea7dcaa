' Keeps permission bit masks in a PermissionValue column on category, video and child-content
' tables, and answers per-user checks from an in-memory cache built from LDAP groups.
' InitialiseProfiles picks the LDAP profile, its filters and its mapped attribute names, and it
' must run before RefreshDataset or CacheAllGroups. The check methods read cachedGroupData, so
' they return only False or 0 until one of those refreshes succeeds. Caching walks each configured
' host's groups and their ancestors and descendants, then ORs each user's access group bits into
' one integer stored under the lowercased account name. The propagation methods read child rows
' from globalDataset, filled by RefreshDatasetConnectionless, and write a value down through
' categories, videos, chapters and resources on the connection the caller passed in and still
' owns.
Option Explicit On

Imports System.Data.OleDb
Imports System.DirectoryServices
Imports System.Text
Imports System.Threading
Imports ElvaRiaPackageUtil

''' <summary>
''' This is the application level or low level access management utility
''' Class which has to be instatiated in the first place and has the essential methods for 
''' 1. Propagating access permissions down the hierarchy both in terms tables and fields
''' 2. Checking if given user has access to current object or not
''' 3. Caching user groups and authenticating against the cache
''' 4. Pushing permissions to the database
''' </summary>
''' <remarks></remarks>
Public Class AccessManager
    Implements IDisposable

    ''' <summary>
    ''' Set once by Dispose(Boolean), so a second Dispose call does nothing.
    ''' </summary>
    Private disposed As Boolean = False

    ''' <summary>
    ''' Connection supplied by the caller; every query and update in this class runs on it, and the
    ''' OleDbCommand updates need it open. Dispose drops the reference without closing it, so
    ''' ownership stays with the caller.
    ''' </summary>
    Private dbConn As OleDbConnection

    ''' <summary>
    ''' LDAP filter fragment for groups, read by InitialiseProfiles from the profile mapping file.
    ''' Every use wraps it in one more pair of parentheses, so with objectClass=group the plain
    ''' group search filter becomes (objectClass=group).
    ''' </summary>
    Private groupFilterString As String
    ''' <summary>
    ''' User filter fragment from the same mapping row; CacheAllGroups combines it with a presence
    ''' test on the mapped account-name attribute.
    ''' </summary>
    Private userFilterString As String
    ''' <summary>
    ''' Profile name from the registry, or the Active Directory default when that value is empty. In
    ''' CacheAllGroups only the Active Directory profile pages results, walks parent and child
    ''' groups and resolves primary groups.
    ''' </summary>
    Private defaultProfile As String
    ''' <summary>
    ''' Holds the tables the refresh methods load; the caching pass and the propagation methods
    ''' query its rows with DataTable.Select. RefreshDataset replaces it and Dispose sets it to
    ''' Nothing.
    ''' </summary>
    Private globalDataset As New DataSet
    ''' <summary>
    ''' Only RefreshDataset fills this, with the RatingPermissions table; until then
    ''' DoesUserHaveRatingsPermission hits a null reference and returns False.
    ''' </summary>
    Private ratingPermissionDataset As DataSet
    ''' <summary>
    ''' Orders cached group entries. The same instance must sort and search ParentList and
    ''' ChildList, because BinarySearch only gives valid results on a list sorted by the comparer it
    ''' is handed.
    ''' </summary>
    Private ldapGroupComparer As New GroupComparer
    ''' <summary>
    ''' Orders the cached user list for the same reason; used by the sort in CacheAllGroups and by
    ''' the lookups in DoesUserHavePermission and GetUserPermission.
    ''' </summary>
    Private ldapuserComparer As New UserComparer

    ''' <summary>
    ''' Result of the last successful caching: group ancestry, group descendants and one permission
    ''' value per user. It is Nothing before the first refresh and after Dispose, and the lookup
    ''' methods then return False or 0.
    ''' </summary>
    Private cachedGroupData As CacheGroupCollection

    ''' <summary>
    ''' We need to read from the current access management mapping constants
    ''' before performing any caching activities
    ''' </summary>
    ''' <remarks></remarks>
    Private mappedInfo As New AmMappedInfo

#Region "Disposal Code"

    ''' <summary>
    ''' Implement IDisposable.
    ''' </summary>
    ''' <remarks>
    ''' Do not make this method virtual.
    ''' A derived class should not be able to override this method.
    ''' </remarks>
    Public Overloads Sub Dispose() _
        Implements IDisposable.Dispose
        Dispose(True)
        ' This object will be cleaned up by the Dispose method.
        ' Therefore, you should call GC.SupressFinalize to
        ' take this object off the finalization queue 
        ' and prevent finalization code for this object
        ' from executing a second time.
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Dispose(bool disposing) executes in two distinct scenarios.
    ''' If disposing equals true, the method has been called directly
    ''' or indirectly by a user's code. Managed and unmanaged resources
    ''' can be disposed.
    ''' If disposing equals false, the method has been called by the 
    ''' runtime from inside the finalizer and you should not reference 
    ''' other objects. Only unmanaged resources can be disposed.
    ''' </summary>
    ''' <param name="disposing">ignored</param>
    ''' <remarks></remarks>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        ' Check to see if Dispose has already been called.
        If Not Me.disposed Then
            ' Only the reference is dropped; the connection is neither closed nor disposed here,
            ' since it belongs to the caller.
            dbConn = Nothing
            ' Clears and disposes both datasets and the group cache, each step independent of the
            ' others.
            DisposeCachedData()
            Me.disposed = True
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Constuctor: needs a database connection as the parameter
    ''' </summary>
    ''' <param name="cn"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal cn As OleDbConnection)
        ' No LDAP or database work happens here; InitialiseProfiles and a refresh must run before
        ' permission checks return anything but False or 0.
        dbConn = cn
    End Sub

    ''' <summary>
    ''' We need to initialise the user filter strings everytime there is a change in 
    ''' profiles. This wouldn't be much of an overhead on machine performance. 
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub InitialiseProfiles()
        ' The registry key is opened read-only. If the key is absent, OpenSubKey returns Nothing
        ' and GetValue throws, which is logged and rethrown like any other failure here.
        Try

            Using regKeyLibrary As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\ElvaRia\ElvaRia Library", False)
                defaultProfile = regKeyLibrary.GetValue("LDAP_Profile")
            End Using
            ' An empty or missing LDAP_Profile value falls back to the Active Directory profile,
            ' so the later string compares always have a value.
            If String.IsNullOrEmpty(defaultProfile) Then
                ' Temporary
                defaultProfile = "Active Directory"
            End If
        Catch ex As Exception
            Log.LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{41DA36B6-5986-424D-9E0A-25477A6D932E}")
            Throw ex
        End Try
        Try
            Using profilesDataset As New DataSet("Mappings")
                ' The mapping file is read into a fresh dataset on every call, so edits to it take
                ' effect on the next refresh.
                profilesDataset.ReadXml(CvLibraryServerInfo.ProfileConfigurationFilePath)
                ' mappedInfo is reset before the scan. If no row matches the profile, the
                ' attribute names stay empty while the two filter strings keep whatever an earlier
                ' call set.
                mappedInfo = New AmMappedInfo
                If profilesDataset.Tables.Contains("Mapping") Then
                    Dim mappingTable As DataTable = profilesDataset.Tables("Mapping")
                    Dim mapRow As DataRow
                    For Each mapRow In mappingTable.Rows
                        ' Each matching row overwrites the values before it, so with duplicate
                        ' profile names the last row in the file wins.
                        If mapRow("ProfileName") = defaultProfile Then
                            groupFilterString = mapRow("Mapped_groupFilter")
                            userFilterString = mapRow("Mapped_userFilter")
                            'Version 3.2.20 onwards: desc attribute is removed
                            mappedInfo.Member = mapRow("Mapped_member")
                            mappedInfo.MemberOf = mapRow("Mapped_memberOf")
                            mappedInfo.Cn = mapRow("Mapped_cn")
                            mappedInfo.SAMAccountName = mapRow("Mapped_SAMAccountName")
                        End If
                    Next
                End If

            End Using
        Catch ex As Exception
            Log.LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{BA23C340-5250-4246-B55F-8DE980916135}")
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Propgates the parent's access permission to the immediate child
    ''' </summary>
    ''' <param name="parentTableName">Name of the parent table</param>
    ''' <param name="parentID">ID of the parent record</param>
    ''' <param name="childTableName">Name of the child table</param>
    ''' <param name="childID">ID of the child record</param>
    ''' <returns>true - success false - failure</returns>
    ''' <remarks></remarks>
    Public Function PropagatePermission(ByVal parentTableName As String, ByVal parentID As Integer, ByVal childTableName As String, ByVal childID As Integer) As Boolean
        Try
            ' The parent's PermissionValue is read first. A negative value stops the copy and
            ' returns False, while zero is copied like any other value. Table names and IDs are
            ' formatted straight into the SQL text.
            Dim parentAccessValue As Integer = DatabaseUtil.ExecuteScalar(Of Integer)(String.Format("SELECT PermissionValue FROM {0} WHERE ID={1};", parentTableName, parentID), dbConn)
            If parentAccessValue < 0 Then
                Return False
            End If
            ' Only the one child row whose ID matches is updated; nothing below that child
            ' changes.
            DatabaseUtil.ExecuteNonQuery(String.Format("UPDATE {0} SET PermissionValue={1} WHERE ID={2};", childTableName, parentAccessValue, childID), dbConn)
            Return True
        Catch ex As Exception
            ' Any database failure, such as a missing table or column, is swallowed and reported
            ' as False without logging.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Gets the parent list for a given DistinguishedName
    ''' </summary>
    ''' <param name="dn">DN of the group</param>
    ''' <param name="al">List of parent groups that have to be populated and returned</param>
    ''' <returns>List of parent groups</returns>
    ''' <remarks></remarks>
    Public Function GetParentList(ByVal dn As String, ByVal al As ArrayList, ByVal ldapAddress As String, ByVal username As String, ByVal password As String, ByVal IgnoreList As String) As ArrayList
        ' An excluded DN returns the list unchanged, so the walk stops there. The excluded DN
        ' itself may already be in the list, because the caller adds a DN before recursing into
        ' it.
        If IsInExcludeList(dn, IgnoreList) Then Return al

        Dim results As SearchResultCollection = Nothing
        Dim sr As SearchResult = Nothing
        Dim de As DirectoryEntry = Nothing
        Dim ds As DirectorySearcher = Nothing

        Try
            de = New DirectoryEntry(ldapAddress)

            ds = New DirectorySearcher(de)

            ' With AuthenticationTypes.None the supplied user name and password are sent as a
            ' simple bind.
            de.AuthenticationType = AuthenticationTypes.None
            de.Username = username
            de.Password = password

            ' Find all the Groups that have this guy our the Member
            ds.Filter = "(member=" + AccessManagerForm.EscapeLdapFilterValue(dn) + ")"
            ' A nonzero page size makes FindAll page past the server's result limit and return
            ' every matching group.
            ds.PageSize = 900
            ds.PropertiesToLoad.Add("distinguishedName")
            ds.CacheResults = True
            results = ds.FindAll

            For Each sr In results
                ' The Contains check keeps each ancestor once and ends the recursion when
                ' membership loops back, for example A inside B and B inside A.
                If Not al.Contains(sr.Properties("distinguishedName")(0)) Then
                    al.Add(sr.Properties("distinguishedName")(0))
                    ' The same ArrayList travels through every level, so ancestors found deeper
                    ' are seen by later siblings and not searched twice. Example: if groups X and
                    ' Y both hold dn and Y is also a member of X, X is added and walked first,
                    ' then Y, whose search finds X already listed.
                    al = GetParentList(sr.Properties("distinguishedName")(0), al, ldapAddress, username, password, IgnoreList)
                End If
            Next
            Return al
        Catch ex As Exception
            Log.LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{594B6916-46EE-423F-A0F8-11BE66D01259}")
            ' A failure returns Nothing. A nested call's Nothing replaces al in its caller, whose
            ' next Contains then throws and also returns Nothing, so an error at any depth reaches
            ' the outermost caller as Nothing.
            Return Nothing
        Finally
            ' Each release is wrapped separately so one failing Dispose does not skip the others.
            If results IsNot Nothing Then
                Try
                    results.Dispose()
                Catch ex As Exception
                End Try
                results = Nothing
            End If
            If de IsNot Nothing Then
                Try
                    de.Dispose()
                Catch ex As Exception
                End Try
                de = Nothing
            End If
            If ds IsNot Nothing Then
                Try
                    ds.Dispose()
                Catch ex As Exception
                End Try
                ds = Nothing
            End If
            sr = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Collects every group nested below dn, at any depth, into al, leaving user members out. It
    ''' reads the group's member attribute, named by the profile mapping, checks each member with
    ''' IsGroup at the cost of one LDAP search per member, and recurses into each new group.
    ''' Failures return Nothing the same way GetParentList does.
    ''' </summary>
    Public Function GetChildrenList(ByVal dn As String, ByVal al As ArrayList, ByVal LdapAddress As String, ByVal Username As String, ByVal Password As String, ByVal IgnoreList As String) As ArrayList
        If IsInExcludeList(dn, IgnoreList) Then Return al

        Dim dirEntry As DirectoryEntry = Nothing
        Dim dirSearch As DirectorySearcher = Nothing
        Dim results As SearchResultCollection = Nothing
        Dim sr As SearchResult = Nothing

        Try
            dirEntry = New DirectoryEntry(LdapAddress)
            dirSearch = New DirectorySearcher(dirEntry)
            dirSearch.PropertiesToLoad.Add(mappedInfo.Member)
            dirSearch.CacheResults = True
            dirEntry.AuthenticationType = AuthenticationTypes.None
            dirEntry.Username = Username
            dirEntry.Password = Password

            ' Pairing the group filter with an exact distinguishedName match returns at most the
            ' one entry for dn, and nothing when dn does not pass the profile's group filter.
            dirSearch.Filter = "(&(" + groupFilterString + ")(distinguishedName=" + AccessManagerForm.EscapeLdapFilterValue(dn) + "))"
            results = dirSearch.FindAll()
            For Each sr In results
                ' A group with no members lacks the attribute, so this test skips it and leaves al
                ' unchanged.
                If sr.Properties.Contains(mappedInfo.Member) Then
                    For Each a In sr.Properties(mappedInfo.Member)
                        If Me.IsGroup(a, LdapAddress, Username, Password) Then
                            ' Group and not user
                            If Not al.Contains(a.ToString) Then
                                al.Add(a.ToString)
                                al = GetChildrenList(a.ToString, al, LdapAddress, Username, Password, IgnoreList)
                            End If
                        End If
                    Next
                End If
            Next
            Return al
        Catch ex As Exception
            Log.LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{316AC876-E944-4C19-9A23-3E6FBD476D50}")
            Return Nothing
        Finally
            If results IsNot Nothing Then
                Try
                    results.Dispose()
                Catch ex As Exception
                End Try
                results = Nothing
            End If
            If dirEntry IsNot Nothing Then
                Try
                    dirEntry.Dispose()
                Catch ex As Exception
                End Try
                dirEntry = Nothing
            End If
            If dirSearch IsNot Nothing Then
                Try
                    dirSearch.Dispose()
                Catch ex As Exception
                End Try
                dirSearch = Nothing
            End If
            sr = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Case-sensitive substring test of dn against each comma-separated entry; empty entries, such
    ''' as from a doubled comma, are skipped by the length check. Example: with IgnoreList
    ''' "OU=Old,,CN=Temp", a DN containing "OU=Old" returns True. With no match the function ends
    ''' without a Return and yields False. IgnoreList must not be Nothing, since Split is called on
    ''' it.
    ''' </summary>
    Private Function IsInExcludeList(ByVal dn As String, ByVal IgnoreList As String) As Boolean
        Dim IgnoreArray As String() = IgnoreList.Split(","c)
        For Each a As String In IgnoreArray
            If dn.Contains(a) And a.Length > 0 Then
                Return True
            End If
        Next
    End Function

    ''' <summary>
    ''' Basic function to find if a given LDAP object is a group based on the profile
    ''' settings. 
    ''' Tries to get the object using the DN as the interim filter for the actual 
    ''' group properties filter. If the entity exists, returns true else false. 
    ''' </summary>
    ''' <param name="dn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function IsGroup(ByVal dn As String, ByVal ldapAddress As String, ByVal username As String, ByVal password As String) As Boolean
        Dim dirEntry As DirectoryEntry = Nothing
        Dim dirSearch As DirectorySearcher = Nothing
        Dim results As SearchResultCollection = Nothing
        Try
            dirEntry = New DirectoryEntry(ldapAddress)
            dirSearch = New DirectorySearcher(dirEntry)
            dirEntry.AuthenticationType = AuthenticationTypes.None
            dirEntry.Username = username
            dirEntry.Password = password
            dirSearch.Filter = "(&(" + groupFilterString + ")(distinguishedName=" + AccessManagerForm.EscapeLdapFilterValue(dn) + "))"
            ' Only whether a match exists matters, so attribute values are not requested.
            dirSearch.PropertyNamesOnly = True
            results = dirSearch.FindAll
            ' The Return inside Try still runs the Finally block, so the search objects are
            ' released on the True path too.
            If results.Count > 0 Then
                Return True
            End If
        Catch ex As Exception
            ' Errors are logged and end in the False below, so when the server cannot be reached
            ' every member is treated as a user and skipped.
            Log.LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{1F66BF4D-01E4-4D6B-9E39-FD203691D7F9}")
        Finally
            If results IsNot Nothing Then
                Try
                    results.Dispose()
                Catch ex As Exception
                End Try
                results = Nothing
            End If
            If dirEntry IsNot Nothing Then
                Try
                    dirEntry.Dispose()
                Catch ex As Exception
                End Try
                dirEntry = Nothing
            End If
            If dirSearch IsNot Nothing Then
                Try
                    dirSearch.Dispose()
                Catch ex As Exception
                End Try
                dirSearch = Nothing
            End If
        End Try
        Return False
    End Function

    ''' <summary>
    ''' This runs on a thread pool thread, and its errors are only logged. Its result reaches
    ''' IsConnected through adState.Connected, set before adState.Signaller.
    ''' </summary>
    Private Sub AttemptConnection(ByVal state As Object)
        Dim dirEntry As DirectoryEntry = Nothing
        Dim dirSearch As DirectorySearcher = Nothing
        Dim adState As ADConnectionState = DirectCast(state, ADConnectionState)

        Try
            dirEntry = New DirectoryEntry(adState.LdapAddress)
            dirSearch = New DirectorySearcher(dirEntry)
            ' A configured user name selects a simple bind with those credentials; without one, no
            ' explicit credentials are set and FastBind skips the object class lookup on bind.
            If Not String.IsNullOrEmpty(adState.UserName) Then
                dirEntry.AuthenticationType = AuthenticationTypes.None
                dirEntry.Username = adState.UserName
                dirEntry.Password = adState.Password
            Else
                dirEntry.AuthenticationType = AuthenticationTypes.FastBind
            End If

            dirSearch.SearchScope = SearchScope.Subtree

            ' FindOne forces the bind and a round trip; constructing the DirectoryEntry alone does
            ' not contact the server.
            dirSearch.FindOne()
            ' Any exception before this line skips it, leaving Connected unset, which IsConnected
            ' treats as a failed host.
            adState.Connected = True
        Catch ex As Exception
            Log.LoggerManager(Of AccessManagerLogger).RecordMessage(ex, String.Format("Username: {0}; Server Address: {1}; sAMAccoutName: {2}", adState.UserName, adState.LdapAddress, mappedInfo.SAMAccountName), "{65AF8F68-585E-40F1-B094-14544ED7977D}")
        Finally
            If dirEntry IsNot Nothing Then
                Try
                    dirEntry.Dispose()
                Catch ex As Exception
                End Try
                dirEntry = Nothing
            End If
            If dirSearch IsNot Nothing Then
                Try
                    dirSearch.Dispose()
                Catch ex As Exception
                End Try
                dirSearch = Nothing
            End If
            ' Set is guarded because IsConnected may already have timed out and left its Using
            ' block, disposing the event; Set on a disposed handle throws, and that is ignored
            ' here.
            Try
                If adState IsNot Nothing AndAlso adState.Signaller IsNot Nothing Then
                    adState.Signaller.Set()
                End If

            Catch ex As Exception
            End Try
        End Try
    End Sub

    Public Function IsConnected() As Boolean
        ' The host list is read on each call; an exception while reading it is not caught and
        ' leaves this method.
        Dim ldapList As List(Of LdapHostInfo) = AccessManagerConfigurationManager.ReadLDAPHostsListFromXML()
        For Each ldapHost In ldapList
            ' An exception while queuing or waiting is swallowed and the loop moves on, so such a
            ' host counts as neither success nor failure.
            Try
                Using timeOutHandle As New AutoResetEvent(False)
                    Dim adState As New ADConnectionState With {.LdapAddress = ldapHost.Address, .UserName = ldapHost.UserName, .Password = ldapHost.Password, .Signaller = timeOutHandle}
                    ' The attempt runs on a pool thread so a hung bind can be abandoned after the
                    ' wait instead of blocking this caller.
                    ThreadPool.QueueUserWorkItem(AddressOf AttemptConnection, adState)
                    ' Each host gets 10 seconds, and the first host that does not finish in
                    ' time, or whose bind or search failed, returns False. The worker signals
                    ' from its Finally even when the bind fails, so Connected tells the two
                    ' apart. An empty host list returns True.
                    If Not timeOutHandle.WaitOne(10000) OrElse Not adState.Connected Then
                        Return False
                    End If
                End Using
            Catch
            End Try
        Next
        ' Reached when no host timed out or failed.
        Return True
    End Function

    ''' <summary>
    ''' This method loads the required tables into datasets and initates the process
    ''' of caching the groups from the LDAP server
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RefreshDataset()
        Try
            ' Profiles are reloaded first because caching needs the current filters and mapped
            ' attribute names.
            InitialiseProfiles()

            ' Old datasets and cache are released before new ones are built. If a later step
            ' throws, cachedGroupData stays Nothing and every permission check returns False until
            ' a refresh succeeds.
            DisposeCachedData()
            globalDataset = New DataSet
            ratingPermissionDataset = New DataSet

            Dim strQuery As String = Nothing
            strQuery = "SELECT * From CV_AccessGroupEntity"
            ' AccessGroupEntity and AccessGroup are joined in CacheAllGroups as DNIdentifier to
            ' AccessGroupID, then ID to AccessValue; both are loaded before the cache manager
            ' receives globalDataset.
            DatabaseUtil.FillData("AccessGroupEntity", strQuery, globalDataset, dbConn)

            strQuery = "SELECT * FROM CV_AccessGroup"
            DatabaseUtil.FillData("AccessGroup", strQuery, globalDataset, dbConn)

            strQuery = "SELECT * FROM CV_Categories"
            DatabaseUtil.FillData("Categories", strQuery, globalDataset, dbConn)

            Using cacheManager As New DataCacheManager
                ' The group and user cache is built by DataCacheManager from the profile settings
                ' and the dataset loaded above, with the same comparers the lookups use later.
                cachedGroupData = cacheManager.GetCacheGroupData(mappedInfo, globalDataset, defaultProfile, groupFilterString,
                                                                 userFilterString, ldapGroupComparer, ldapuserComparer)
            End Using

            ' Rating titles and their permission bits go to a separate dataset, read only by
            ' DoesUserHaveRatingsPermission.
            strQuery = "SELECT * From CV_AccessRatings"
            DatabaseUtil.FillData("RatingPermissions", strQuery, ratingPermissionDataset, dbConn)
        Catch ex As Exception
            Log.LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{CD2D8A6B-9C58-498C-BA07-692206D430A6}")
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Refresh the global dataset from the table query without requiring a LDAP connection
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RefreshDatasetConnectionless()
        Try
            ' Clear empties the rows of every table but keeps the tables, so each name reloaded
            ' below refills its table. globalDataset is Nothing after Dispose, and this call then
            ' throws.
            globalDataset.Clear()
            Dim strQuery As String = Nothing
            strQuery = "SELECT * From CV_AccessGroupEntity"
            DatabaseUtil.FillData("AccessGroupEntity", strQuery, globalDataset, dbConn)

            strQuery = "SELECT * FROM CV_AccessGroup"
            DatabaseUtil.FillData("AccessGroup", strQuery, globalDataset, dbConn)

            ' Unlike RefreshDataset, this loads the content tables the propagation methods read,
            ' sorted for display, and leaves the LDAP cache and ratingPermissionDataset alone.
            strQuery = "SELECT * FROM CV_Categories ORDER BY CategoryTitle"
            DatabaseUtil.FillData("Categories", strQuery, globalDataset, dbConn)

            strQuery = "SELECT * FROM CV_Videos ORDER BY VideoTitle"
            DatabaseUtil.FillData("Videos", strQuery, globalDataset, dbConn)

            strQuery = "SELECT * FROM CV_VideoChapters ORDER BY ChapterNumber"
            DatabaseUtil.FillData("VideoChapters", strQuery, globalDataset, dbConn)

            strQuery = "SELECT * FROM CV_AudioChapters ORDER BY ChapterNumber"
            DatabaseUtil.FillData("AudioChapters", strQuery, globalDataset, dbConn)

            strQuery = "SELECT * FROM CV_LearningObjectFiles"
            DatabaseUtil.FillData("LearningObjectFiles", strQuery, globalDataset, dbConn)

            strQuery = "SELECT * FROM CV_ImageFiles ORDER BY ImageNumber"
            DatabaseUtil.FillData("ImageFiles", strQuery, globalDataset, dbConn)

            strQuery = "SELECT * FROM CV_PodcastEpisodes"
            DatabaseUtil.FillData("PodcastEpisodes", strQuery, globalDataset, dbConn)

            strQuery = "SELECT * FROM CV_Resources"
            DatabaseUtil.FillData("Resources", strQuery, globalDataset, dbConn)

            strQuery = "SELECT * FROM CV_Lessons ORDER BY Name"
            DatabaseUtil.FillData("Lessons", strQuery, globalDataset, dbConn)

            strQuery = "SELECT * FROM CV_LessonCategories ORDER BY CategoryTitle"
            DatabaseUtil.FillData("LessonCategories", strQuery, globalDataset, dbConn)

            strQuery = "SELECT * FROM CV_AccessRatings"
            ' Ratings land in globalDataset here under the name Ratings; the rating check reads
            ' the separate RatingPermissions table filled by RefreshDataset.
            DatabaseUtil.FillData("Ratings", strQuery, globalDataset, dbConn)
        Catch ex As Exception
            ' Errors are rethrown without logging, unlike the overload below.
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Reloads only categories and the videos whose category is a direct child of sourceCategoryId.
    ''' Any other table loaded earlier stays in the dataset but is empty after Clear. Errors are
    ''' logged and not rethrown, so a failure leaves a partly filled dataset.
    ''' </summary>
    Public Sub RefreshDatasetConnectionless(ByVal sourceCategoryId As Integer)
        Dim strQuery As String = Nothing
        Try
            globalDataset.Clear()

            strQuery = "SELECT * FROM CV_Categories ORDER BY CategoryTitle"
            DatabaseUtil.FillData("Categories", strQuery, globalDataset, dbConn)

            ' Only the four columns PropagatePermissionsFromCategoryToVideos reads are fetched.
            ' Example: with sourceCategoryId 7, videos in categories whose ParentID is 7 are
            ' loaded, but videos filed directly in category 7 are not.
            strQuery = String.Format("SELECT CV_Videos.ID, CV_Videos.CategoryID, CV_Videos.PermissionValue, CV_Videos.ObjectTypeID FROM CV_Videos, " & _
                                     "CV_Categories WHERE CV_Videos.CategoryID=CV_Categories.ID AND CV_Categories.ParentID ={0}", sourceCategoryId)
            DatabaseUtil.FillData("Videos", strQuery, globalDataset, dbConn)
        Catch ex As Exception
            Log.LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{7723DCEB-01C5-407C-8E68-1837BC1EE111}")
        End Try
    End Sub

    ''' <summary>
    ''' Caches the entire set of groups obtained from LDAP in memory using dynamic array,
    ''' along with the list of parent groups
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CacheAllGroups()
        Dim dirEntry As DirectoryEntry = Nothing
        Dim dirSearch As DirectorySearcher = Nothing
        Dim results As SearchResultCollection = Nothing
        Dim parentList As New ArrayList
        Dim childList As New ArrayList

        ' Everything is built in this local collection and assigned to cachedGroupData only at the
        ' end of this method, so a failure midway leaves the previous cache in place.
        Dim unerLyingGroups As New CacheGroupCollection
        Try
            ' Hosts are processed in turn into the same collection, so entries from every host
            ' accumulate in the group and user lists.
            Dim ldapList As List(Of LdapHostInfo) = AccessManagerConfigurationManager.ReadLDAPHostsListFromXML()
            For Each ldapHost In ldapList
                dirEntry = New DirectoryEntry(ldapHost.Address)
                dirSearch = New DirectorySearcher(dirEntry)
                dirSearch.CacheResults = True
                dirSearch.PropertiesToLoad.Add(mappedInfo.MemberOf)
                dirSearch.PropertiesToLoad.Add(mappedInfo.Member)
                If defaultProfile = "Active Directory" Then dirSearch.PropertiesToLoad.Add("distinguishedName")

                dirEntry.AuthenticationType = AuthenticationTypes.None
                dirEntry.Username = ldapHost.UserName
                dirEntry.Password = ldapHost.Password

                ' The searcher is created again on the same entry, so the PropertiesToLoad added
                ' above do not apply: the searches below return the attributes the server sends by
                ' default, and the later reads of distinguishedName, objectSid and primaryGroupID
                ' read from those results.
                dirSearch = New DirectorySearcher(dirEntry)
                AmLog.DetailedLog("Caching groups")
                Dim cacheStart As DateTime = DateTime.Now
                ' AD limits query result to 1000. Changed to 900 to be safe.
                If defaultProfile = "Active Directory" Then
                    dirSearch.PageSize = 900
                End If

                ' Finds every group the profile's filter matches on this host; each result gets
                ' one ParentList entry and one ChildList entry.
                dirSearch.Filter = "(" + groupFilterString + ")"
                results = dirSearch.FindAll
                Dim dn As String

                For Each sr As SearchResult In results
                    dn = sr.Path.Split(New Char() {"/"c})(3)
                    If defaultProfile = "Active Directory" Then
                        AmLog.DetailedLog("Caching :" & sr.Properties("distinguishedName")(0))
                    Else
                        AmLog.DetailedLog("Caching :" + dn)
                    End If
                    If defaultProfile = "Active Directory" Then
                        parentList = New ArrayList
                        ' Ancestors are found by recursive member searches, and the host's
                        ' ExcludeGroups list stops the walk at matching DNs. A failed walk returns
                        ' Nothing, which is stored as this group's list.
                        parentList = Me.GetParentList(sr.Properties("distinguishedName")(0), parentList, ldapHost.Address, ldapHost.UserName, ldapHost.Password, ldapHost.ExcludeGroups)
                        unerLyingGroups.ParentList.Add(New LdapGroupInfo(sr.Properties("distinguishedName")(0), parentList))
                        ' ***********************Cache all the Children
                        childList = New ArrayList
                        childList = Me.GetChildrenList(sr.Properties("distinguishedName")(0), childList, ldapHost.Address, ldapHost.UserName, ldapHost.Password, ldapHost.ExcludeGroups)
                        unerLyingGroups.ChildList.Add(New LdapGroupInfo(sr.Properties("distinguishedName")(0), childList))
                    ElseIf defaultProfile = "eDirectory" Then
                        parentList = New ArrayList
                        unerLyingGroups.ParentList.Add(New LdapGroupInfo(dn, parentList))
                        childList = New ArrayList
                        unerLyingGroups.ChildList.Add(New LdapGroupInfo(dn, childList))
                    End If
                Next

                ' Both lists must be sorted before the user pass because it finds groups with
                ' BinarySearch; sorting after each host also orders entries added by earlier
                ' hosts.
                unerLyingGroups.ParentList.Sort(ldapGroupComparer)
                unerLyingGroups.ChildList.Sort(ldapGroupComparer)

                ' Cache all the users belonging to these groups
                dirSearch.Filter = "(&(" + userFilterString + ")(" + mappedInfo.SAMAccountName + "=*))"
                ' The user filter also requires the account-name attribute to be present, so every
                ' result can be keyed by it at the end. Example: with userFilterString
                ' objectClass=user and attribute sAMAccountName the filter reads
                ' (&(objectClass=user)(sAMAccountName=*)).
                If defaultProfile = "Active Directory" Then
                    dirSearch.PageSize = 900
                End If

                AmLog.DetailedLog("Caching users")
                results = dirSearch.FindAll
                Dim samAccountName As String
                Dim userPermission As Integer
                Dim ouRowValue As Integer
                For Each result As SearchResult In results
                    ' Each user starts at 0, and every matching access group ORs its AccessValue
                    ' bits in, so the order in which groups are visited does not change the
                    ' result.
                    userPermission = 0
                    ' The condition reduces to memberOf being present. Users without it skip all
                    ' group lookups, the primary group step included, and are cached with 0.
                    If Not (Not result.Properties.Contains(mappedInfo.MemberOf) OrElse Not result.Properties.Contains(mappedInfo.MemberOf)) Then
                        For Each group As String In result.Properties(mappedInfo.MemberOf)
                            ' get the permisssions for the group
                            Try
                                AmLog.DetailedLog(String.Format("Processing UserFilterString: {0}, MappedSAMAccountName: {1}, group: {2}", userFilterString, mappedInfo.SAMAccountName, group))
                            Catch ex As Exception
                            End Try

                            ' Single quotes are doubled because the DN is placed inside a quoted
                            ' DataTable.Select literal; OU=Partners' Files becomes OU=Partners''
                            ' Files.
                            Dim escapedGroup As String = group.Replace("'", "''")
                            Dim ouAccessGroupEntityRow As DataRow

                            Dim ouAccessGroupEntityRows() As DataRow
                            Dim accessGroupRows() As DataRow
                            Dim accessGroupRow As DataRow
                            Try
                                ' Direct membership: access group rows tied to this exact DN
                                ' contribute first.
                                ouAccessGroupEntityRows = globalDataset.Tables("AccessGroupEntity").Select("DNIdentifier='" & escapedGroup & "'")
                                For Each ouAccessGroupEntityRow In ouAccessGroupEntityRows
                                    accessGroupRows = globalDataset.Tables("AccessGroup").Select("ID='" & ouAccessGroupEntityRow("AccessGroupID") & "'")
                                    For Each accessGroupRow In accessGroupRows
                                        ' Example: the user's group maps to access groups with
                                        ' AccessValue 1 and 4, so userPermission becomes 0 Or 1 Or
                                        ' 4 = 5. AccessValue is parsed from its string form, so a
                                        ' non-numeric value throws and, through the rethrow below,
                                        ' aborts caching.
                                        userPermission = userPermission Or Integer.Parse(accessGroupRow("AccessValue"))
                                        Try
                                            AmLog.DetailedLog(String.Format("Matched accessGroupRow: {0}, MappedSAMAccountName: {1}, group: {2}, uservalue: {3}", userFilterString, mappedInfo.SAMAccountName, group, userPermission.ToString))
                                        Catch ex As Exception
                                        End Try
                                    Next 'accessGroupRow
                                Next 'ouAccessGroupEntityRow
                            Catch ex As Exception
                                Log.LoggerManager(Of AccessManagerLogger).RecordMessage(ex, String.Format("Group Name: {0}", group), "{184432C6-BA58-4AA9-ACA9-941AE8D908F3}")
                                ' Rethrowing here ends the whole CacheAllGroups run, so no partial
                                ' cache is published.
                                Throw ex
                            End Try


                            ' Looks up the group's cached entry by DN. A negative index means the
                            ' group was not among those the group filter returned, and an empty
                            ' list is used instead.
                            ouRowValue = unerLyingGroups.ParentList.BinarySearch(New LdapGroupInfo(group, New ArrayList), ldapGroupComparer)
                            If ouRowValue >= 0 Then
                                ' The list stored with a ParentList entry holds that group's
                                ' ancestors, so access groups granted to any enclosing group reach
                                ' this user too.
                                parentList = unerLyingGroups.ParentList(ouRowValue).ChildList
                            Else
                                parentList = New ArrayList
                            End If
                            Dim DNIdentifier As String = Nothing
                            Try
                                For Each Identifier In parentList
                                    DNIdentifier = Identifier
                                    DNIdentifier = DNIdentifier.Replace("'", "''")
                                    ouAccessGroupEntityRows = globalDataset.Tables("AccessGroupEntity").Select("DNIdentifier='" & DNIdentifier & "'")
                                    For Each ouAccessGroupEntityRow In ouAccessGroupEntityRows
                                        accessGroupRows = globalDataset.Tables("AccessGroup").Select("ID='" & ouAccessGroupEntityRow("AccessGroupID") & "'")
                                        For Each accessGroupRow In accessGroupRows
                                            userPermission = userPermission Or Integer.Parse(accessGroupRow("AccessValue"))
                                            Try
                                                AmLog.DetailedLog(String.Format("Matched(1) accessGroupRow: {0}, MappedSAMAccountName: {1}, group: {2}, uservalue: {3}", userFilterString, mappedInfo.SAMAccountName, group, userPermission.ToString))
                                            Catch ex As Exception
                                            End Try
                                        Next 'accessGroupRow
                                    Next 'ouAccessGroupEntityRow
                                Next 'Identifier
                                ' The same lookup in ChildList adds access groups tied to groups
                                ' nested inside the user's group, so grants also flow upward from
                                ' descendants.
                                ouRowValue = unerLyingGroups.ChildList.BinarySearch(New LdapGroupInfo(group, New ArrayList), ldapGroupComparer)
                                If ouRowValue >= 0 Then
                                    childList = unerLyingGroups.ChildList(ouRowValue).ChildList
                                Else
                                    childList = New ArrayList
                                End If
                                For Each Identifier In childList
                                    DNIdentifier = Identifier
                                    DNIdentifier = DNIdentifier.Replace("'", "''")
                                    ouAccessGroupEntityRows = globalDataset.Tables("AccessGroupEntity").Select("DNIdentifier='" & DNIdentifier & "'")
                                    For Each ouAccessGroupEntityRow In ouAccessGroupEntityRows
                                        accessGroupRows = globalDataset.Tables("AccessGroup").Select("ID='" & ouAccessGroupEntityRow("AccessGroupID") & "'")
                                        For Each accessGroupRow In accessGroupRows
                                            userPermission = userPermission Or Integer.Parse(accessGroupRow("AccessValue"))
                                            Try
                                                AmLog.DetailedLog(String.Format("Matched(2) accessGroupRow: {0}, MappedSAMAccountName: {1}, group: {2}, uservalue: {3}", userFilterString, mappedInfo.SAMAccountName, group, userPermission.ToString))
                                            Catch ex As Exception
                                            End Try
                                        Next 'accessGroupRow
                                    Next 'ouAccessGroupEntityRow
                                Next 'Identifier
                                ' The user's primary group is matched as well.
                                Dim primaryGroupPath As String = Nothing
                                Dim fileSettingRecord As DirectoryEntry = Nothing
                                Dim searchSettingRecord As DirectorySearcher = Nothing
                                Dim resultsSettingRecord As SearchResultCollection = Nothing
                                Try
                                    ' The primary group is not listed in memberOf, so it is
                                    ' resolved separately and only for the Active Directory
                                    ' profile. This block sits inside the per-group loop and
                                    ' repeats for each memberOf value; ORing the same bits again
                                    ' leaves userPermission unchanged.
                                    If defaultProfile = "Active Directory" Then
                                        ' Keeps the host address up to and including its last
                                        ' slash, dropping the base DN, so the SID binding form can
                                        ' follow it.
                                        primaryGroupPath = ldapHost.Address.Substring(0, ldapHost.Address.LastIndexOf("/") + 1)
                                        primaryGroupPath += "<SID={0}>"
                                        ' The group's SID is the user's objectSid with its last
                                        ' four bytes replaced by primaryGroupID, written as hex
                                        ' for the <SID=...> binding form.
                                        primaryGroupPath = String.Format(primaryGroupPath, BuildOctetString(CreatePrimaryGroupSID(result.Properties("objectSid")(0), result.Properties("primaryGroupID")(0))))
                                        fileSettingRecord = New DirectoryEntry(primaryGroupPath)
                                        fileSettingRecord.AuthenticationType = AuthenticationTypes.None
                                        fileSettingRecord.Username = ldapHost.UserName
                                        fileSettingRecord.Password = ldapHost.Password
                                        searchSettingRecord = New DirectorySearcher(fileSettingRecord)
                                        searchSettingRecord.PageSize = 900

                                        ' A search rooted at the SID-bound entry returns that
                                        ' group and anything under it; each result's DN is matched
                                        ' against AccessGroupEntity like the other groups.
                                        resultsSettingRecord = searchSettingRecord.FindAll()
                                        For Each rsltRecord In resultsSettingRecord
                                            Dim rs As SearchResult = CType(rsltRecord, SearchResult)
                                            Dim recodDNIdentifier As String = rs.Properties("distinguishedName")(0)
                                            recodDNIdentifier = recodDNIdentifier.Replace("'", "''")
                                            Dim ouRsltEnRows() As DataRow = globalDataset.Tables("AccessGroupEntity").Select("DNIdentifier='" & recodDNIdentifier & "'")
                                            For Each ouRsltEnRow As DataRow In ouRsltEnRows
                                                Dim rsltGrRow As DataRow
                                                Dim rsltGrRows() As DataRow = globalDataset.Tables("AccessGroup").Select("ID='" & ouRsltEnRow("AccessGroupID") & "'")
                                                For Each rsltGrRow In rsltGrRows
                                                    userPermission = userPermission Or Integer.Parse(rsltGrRow("AccessValue"))
                                                    Try
                                                        AmLog.DetailedLog(String.Format("Matched(3) accessGroupRow: {0}, MappedSAMAccountName: {1}, group: {2}, uservalue: {3}", userFilterString, mappedInfo.SAMAccountName, group, userPermission.ToString))
                                                    Catch ex As Exception
                                                    End Try
                                                Next 'rsltGrRow
                                            Next 'ouAccessGroupEntityRow
                                        Next
                                    End If
                                Catch ex As Exception
                                    ' Failures resolving the primary group are logged and
                                    ' swallowed, so the user keeps the bits gathered so far.
                                    Log.LoggerManager(Of AccessManagerLogger).RecordMessage(ex, String.Format("Error while setting primary group at LDAP Server: {0}", primaryGroupPath), "{ED890764-0B0D-4C44-A995-E26C116D0659}")
                                Finally
                                    If resultsSettingRecord IsNot Nothing Then
                                        Try
                                            resultsSettingRecord.Dispose()
                                        Catch ex As Exception
                                        End Try
                                        resultsSettingRecord = Nothing
                                    End If

                                    If fileSettingRecord IsNot Nothing Then
                                        Try
                                            fileSettingRecord.Dispose()
                                        Catch ex As Exception
                                        End Try
                                        fileSettingRecord = Nothing
                                    End If

                                    If searchSettingRecord IsNot Nothing Then
                                        Try
                                            searchSettingRecord.Dispose()
                                        Catch ex As Exception
                                        End Try
                                        searchSettingRecord = Nothing
                                    End If
                                End Try
                            Catch ex As Exception
                                ' Errors from the ancestor and descendant lookups are logged with
                                ' the last DN tried and rethrown, aborting the whole caching run.
                                Log.LoggerManager(Of AccessManagerLogger).RecordMessage(ex, "Error during caching process with DNIdentifier: " & DNIdentifier, "{3E2A4CA1-F571-498A-A443-F41797E553F0}")
                                Throw ex
                            End Try
                        Next
                    End If
                    ' The account name is stored lowercased and trimmed; the lookup methods
                    ' lowercase their argument to match but do not trim it.
                    samAccountName = result.Properties(mappedInfo.SAMAccountName)(0)
                    samAccountName = samAccountName.ToLower
                    AmLog.DetailedLog("Adding user to cache : " + samAccountName + " value : " & userPermission)
                    ' A user found on two hosts is added twice; after sorting, BinarySearch may
                    ' return either entry.
                    unerLyingGroups.UserList.Add(New CachedUserResult(samAccountName.Trim, userPermission))
                    Try
                        AmLog.DetailedLog(String.Format("Added cached user list, username:{0}, permission:{1}", samAccountName.Trim, userPermission.ToString))
                    Catch ex As Exception
                    End Try
                Next
                ' Timing and count cover only this host's user pass, since cacheStart and results
                ' are reset per host.
                AmLog.DetailedLog("End caching of users - " + DateTime.Now.Subtract(cacheStart).TotalMilliseconds.ToString + " milliseconds")
                AmLog.DetailedLog("Number of users cached : " + results.Count.ToString)
            Next
            ' Sort the cached users for searching and filtering
            unerLyingGroups.UserList.Sort(ldapuserComparer)

            cachedGroupData = unerLyingGroups
        Catch ex As Exception
            Log.LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{E501AF96-8960-4BD1-9A28-F8AB593984CC}")
            Throw ex
        Finally
            ' These releases run on success and on failure.
            If results IsNot Nothing Then
                Try
                    results.Dispose()
                Catch ex As Exception
                End Try
                results = Nothing
            End If
            If dirEntry IsNot Nothing Then
                Try
                    dirEntry.Dispose()
                Catch ex As Exception
                End Try
                dirEntry = Nothing
            End If
            If dirSearch IsNot Nothing Then
                Try
                    dirSearch.Dispose()
                Catch ex As Exception
                End Try
                dirSearch = Nothing
            End If
        End Try
    End Sub

    Private Function GetUserStatusStamp(ByVal userList As List(Of CachedUserResult)) As String
        Dim md5SourceString As String = String.Empty
        Dim md5Str As String = Nothing

        Using cvCalculator As New CvCalculator
            md5Str = cvCalculator.Md5CalcStr(md5SourceString)
        End Using
        Return md5Str
    End Function

    ''' <summary>
    ''' Writes primaryGroupID's bytes over the last bytes of the SID array it receives and returns
    ''' that same array. BitConverter gives the bytes in machine order, little-endian on common
    ''' hardware, which matches the SID's sub-authority layout; with primaryGroupID 1000 the last
    ''' four bytes become E8 03 00 00. userSid must hold at least four bytes.
    ''' </summary>
    Private Function CreatePrimaryGroupSID(ByVal userSid As Byte(), ByVal primaryGroupID As Integer) As Byte()
        Dim rid As Byte() = BitConverter.GetBytes(primaryGroupID)

        For i As Integer = 0 To rid.Length - 1
            ' For a four-byte rid the target index runs from Length-4 to Length-1, so rid(i) lands
            ' i places into the SID's last four bytes.
            userSid.SetValue(rid(i), (userSid.Length - (rid.Length - i)))
        Next
        Return userSid
    End Function

    ''' <summary>
    ''' Two uppercase hex digits per byte, in array order: the bytes 01 and AB give "01AB".
    ''' </summary>
    Private Function BuildOctetString(ByVal bytes As Byte()) As String
        Dim sb As New StringBuilder()
        For i As Integer = 0 To bytes.Length - 1
            sb.Append(bytes(i).ToString("X2"))
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' This is the crux of the user permission handling part, this method checks against the in-memory 
    ''' cache for a given username and checks for the rights associated with either the user or the
    ''' parents or the children
    ''' </summary>
    ''' <param name="username"></param>
    ''' <param name="number"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DoesUserHavePermission(ByVal username As String, ByVal number As Integer) As Boolean
        Try
            If cachedGroupData Is Nothing Then
                Return False
            End If
            Dim userResult As CachedUserResult
            Dim cUserPermission As Integer = 0

            ' Usernames are lowercased to match the stored keys, and the search needs UserList
            ' sorted with ldapuserComparer. A negative index, an unknown user, falls through to
            ' the end of the function, which returns False; so do exceptions after logging.
            cUserPermission = cachedGroupData.UserList.BinarySearch(New CachedUserResult(username.ToLower, 0), ldapuserComparer)
            If cUserPermission >= 0 Then
                userResult = cachedGroupData.UserList(cUserPermission)
                ' A zero mask never grants access, even for a cached user.
                If number = 0 Then Return False
                ' Mask to check if the user has a must have permission
                If (userResult.PermissionValue And number) > 0 Then Return True
                Return False
            End If
        Catch ex As Exception
            Log.LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{D1FBDD0D-8F2D-42FF-846B-AA1A3BE28378}")
        End Try
    End Function

    Public Function DoesUserHavePermission(ByVal userPermission As Integer, ByVal permissionValue As Integer) As Boolean
        ' The same bit test without the cache: True when the masks share at least one bit, so 6
        ' and 3 give True through the bit worth 2.
        Return (userPermission And permissionValue) > 0
    End Function

    ''' <summary>
    ''' Checks if the rating permission is greater than the one categorised for the 
    ''' given rating. 
    ''' Returns: True - if the given rating level is available to be accessed
    '''          False - if the rating level is not accessed or an exception is encountered
    ''' </summary>
    ''' <param name="username"></param>
    ''' <param name="rating"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DoesUserHaveRatingsPermission(ByVal username As String, ByVal rating As Integer) As Boolean
        Try
            Dim ratingPermission As String
            ' Ratings 1 to 7 map to titles in the ratings table; any other number is treated as
            ' Unrated, the same as 7.
            Select Case rating
                Case 1
                    ratingPermission = "E"
                Case 2
                    ratingPermission = "G"
                Case 3
                    ratingPermission = "PG"
                Case 4
                    ratingPermission = "M"
                Case 5
                    ratingPermission = "MA"
                Case 6
                    ratingPermission = "R"
                Case 7
                    ratingPermission = "Unrated"
                Case Else
                    ratingPermission = "Unrated"
            End Select

            Dim userRating As Integer
            ' The title is matched in the RatingPermissions table from RefreshDataset; only the
            ' first matching row is read, and with no match userRating stays 0.
            Dim ratingRows() As DataRow = ratingPermissionDataset.Tables("RatingPermissions").Select("Title = '" & ratingPermission & "'")
            For Each ratingRow As DataRow In ratingRows
                CvTransformer.TryToGetIntValue(ratingRow, "PermissionValue", userRating)
                Exit For
            Next
            ' The result is the negation of the cached bit test: True when the user's value shares
            ' no bit with the rating's PermissionValue, which includes unknown users, an empty
            ' cache and a rating value of 0, and False when a bit is shared.
            Return Not (Me.DoesUserHavePermission(username, userRating))

        Catch ex As Exception
            Log.LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{9CBEACE0-46E2-47A3-90EE-4DBFF8717EC8}")
            ' A missing ratings dataset or table ends here with False.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Gets the user permission from the cache
    ''' </summary>
    ''' <param name="userName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetUserPermission(ByVal userName As String) As Integer
        Try
            If cachedGroupData Is Nothing Then
                Return 0
            End If
            Dim userResultIndex As Integer = 0

            ' Returns the whole cached mask for the lowercased name, and 0 for an empty cache, an
            ' unknown user or any error, so 0 cannot distinguish no rights from not found.
            userResultIndex = cachedGroupData.UserList.BinarySearch(New CachedUserResult(userName.ToLower, 0), ldapuserComparer)
            If userResultIndex >= 0 Then
                Return cachedGroupData.UserList(userResultIndex).PermissionValue
            End If
            Return 0
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Pass by value cryptography to be done using the simpleCrypt
    ''' </summary>
    ''' <param name="Text"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SimpleCrypt(ByVal Text As String) As String
        ' Flips the high bit of each character code: codes below 128 gain 128 and codes above 128
        ' lose it, so "A" (65) becomes character 193 and a second call restores "A". The Mid
        ' statement rewrites the local copy, so the caller's string is not altered.
        Dim ctr As Integer, strCrypt As String = Nothing

        For ctr = 1 To Len(Text)
            If Asc(Mid(Text, ctr, 1)) < 128 Then
                strCrypt = (Asc(Mid(Text, ctr, 1)) + 128)
            ElseIf Asc(Mid(Text, ctr, 1)) > 128 Then
                strCrypt = (Asc(Mid(Text, ctr, 1)) - 128)
            End If
            Mid(Text, ctr, 1) = Chr(strCrypt)
        Next
        Return (Text)
    End Function

    ''' <summary>
    ''' Recursively propagates the permissions set on the parent to the child 
    ''' </summary>
    ''' <param name="parentCategoryID">Category ID of the parent node, i.e the parent ID of the 
    ''' selected/current record's category</param>
    ''' <remarks></remarks>
    Public Sub PropagatePermissionsToChildCategories(ByVal parentCategoryID As Integer, ByVal permissionvalue As Integer)
        Dim childCategoriesObjectsList As New ArrayList

        ' General Observation: Build the oofline dataset before propagating permissions
        For Each categoryRow As DataRow In globalDataset.Tables("Categories").Select("ParentID ='" & parentCategoryID & "'")
            ' Children are copied into a list before any update runs.
            childCategoriesObjectsList.Add(New Object() {categoryRow("ID"), categoryRow("PermissionValue")})
        Next
        ' Goes thru all the frist set of child categories and then propagates the permissions
        ' recursively to their respective children
        Dim childCat As Object
        For Each childCat In childCategoriesObjectsList
            ' Depth first: each child's whole subtree is updated before the child's own videos,
            ' and the parent category row last. Categories must form a tree, since a ParentID
            ' cycle would recurse without end. Videos filed directly in parentCategoryID are not
            ' updated by this method.
            PropagatePermissionsToChildCategories(childCat(0), permissionvalue)
            Me.PropagatePermissionsFromCategoryToVideos(childCat(0), permissionvalue)
        Next

        ' Finally propagate permissions from the Parent to the category itself
        Using cmd As New OleDbCommand("UPDATE CV_Categories SET PermissionValue = @PermissionValue WHERE ID = @ID", dbConn)
            ' OLE DB binds parameters by position, not by name, so they are added in the order
            ' they appear in the SQL text.
            cmd.Parameters.Add(New OleDbParameter("@PermissionValue", OleDbType.Integer))
            cmd.Parameters.Add(New OleDbParameter("@ID", OleDbType.Integer))

            cmd.Parameters("@PermissionValue").Value = permissionvalue
            cmd.Parameters("@ID").Value = parentCategoryID
            ' Only the parent row is written here; each child row is written by its own recursive
            ' call, where it is the parent.
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Propagates permissions from the Category to the Content ie. Videos
    ''' </summary>
    ''' <param name="categoryID"></param>
    ''' <remarks></remarks>
    Public Sub PropagatePermissionsFromCategoryToVideos(ByVal categoryID As Integer, ByVal permissionvalue As Integer)
        ' Video IDs and types are captured from the in-memory Videos table before the bulk update,
        ' because each type picks the table its child rows live in.
        Dim childVideosObjectsList As New ArrayList

        ' Builds the offline dataset for faster message traversal.
        For Each videoRow As DataRow In globalDataset.Tables("Videos").Select("CategoryID = '" & categoryID & "'")
            Dim videoID As Integer = 0
            CvTransformer.TryToGetIntValue(videoRow, "ID", videoID)

            Dim videoPermissionValue As Integer = 0
            CvTransformer.TryToGetIntValue(videoRow, "PermissionValue", videoPermissionValue)

            Dim objectTypeID As Integer = 0
            CvTransformer.TryToGetIntValue(videoRow, "ObjectTypeID", objectTypeID)
            childVideosObjectsList.Add(New Object() {videoID, videoPermissionValue, objectTypeID})
        Next
        ' One statement sets every video of the category in the database, including any missing
        ' from the in-memory snapshot; the per-video steps below reach only the snapshot's videos.
        Using cmd As New OleDbCommand("UPDATE CV_Videos SET PermissionValue =  @PermissionValue WHERE CategoryID = @ID", dbConn)
            cmd.Parameters.Add(New OleDbParameter("@PermissionValue", OleDbType.Integer))
            cmd.Parameters.Add(New OleDbParameter("@ID", OleDbType.Integer))

            cmd.Parameters("@PermissionValue").Value = permissionvalue
            cmd.Parameters("@ID").Value = categoryID
            cmd.ExecuteNonQuery()
        End Using

        Dim currentVideo As Object
        For Each currentVideo In childVideosObjectsList
            ' Each video's children are updated in their own Try, so a failure on one video is
            ' traced and the rest continue.
            Try
                Me.PropagatePermissionsFromVideoToChapters(currentVideo(0), permissionvalue, currentVideo(2))
                Me.PropagatePermissionsFromVideoToResources(currentVideo(0), permissionvalue)
            Catch ex As Exception
                Trace.WriteLine(ex.Message & ex.StackTrace)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Propagate permissions from the video to the video chapters
    ''' 
    ''' 
    ''' </summary>
    ''' <param name="VideoID">VideoID within the category</param>
    ''' <param name="permissionvalue">User permission value which is to be propagated</param>
    ''' <remarks></remarks>
    Private Sub PropagatePermissionsFromVideoToChapters(ByVal VideoID As Integer, ByVal permissionvalue As Integer, ByVal objectTypeID As Integer)
        Try
            Dim tableName As String = "CV_VideoChapters"
            Dim fieldName As String = "ID"
            ' ObjectTypeID picks the child table and its key column. Example: type 3 gives UPDATE
            ' CV_AudioChapters SET PermissionValue = @PermissionValue WHERE AudioID = @ID. Any
            ' other type, 2 for instance, keeps CV_VideoChapters matched on its own ID column.
            Select Case objectTypeID
                Case 1
                    tableName = "CV_VideoChapters"
                    fieldName = "VideoID"
                Case 3
                    tableName = "CV_AudioChapters"
                    fieldName = "AudioID"
                Case 5
                    tableName = "CV_LearningObjectFiles"
                    fieldName = "LearningObjectID"
                Case 4
                    tableName = "CV_ImageFiles"
                    fieldName = "ImageID"
                Case 6
                    tableName = "CV_PodcastEpisodes"
                    fieldName = "VideoID"
            End Select

            ' Table and column names come only from the fixed choices above; the values go through
            ' parameters, bound by position.
            Using cmd As New OleDbCommand("UPDATE " & tableName & " SET PermissionValue = @PermissionValue WHERE " & fieldName & " = @ID", dbConn)
                cmd.Parameters.Add(New OleDbParameter("@PermissionValue", OleDbType.Integer))
                cmd.Parameters.Add(New OleDbParameter("@ID", OleDbType.Integer))

                cmd.Parameters("@PermissionValue").Value = permissionvalue
                cmd.Parameters("@ID").Value = VideoID
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            ' Errors are traced and swallowed, so the caller goes on to the resources step.
            Trace.WriteLine(ex.Message & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Propagate permissions from the video to the video resources
    ''' </summary>
    ''' <param name="VideoID">VideoID within the category</param>
    ''' <param name="permissionvalue">User permission value which is to be propagated</param>
    ''' <remarks></remarks>
    Private Sub PropagatePermissionsFromVideoToResources(ByVal VideoID As Integer, ByVal permissionvalue As Integer)
        ' Resources are matched by VideoID for every object type. No Try here, so a failure
        ' reaches the per-video handler in PropagatePermissionsFromCategoryToVideos.
        Using cmd As New OleDbCommand("UPDATE CV_Resources SET PermissionValue = @PermissionValue WHERE VideoID = @ID", dbConn)
            cmd.Parameters.Add(New OleDbParameter("@PermissionValue", OleDbType.Integer))
            cmd.Parameters.Add(New OleDbParameter("@ID", OleDbType.Integer))

            cmd.Parameters("@PermissionValue").Value = permissionvalue
            cmd.Parameters("@ID").Value = VideoID
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Each resource is released in its own Try, so a failure on one still lets the others be
    ''' cleared. On success each field ends as Nothing, which the null checks in the lookup methods
    ''' test.
    ''' </summary>
    Private Sub DisposeCachedData()
        Try
            If globalDataset IsNot Nothing Then
                globalDataset.Clear()
                globalDataset.Dispose()
                globalDataset = Nothing
            End If
        Catch
        End Try
        Try
            If ratingPermissionDataset IsNot Nothing Then
                ratingPermissionDataset.Clear()
                ratingPermissionDataset.Dispose()
                ratingPermissionDataset = Nothing
            End If
        Catch
        End Try
        Try
            If cachedGroupData IsNot Nothing Then
                cachedGroupData.Dispose()
                cachedGroupData = Nothing
            End If
        Catch
        End Try
    End Sub

End Class
