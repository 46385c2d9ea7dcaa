Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Windows.Forms
Imports CalnoRex
Imports LdapDirectory
Imports Microsoft.Win32
Imports ElvaRia.VisualBasic.Tests.SelvoRaTests
Imports Xunit

Namespace CalnoRexTests

    ''' <summary>
    ''' The Access Manager (under Xvfb) on a temp configuration folder and the LDAP directory stand-in. Jet is not
    ''' implemented on Mono: the start stops at its database check, so the jobs are run through the form's own
    ''' handlers on a form that is made but not shown.
    ''' </summary>
    <Collection("ElvaRia registry")>
    Public Class AccessManagerTests

        <Fact>
        Public Sub StartReportsTheUnreadableLibraryDatabaseAndCloses()
            ' What leaves Load goes to Application.ThreadException; without a handler Mono would end the message loop.
            Dim escaped As New List(Of Exception)
            Dim record As ThreadExceptionEventHandler = Sub(sender, e) escaped.Add(e.Exception)
            AddHandler Application.ThreadException, record
            Try
                Using scope As New AccessScope(), boxes As New MessageBoxAnswerer()
                    scope.Form.Show()
                    Assert.True(PumpUntil(Function() scope.Form.IsDisposed))
                    Assert.StartsWith("Access Manager could not access the database", boxes.Texts.Distinct().Single())
                    ' Load's Finally closes the connection through Database.DataConnection, which on Mono tries Jet again.
                    Assert.IsType(Of NotImplementedException)(escaped.Single())
                End Using
            Finally
                RemoveHandler Application.ThreadException, record
            End Try
        End Sub

        <Fact>
        Public Sub HostsAreAddedEditedAndRemovedInHostsXmlWithoutPlainPasswords()
            Using scope As New AccessScope(), boxes As New MessageBoxAnswerer() With {.Answer = DialogResult.Yes}
                Dim f = scope.Form
                Click(f, "AddHost_Click")
                Member(Of ComboBox)(f, "HostComboBox").Text = "LDAP://127.0.0.1:389/DC=school,DC=edu"
                Member(Of TextBox)(f, "userNameTextBox").Text = "reader"
                Member(Of TextBox)(f, "passwordTextBox").Text = "secret"
                Click(f, "AddHost_Click")
                Assert.DoesNotContain("secret", File.ReadAllText(CvLibraryServerInfo.HostConfigurationFilePath))
                Dim host = AccessManagerConfigurationManager.ReadLDAPHostsListFromXML().Single()
                Assert.Equal({"LDAP://127.0.0.1:389/DC=school,DC=edu", "reader", "secret"}, {host.Address, host.UserName, host.Password})

                Click(f, "EditHostBtn_Click")
                Member(Of TextBox)(f, "passwordTextBox").Text = "changed"
                Click(f, "EditHostBtn_Click")
                Assert.Equal("changed", AccessManagerConfigurationManager.ReadLDAPHostsListFromXML().Single().Password)

                Click(f, "RemoveHost_Click")
                Assert.Empty(AccessManagerConfigurationManager.ReadLDAPHostsListFromXML())
                Assert.Equal(0, Member(Of ComboBox)(f, "HostComboBox").Items.Count)
                Assert.StartsWith("Are you sure you want to remove", boxes.Texts.Distinct().Single())
            End Using
        End Sub

        <Fact>
        Public Sub HostPasswordsReadBackUnderACyrillicCodePage()
            Dim culture = Thread.CurrentThread.CurrentCulture
            Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("ru-RU")
            Try
                Using scope As New AccessScope()
                    AccessManagerConfigurationManager.AddLdapHostToXml(New LdapHostInfo With {.Address = "LDAP://dc1", .UserName = "reader", .Password = "readerpw"})
                    Assert.Equal("readerpw", AccessManagerConfigurationManager.ReadLDAPHostsListFromXML().Single().Password)
                End Using
            Finally
                Thread.CurrentThread.CurrentCulture = culture
            End Try
        End Sub

        <Fact>
        Public Sub UnreadableHostsFileIsReportedAndKept()
            Using scope As New AccessScope()
                Dim hosts = CvLibraryServerInfo.HostConfigurationFilePath
                File.WriteAllText(hosts, "<LDAPHosts><LDAPHost>")
                Assert.ThrowsAny(Of Exception)(Sub() AccessManagerConfigurationManager.AddLdapHostToXml(New LdapHostInfo With {.Address = "LDAP://dc2", .UserName = "u", .Password = "p"}))
                Assert.Equal("<LDAPHosts><LDAPHost>", File.ReadAllText(hosts))
            End Using
        End Sub

        <Fact>
        Public Sub DiagnoseCountsTheMappedAttributesAndReportsAnUnreachableHost()
            Using scope As New AccessScope(), ldap = SchoolDirectory.Start()
                Dim deadHost = "LDAP://127.0.0.1:" & ClosedPort() & "/" & SchoolDirectory.BaseDn
                AccessManagerConfigurationManager.AddLdapHostToXml(New LdapHostInfo With {.Address = ldap.Url(SchoolDirectory.BaseDn), .UserName = "reader", .Password = "readerpw"})
                AccessManagerConfigurationManager.AddLdapHostToXml(New LdapHostInfo With {.Address = deadHost, .UserName = "reader", .Password = "readerpw"})
                Dim f = scope.Form
                Member(Of TextBox)(f, "userFilterStringBox").Text = "objectClass=user"
                Member(Of TextBox)(f, "member_mapped_textbox").Text = "member"
                Member(Of TextBox)(f, "cn_mapped_textbox").Text = "cn"
                Member(Of TextBox)(f, "samAccountName_mapped_textbox").Text = "sAMAccountName"

                Click(f, "DiagnoseButton_Click")

                Dim lines = Member(Of ListView)(f, "HostResultListView").Items.Cast(Of ListViewItem)().Select(Function(i) i.Text).ToList()
                Assert.Equal({ldap.Url(SchoolDirectory.BaseDn), "Users available : 2 results ", "Member attribute : 2 results ", "CN attribute : 6 results ", "sAMAccountName attribute : 2 results ", deadHost},
                             lines.Take(6))
                Assert.Equal(4, lines.Skip(6).Count(Function(l) Not l.EndsWith(" results ")))
            End Using
        End Sub

        <Fact>
        Public Sub RefreshListsTheDirectoryGroupsWithTheirMemberGroups()
            Using scope As New AccessScope(), ldap = SchoolDirectory.Start(), boxes As New MessageBoxAnswerer()
                AccessManagerConfigurationManager.AddLdapHostToXml(New LdapHostInfo With {.Address = ldap.Url(SchoolDirectory.BaseDn), .UserName = "reader", .Password = "readerpw"})
                Dim f = scope.Form
                Dim tree = Member(Of TreeView)(f, "ldapGroupsTreeView")
                Dim handle = tree.Handle
                Member(Of RadioButton)(f, "ActiveDirectoryRadioBtn").Checked = True
                CallPrivate(f, "IntialiseHostInfo")

                Click(f, "RefreshButton_Click")

                Assert.True(PumpUntil(Function() Not Member(Of Thread)(f, "getLDAPGroupThread").IsAlive))
                Dim host = tree.Nodes.Cast(Of TreeNode)().Single()
                Assert.Equal(ldap.Url(SchoolDirectory.BaseDn), host.Text)
                Assert.Equal({"Staff/Teachers", "Years (7*8)"}, host.Nodes.Cast(Of TreeNode)().Select(Function(n) String.Join("/", {n.Text}.Concat(n.Nodes.Cast(Of TreeNode)().Select(Function(c) c.Text)))))
                Assert.Empty(boxes.Texts)
                Assert.Equal("Active Directory", AccessScope.ProductValue("LDAP_Profile"))
            End Using
        End Sub

        <Fact>
        Public Sub GroupLookupEscapesTheFilterCharactersOfTheDn()
            Using scope As New AccessScope(), ldap = SchoolDirectory.Start(), boxes As New MessageBoxAnswerer()
                Member(Of RadioButton)(scope.Form, "ActiveDirectoryRadioBtn").Checked = True
                Dim isGroup = Function(dn As String) CBool(CallPrivate(scope.Form, "IsGroup", dn, ldap.Url(SchoolDirectory.BaseDn), "reader", "readerpw"))

                Assert.True(isGroup("CN=Years (7*8),CN=Users," & SchoolDirectory.BaseDn))
                Assert.False(isGroup("CN=Years*,CN=Users," & SchoolDirectory.BaseDn))
                Assert.Empty(boxes.Texts)
            End Using
        End Sub

        <Fact>
        Public Sub ConnectionCheckFailsWhenTheBindOrTheConnectionIsRefused()
            Using scope As New AccessScope(), ldap = SchoolDirectory.Start(), manager As New AccessManager(Nothing)
                Dim good As New LdapHostInfo With {.Address = ldap.Url(SchoolDirectory.BaseDn), .UserName = "reader", .Password = "readerpw"}
                Dim badPassword As New LdapHostInfo With {.Address = good.Address, .UserName = "reader", .Password = "wrong"}
                Dim deadHost As New LdapHostInfo With {.Address = "LDAP://127.0.0.1:" & ClosedPort() & "/" & SchoolDirectory.BaseDn, .UserName = "reader", .Password = "readerpw"}
                AccessManagerConfigurationManager.AddLdapHostToXml(good)
                Assert.True(manager.IsConnected())
                AccessManagerConfigurationManager.UpdateLdapHostFromXml(good, badPassword)
                Assert.False(manager.IsConnected())
                AccessManagerConfigurationManager.UpdateLdapHostFromXml(badPassword, deadHost)
                Assert.False(manager.IsConnected())
            End Using
        End Sub

        <Fact>
        Public Sub RatingPermissionUpdatesThatFailAreReported()
            Using scope As New AccessScope(), boxes As New MessageBoxAnswerer()
                ' Jet is not here, so each update of a rating permission fails as on a broken database.
                CallPrivate(scope.Form, "SaveRatingPermissions", scope.Root, New DataSet())
                Assert.StartsWith("Access Manager was unable to update the database", boxes.Texts.Single())
                CallPrivate(scope.Form, "PropagateRatingPermission", "PG", 4)
                CallPrivate(scope.Form, "PropagateRatingPermissionRemove", "PG", 3)
                Assert.Equal({"OleDb is not implemented.", "OleDb is not implemented."}, boxes.Texts.Skip(1))
            End Using
        End Sub

        <Fact>
        Public Sub UsersInheritTheParentGroupPermissionPastAHostThatIsDown()
            PastMonoLdapRace(
                Sub()
                    Dim base = SchoolDirectory.BaseDn, person = "CN=Person,CN=Schema,CN=Configuration," & SchoolDirectory.BaseDn
                    Dim data As New DirectoryData()
                    data.Add(base).Add("objectClass", "domain")
                    data.Add("CN=Reader," & base).Add("objectClass", "user").Add("objectCategory", person).Add("sAMAccountName", "reader").Add("userPassword", "readerpw")
                    data.Add("CN=Ann," & base).Add("objectClass", "user").Add("objectCategory", person).Add("sAMAccountName", "ann").Add("memberOf", "CN=Year 7 (O'Neil)," & base)
                    data.Add("CN=Year 7 (O'Neil)," & base).Add("objectClass", "group").Add("objectCategory", "CN=Group,CN=Schema,CN=Configuration," & base).Add("member", "CN=Ann," & base)
                    data.Add("CN=Staff," & base).Add("objectClass", "group").Add("objectCategory", "CN=Group,CN=Schema,CN=Configuration," & base).Add("member", "CN=Year 7 (O'Neil)," & base)
                    Using scope As New AccessScope(), ldap As New LdapServer(data)
                        For Each address In {"LDAP://127.0.0.1:" & ClosedPort() & "/" & base, ldap.Url(base)}
                            AccessManagerConfigurationManager.AddLdapHostToXml(New LdapHostInfo With {.Address = address, .UserName = "reader", .Password = "readerpw"})
                        Next
                        ' Staff is given access value 4; Ann is in Year 7 (O'Neil), which is in Staff.
                        Dim access = AccessTables(("CN=Staff," & base, "4"))
                        Dim mapped As New AmMappedInfo With {.Member = "member", .MemberOf = "memberOf", .Cn = "cn", .SAMAccountName = "sAMAccountName"}

                        Using cache As New DataCacheManager()
                            Dim users = cache.GetCacheGroupData(mapped, access, "Active Directory", "objectCategory=Group", "objectClass=user", New GroupComparer(), New UserComparer()).UserList
                            Assert.Equal(4, users.Cast(Of CachedUserResult)().Single(Function(u) u.UserName = "ann").PermissionValue)
                        End Using
                    End Using
                End Sub)
        End Sub

        <Fact>
        Public Sub CheckPermissionCacheGivesUsersTheParentGroupPermissionOfTheirOwnGroups()
            PastMonoLdapRace(
                Sub()
                    Dim base = SchoolDirectory.BaseDn, category = "CN=Group,CN=Schema,CN=Configuration," & SchoolDirectory.BaseDn
                    Dim data = SchoolDirectory.ReaderOnly()
                    data.Add("CN=Ann," & base).Add("objectClass", "user").Add("sAMAccountName", "ann").Add("memberOf", "CN=Year 7 (O'Neil)," & base)
                    ' Bob's only group lies outside the host's base DN, so the cache has no entry for it.
                    data.Add("CN=Bob," & base).Add("objectClass", "user").Add("sAMAccountName", "bob").Add("memberOf", "CN=Guests,DC=district,DC=edu")
                    data.Add("CN=Year 7 (O'Neil)," & base).Add("objectClass", "group").Add("objectCategory", category).Add("member", "CN=Ann," & base).Add("member", "CN=Helpers," & base)
                    data.Add("CN=Staff," & base).Add("objectClass", "group").Add("objectCategory", category).Add("member", "CN=Year 7 (O'Neil)," & base)
                    data.Add("CN=Helpers," & base).Add("objectClass", "group").Add("objectCategory", category)
                    Using scope As New AccessScope(), ldap As New LdapServer(data), manager As New AccessManager(Nothing)
                        AccessManagerConfigurationManager.AddLdapHostToXml(New LdapHostInfo With {.Address = ldap.Url(base), .UserName = "reader", .Password = "readerpw"})
                        ' Staff is given access value 4 and Helpers 2; Ann is in Year 7 (O'Neil), which is in Staff and holds Helpers.
                        ' Jet is not here, so the access tables that RefreshDataset would read are put in place.
                        Dim access = AccessTables(("CN=Staff," & base, "4"), ("CN=Helpers," & base, "2"))
                        GetType(AccessManager).GetField("globalDataset", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(manager, access)
                        manager.InitialiseProfiles()

                        manager.CacheAllGroups()

                        Assert.Equal(6, manager.GetUserPermission("ann"))
                        Assert.Equal(0, manager.GetUserPermission("bob"))
                    End Using
                End Sub)
        End Sub

        <Fact>
        Public Sub GroupParentsAndChildrenAreCollectedThroughEveryLevelOfNesting()
            PastMonoLdapRace(
                Sub()
                    Dim base = SchoolDirectory.BaseDn, category = "CN=Group,CN=Schema,CN=Configuration," & SchoolDirectory.BaseDn
                    Dim data = SchoolDirectory.ReaderOnly()
                    data.Add("CN=Staff," & base).Add("objectClass", "group").Add("objectCategory", category).Add("member", "CN=Teachers," & base)
                    data.Add("CN=Teachers," & base).Add("objectClass", "group").Add("objectCategory", category).Add("member", "CN=Year 7," & base)
                    data.Add("CN=Year 7," & base).Add("objectClass", "group").Add("objectCategory", category)
                    Using scope As New AccessScope(), ldap As New LdapServer(data), manager As New AccessManager(Nothing)
                        manager.InitialiseProfiles()
                        Dim parents = manager.GetParentList("CN=Year 7," & base, New ArrayList(), ldap.Url(base), "reader", "readerpw", "")
                        Dim children = manager.GetChildrenList("CN=Staff," & base, New ArrayList(), ldap.Url(base), "reader", "readerpw", "")
                        Assert.Equal({"CN=Teachers," & base, "CN=Staff," & base}, parents.Cast(Of String)())
                        Assert.Equal({"CN=Teachers," & base, "CN=Year 7," & base}, children.Cast(Of String)())
                    End Using
                End Sub)
        End Sub

        <Fact>
        Public Sub NextAccessValueIsTheFirstFreeBitUpTo2Pow29()
            Assert.Equal(8L, NextAccessValue({1, 2, 4}))
            Assert.Equal(4L, NextAccessValue({1, 2, 8}))
            Assert.Equal(-1L, NextAccessValue(Enumerable.Range(0, 30).Select(Function(i) 1 << i).ToArray()))
        End Sub

        <Fact>
        Public Sub NewZealandRatingsAreSavedUnderTheirAustralianTitles()
            Using scope As New AccessScope()
                Dim convert = Function(rating As String) CStr(CallPrivate(scope.Form, "ConvertNZRatingToAURating", rating))
                Assert.Equal({"E", "G", "PG", "M", "MA", "R", "X"}, {"G", "PG", "M", "R13", "R16", "R18", "X"}.Select(convert))
            End Using
        End Sub

        <Fact>
        Public Sub ProfilesAreAddedEditedSetAsDefaultAndDeletedInProfilesXml()
            Using scope As New AccessScope(), boxes As New MessageBoxAnswerer()
                Dim f = scope.Form
                CallPrivate(f, "SetProfileVariables")
                f.RefreshProfiles()

                Click(f, "NewProfileButton_Click")
                Member(Of TextBox)(f, "profileTextBox").Text = "eDirectory"
                Member(Of TextBox)(f, "member_mapped_textbox").Text = "member"
                Member(Of TextBox)(f, "memberOf_mapped_textbox").Text = "groupMembership"
                Member(Of TextBox)(f, "cn_mapped_textbox").Text = "cn"
                Member(Of TextBox)(f, "samAccountName_mapped_textbox").Text = "uid"
                Member(Of TextBox)(f, "groupFilterStringTextBox").Text = "objectClass=groupOfNames"
                Member(Of TextBox)(f, "userFilterStringBox").Text = "objectClass=inetOrgPerson"
                Click(f, "SaveProfile_Click")
                Assert.Equal({"Active Directory", "eDirectory"}, Profiles().Select(Function(r) CStr(r("ProfileName"))))

                Click(f, "EditButton_Click")
                Member(Of TextBox)(f, "samAccountName_mapped_textbox").Text = "cn"
                Click(f, "SaveProfile_Click")
                Assert.Equal("cn", Profiles().Last()("Mapped_sAMAccountName"))

                Click(f, "SetDefaultButton_Click")
                Assert.Equal("eDirectory", AccessScope.ProductValue("LDAP_Profile"))
                Assert.Equal("objectClass=groupOfNames", Member(Of TextBox)(f, "ldapFilterTextBox").Text)

                Click(f, "DeleteButton_Click")
                Assert.Equal({"Active Directory"}, Profiles().Select(Function(r) CStr(r("ProfileName"))))
                Assert.Empty(boxes.Texts)
            End Using
        End Sub

        <Fact>
        Public Sub ConfigurationFilesMoveFromTheDatabaseFolderToTheRegistryFolder()
            Using scope As New AccessScope()
                Dim appDir = Path.Combine(scope.Root, "app")
                File.WriteAllText(Path.Combine(scope.Root, "hosts.xml"), "<LDAPHosts />")
                Using key = Registry.LocalMachine.CreateSubKey("SOFTWARE\ElvaRia\ElvaRia Library")
                    key.SetValue("LibraryServerAppPath", appDir & Path.DirectorySeparatorChar)
                End Using

                Assert.Equal(appDir, CallPrivate(GetType(CvLibraryServerInfo), "GetConfigurationDirPath"))
                Assert.Equal({True, True, False, False}, {File.Exists(Path.Combine(appDir, "hosts.xml")), File.Exists(Path.Combine(appDir, "profiles.xml")),
                                                          File.Exists(Path.Combine(scope.Root, "hosts.xml")), File.Exists(Path.Combine(scope.Root, "profiles.xml"))})
            End Using
        End Sub

        <Fact>
        Public Sub ApplyReportsThatTheLibraryServiceCannotBeControlled()
            Using scope As New AccessScope(), boxes As New MessageBoxAnswerer()
                Click(scope.Form, "SaveButton_Click")
                Assert.StartsWith("Access Manager was unable to stop the service", boxes.Texts.Distinct().Single())
            End Using
        End Sub

        ''' <summary>
        ''' The access tables that RefreshDataset would read from Jet: group i (from 1) has the DN and access value given.
        ''' </summary>
        Private Shared Function AccessTables(ParamArray groups As (Dn As String, AccessValue As String)()) As DataSet
            Dim access As New DataSet()
            access.Tables.Add("AccessGroupEntity").Columns.AddRange({New DataColumn("DNIdentifier"), New DataColumn("AccessGroupID")})
            access.Tables.Add("AccessGroup").Columns.AddRange({New DataColumn("ID"), New DataColumn("AccessValue")})
            For i = 0 To groups.Length - 1
                access.Tables("AccessGroupEntity").Rows.Add(groups(i).Dn, CStr(i + 1))
                access.Tables("AccessGroup").Rows.Add(CStr(i + 1), groups(i).AccessValue)
            Next
            Return access
        End Function

        ''' <summary>
        ''' Runs a test that walks the groups over many LDAP connections, once more when it fails while Mono's LDAP client
        ''' lost a lookup to its own race: disposing a searcher can throw NullReferenceException in
        ''' Novell.Directory.Ldap.Connection.shutdown when the connection's reader thread ends first. The Access Manager
        ''' logs that and goes on without the lookup. A failure with no such race in the log fails at once.
        ''' </summary>
        Private Shared Sub PastMonoLdapRace(test As Action)
            For attempt = 1 To 3
                Dim before = LdapRacesLogged()
                Try
                    test()
                    Return
                Catch ex As Exception When attempt < 3 AndAlso LdapRacesLogged() > before
                End Try
            Next
        End Sub

        Private Shared Function LdapRacesLogged() As Integer
            Dim logger = ElvaRiaPackageUtil.Log.LoggerManager(Of AccessManagerLogger).Logger
            If logger Is Nothing OrElse Not File.Exists(logger.LogFilePath) Then Return 0
            Using reader As New StreamReader(New FileStream(logger.LogFilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete))
                Return Text.RegularExpressions.Regex.Matches(reader.ReadToEnd(), "Novell\.Directory\.Ldap\.Connection\.shutdown").Count
            End Using
        End Function

        Private Shared Function NextAccessValue(taken As Integer()) As Long
            Dim table As New DataTable()
            table.Columns.Add("AccessValue", GetType(Integer))
            For Each value In taken
                table.Rows.Add(value)
            Next
            Return AccessManagerForm.NextAccessValue(table.CreateDataReader())
        End Function

        Private Shared Function Profiles() As DataRow()
            Dim ds As New DataSet()
            ds.ReadXml(CvLibraryServerInfo.ProfileConfigurationFilePath)
            Return ds.Tables("Mapping").Select()
        End Function

        Private Shared Function ClosedPort() As Integer
            Dim listener As New TcpListener(IPAddress.Loopback, 0)
            listener.Start()
            Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
            listener.Stop()
            Return port
        End Function
    End Class

End Namespace
