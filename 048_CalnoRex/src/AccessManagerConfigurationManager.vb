' Keeps a list of LDAP hosts in an XML file at the path from CvLibraryServerInfo, loading it into
' a DataSet table named LDAPHost on every call. Each public method first gets that table from
' CreateLdapHostTableIfNotExists, which creates and saves an empty table when the file or table is
' absent. The method then reads or changes rows and writes the whole DataSet back. Passwords are
' stored after SimpleCrypt and turned back with the same function when read or compared.
Imports System.IO

Public Class AccessManagerConfigurationManager

    Public Shared Function ReadLDAPHostsListFromXML() As List(Of LdapHostInfo)
        Dim ldapHostInfos As List(Of LdapHostInfo) = New List(Of LdapHostInfo)()
        Dim dt As DataTable = CreateLdapHostTableIfNotExists()
        Try
            ' ExcludeGroups is optional in the file; without the column every host gets an empty
            ' string.
            Dim hasExcludeGroupsInXmlConfig As Boolean = (dt.Columns.Contains("ExcludeGroups"))
            For Each row As DataRow In dt.Rows
                Dim excludeGroups As String = String.Empty
                If (hasExcludeGroupsInXmlConfig) Then
                    ' A value that cannot be cast to String, such as a DBNull cell, is ignored and
                    ' leaves excludeGroups empty.
                    Try
                        excludeGroups = CStr(row("ExcludeGroups"))
                    Catch
                    End Try
                End If
                ' SimpleCrypt undoes itself, so running it on the stored text gives back the plain
                ' password.
                Dim password As String = SimpleCrypt(CStr(row("Password")))
                ldapHostInfos.Add(New LdapHostInfo() With { _
                 .Address = CStr(row("LDAPHostAddress")), _
                 .UserName = CStr(row("Username")), _
                 .Password = password, _
                 .ExcludeGroups = excludeGroups _
                 })
            Next
        Catch ex As Exception
            ' Errors are written to the console and then rethrown unchanged to the caller.
            Console.WriteLine(ex.ToString())
            Throw
        End Try
        Return ldapHostInfos
    End Function

    Public Shared Sub AddLdapHostToXml(ByVal hostInfo As LdapHostInfo)
        Dim dt As DataTable = CreateLdapHostTableIfNotExists()
        Dim row As DataRow = dt.NewRow()
        row("LDAPHostAddress") = hostInfo.Address
        row("Username") = hostInfo.UserName
        row("Password") = SimpleCrypt(hostInfo.Password)
        dt.Rows.Add(row)
        ' Writing the table's DataSet saves every table loaded from the file, not only LDAPHost.
        dt.DataSet.WriteXml(CvLibraryServerInfo.HostConfigurationFilePath)
    End Sub

    Public Shared Function UpdateLdapHostFromXml(ByVal oldHostInfo As LdapHostInfo, ByVal hostInfo As LdapHostInfo) As Boolean
        Dim result As Boolean = False
        Dim dt As DataTable = CreateLdapHostTableIfNotExists()
        For Each row As DataRow In dt.Rows
            ' A row matches when the address, user name and decoded password all equal the old
            ' values, ignoring case; only the first matching row is changed.
            If String.Compare(CStr(row("LDAPHostAddress")), oldHostInfo.Address, True) = 0 AndAlso String.Compare(CStr(row("Username")), oldHostInfo.UserName, True) = 0 AndAlso String.Compare(SimpleCrypt(CStr(row("Password"))), oldHostInfo.Password, True) = 0 Then
                row("LDAPHostAddress") = hostInfo.Address
                row("Username") = hostInfo.UserName
                row("Password") = SimpleCrypt(hostInfo.Password)
                result = True
                Exit For
            End If
        Next
        ' The file is rewritten only when a row was changed, so a failed match leaves it
        ' untouched.
        If result Then
            dt.DataSet.WriteXml(CvLibraryServerInfo.HostConfigurationFilePath)
        End If
        Return result
    End Function

    Private Shared Function CreateLdapHostTableIfNotExists() As DataTable
        Dim recreateTable As Boolean = False
        Dim ds As DataSet = Nothing
        Dim dt As DataTable = Nothing
        ds = New DataSet()
        If File.Exists(CvLibraryServerInfo.HostConfigurationFilePath) Then
            ' An unreadable file is reported to the caller and left as it is.
            ds.ReadXml(CvLibraryServerInfo.HostConfigurationFilePath)
            If Not ds.Tables.Contains("LDAPHost") Then
                recreateTable = True
            End If
        Else
            recreateTable = True
        End If
        If Not recreateTable Then
            dt = ds.Tables("LDAPHost")
        Else
            dt = ds.Tables.Add("LDAPHost")
            dt.Columns.Add("LDAPHostAddress")
            dt.Columns.Add("Username")
            dt.Columns.Add("Password")
            ' The new empty table is saved at once so the file exists for later reads.
            ds.WriteXml(CvLibraryServerInfo.HostConfigurationFilePath)
        End If
        Return dt
    End Function

    Private Shared Function SimpleCrypt(ByVal Text As String) As String
        Dim strPass As String = Nothing
        ' Each character code below 128 gains 128 and each code above 128 loses 128, so 'A' (65)
        ' becomes 193 and 193 becomes 65 again.
        For i As Integer = 1 To Len(Text)
            Dim iVal As Integer = Asc(Mid(Text, i, 1))
            If iVal < 128 Then
                strPass = CStr(iVal + 128)
            ElseIf iVal > 128 Then
                strPass = CStr(iVal - 128)
            End If
            Mid(Text, i, 1) = CStr(Chr(CInt(strPass)))
        Next i
        SimpleCrypt = Text
    End Function

End Class
