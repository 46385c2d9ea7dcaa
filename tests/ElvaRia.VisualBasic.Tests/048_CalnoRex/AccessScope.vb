Imports System.IO
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Windows.Forms
Imports CalnoRex
Imports LdapDirectory
Imports Microsoft.Win32

Namespace CalnoRexTests

    ''' <summary>
    ''' One Access Manager setting: a temp library folder with CVDB.mdb named in HKLM ElvaRia Library, the
    ''' configuration folder (hosts.xml, profiles.xml) pointed there, the profile file the program writes
    ''' on first start, and the form, made but not shown: on Mono its Load stops at the Jet check.
    ''' CvLibraryServerInfo reads the registry once per process, so its paths are set here for each test.
    ''' </summary>
    Public NotInheritable Class AccessScope
        Implements IDisposable

        Public Const ProductKey As String = "Software\Elvaria\ElvaRia Library"
        Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "calnorex_" & Guid.NewGuid().ToString("N"))
        Public ReadOnly Form As AccessManagerForm
        Private ReadOnly _registry As New ZalroNexTests.RegistryScope()

        Public Sub New()
            Directory.CreateDirectory(Root)
            File.WriteAllText(DatabaseFile, "")
            Using key = Registry.LocalMachine.CreateSubKey("SOFTWARE\ElvaRia\ElvaRia Library")
                key.SetValue("DatabasePath", DatabaseFile)
            End Using
            RuntimeHelpers.RunClassConstructor(GetType(CvLibraryServerInfo).TypeHandle)
            CvLibraryServerInfo.DatabaseFilePath = DatabaseFile
            CvLibraryServerInfo.ConfigurationDirPath = Root
            WriteDefaultProfiles()
            Form = New AccessManagerForm()
        End Sub

        Public ReadOnly Property DatabaseFile As String
            Get
                Return Path.Combine(Root, "CVDB.mdb")
            End Get
        End Property

        ''' <summary>The profile file as AccessManagerForm_Load writes it when there is none: one Active Directory profile.</summary>
        Public Sub WriteDefaultProfiles()
            Dim ds As New DataSet("Mappings")
            Dim t = ds.Tables.Add("Mapping")
            For Each c In {"ProfileName", "Mapped_member", "Mapped_memberOf", "Mapped_cn", "Mapped_sAMAccountName", "Mapped_groupFilter", "Mapped_userFilter"}
                t.Columns.Add(c)
            Next
            t.Rows.Add("Active Directory", "member", "memberOf", "cn", "sAMAccountName", "objectCategory=Group", "objectClass=user")
            ds.WriteXml(CvLibraryServerInfo.ProfileConfigurationFilePath)
        End Sub

        Public Shared Function ProductValue(name As String) As Object
            Using key = Registry.LocalMachine.OpenSubKey(ProductKey, False)
                Return key.GetValue(name)
            End Using
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Form.Dispose()
            For Each spelling In {ProductKey, "SOFTWARE\ElvaRia\ElvaRia Library"}
                Using key = Registry.LocalMachine.CreateSubKey(spelling)
                    For Each name In key.GetValueNames()
                        key.DeleteValue(name)
                    Next
                End Using
            Next
            _registry.Dispose()
            Directory.Delete(Root, True)
        End Sub
    End Class

    ''' <summary>The school tree of the LDAP stand-in: users, nested groups and a group whose name needs escaping.</summary>
    Public Module SchoolDirectory
        Public Const BaseDn As String = "DC=school,DC=edu"

        Public Function Start() As LdapServer
            Dim data As New DirectoryData()
            data.Add(BaseDn).Add("objectClass", "domain")
            data.Add("CN=Users," & BaseDn).Add("objectClass", "container").Add("cn", "Users")
            data.Add("CN=Reader,CN=Users," & BaseDn).Add("objectClass", "user").Add("cn", "Reader").Add("sAMAccountName", "reader").Add("userPassword", "readerpw")
            data.Add("CN=Ann,CN=Users," & BaseDn).Add("objectClass", "user").Add("cn", "Ann").Add("sAMAccountName", "ann").Add("memberOf", "CN=Teachers,CN=Users," & BaseDn)
            data.Add("CN=Staff,CN=Users," & BaseDn).Add("objectClass", "group").Add("objectCategory", "CN=Group,CN=Schema,CN=Configuration," & BaseDn).Add("cn", "Staff").Add("member", "CN=Teachers,CN=Users," & BaseDn)
            data.Add("CN=Teachers,CN=Users," & BaseDn).Add("objectClass", "group").Add("objectCategory", "CN=Group,CN=Schema,CN=Configuration," & BaseDn).Add("cn", "Teachers").Add("member", "CN=Ann,CN=Users," & BaseDn)
            data.Add("CN=Years (7*8),CN=Users," & BaseDn).Add("objectClass", "group").Add("objectCategory", "CN=Group,CN=Schema,CN=Configuration," & BaseDn).Add("cn", "Years (7*8)")
            Return New LdapServer(data)
        End Function

        ''' <summary>The base entry and the reader account alone, for a test that adds its own users and groups.</summary>
        Public Function ReaderOnly() As DirectoryData
            Dim data As New DirectoryData()
            data.Add(BaseDn).Add("objectClass", "domain")
            data.Add("CN=Reader," & BaseDn).Add("objectClass", "user").Add("sAMAccountName", "reader").Add("userPassword", "readerpw")
            Return data
        End Function
    End Module

    ''' <summary>The form's own handlers and fields, which are Private, reached by name.</summary>
    Public Module Priv
        Private Const Any As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static

        Public Function CallPrivate(target As Object, name As String, ParamArray args() As Object) As Object
            Dim type As Type = If(TypeOf target Is Type, CType(target, Type), target.GetType())
            Try
                Return type.GetMethod(name, Any).Invoke(If(TypeOf target Is Type, Nothing, target), args)
            Catch ex As TargetInvocationException
                Throw ex.InnerException
            End Try
        End Function

        Public Sub Click(form As Form, handler As String)
            CallPrivate(form, handler, form, EventArgs.Empty)
        End Sub

        Public Function Member(Of T)(target As Object, name As String) As T
            Dim f = target.GetType().GetField(name, Any)
            If f IsNot Nothing Then Return CType(f.GetValue(target), T)
            Return CType(target.GetType().GetProperty(name, Any).GetValue(target), T)
        End Function
    End Module

End Namespace
