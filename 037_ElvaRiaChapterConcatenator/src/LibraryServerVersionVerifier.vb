' Decides whether the library server recorded in the database matches this application. Both
' public checks first confirm, through the connection schema, that a CV_Versions table exists.
' They then read the newest Version row for the server service component. Compatible compares that
' value segment by segment against a minimum version string. CheckCompatibility compares it with
' the entry assembly's product version on major, minor and build only. Each query opens its own
' connection obtained from Database.
Imports System.Data.OleDb
Imports System.Reflection
Imports System.Diagnostics

Class LibraryServerVersionVerifier
    ''' <summary>
    ''' Minimum server version that Compatible falls back to when the caller passes an empty
    ''' compatible version.
    ''' </summary>
    Public Const COMPATIBLE_SERVER_VERSION As String = "1.8.0.8"
    Private Const SERVER_SERVICE_COMPONENT_NAME As String = "ElvaRiaServerService.exe"

    Private strDbFilePath As String = Nothing
    Public Property LibraryDatabaseFilePath() As String
        Get
            Return strDbFilePath
        End Get
        Set(ByVal value As String)
            strDbFilePath = value
        End Set
    End Property

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal lpStrDbFilePath As String)
        Me.New()

        strDbFilePath = lpStrDbFilePath
    End Sub

    Public Function Compatible(ByRef lpStrCurrentServerVersion As String, ByRef lpStrCompatibleServerVersion As String) As Boolean
        ' set compatible version of this library by default
        If String.IsNullOrEmpty(lpStrCompatibleServerVersion) Then lpStrCompatibleServerVersion = LibraryServerVersionVerifier.COMPATIBLE_SERVER_VERSION

        ' set more stricter condition to verify compatibility - if versions table not exist, assume incompatibilility
        If Not VersionTableExists() Then Return False

        lpStrCurrentServerVersion = GetServerVersion()

        ' A Nothing server version compares as -1 against the non-empty required version, so the
        ' result is False.
        Return CompareVersion(lpStrCurrentServerVersion, lpStrCompatibleServerVersion) >= 0
    End Function

    Public Enum LibraryManagerVersionStatus
        Unknown = 0
        Newer = 1
        Older = 2
        Same = 3
    End Enum
    ''' <summary>
    ''' Both strings are outputs. The manager version is always filled, while the server version
    ''' stays Nothing when the method returns Unknown early, because no table or no version row
    ''' exists.
    ''' </summary>
    Public Function CheckCompatibility(ByRef libraryManagerVersion As String, ByRef libraryServerServiceVersion As String) As LibraryManagerVersionStatus
        Dim resStatus As LibraryManagerVersionStatus = LibraryManagerVersionStatus.Unknown
        Dim serverVersion As String = Nothing

        Dim libraryManagerFullVersion As Version = GetLibraryManagerVersion
        Dim libraryManagerSimplifiedVersion As New Version(libraryManagerFullVersion.Major, libraryManagerFullVersion.Minor, libraryManagerFullVersion.Build)
        libraryManagerVersion = String.Format("{0}.{1}.{2}", libraryManagerSimplifiedVersion.Major, libraryManagerSimplifiedVersion.Minor, libraryManagerSimplifiedVersion.Build)

        libraryServerServiceVersion = Nothing

        ' checks if versions table exists in the database
        If Not VersionTableExists() Then Return resStatus

        serverVersion = GetServerVersion()
        If String.IsNullOrEmpty(serverVersion) Then Return resStatus

        Dim serverFullVersion As New Version(serverVersion)
        Dim serverSimplifiedVersion As New Version(serverFullVersion.Major, serverFullVersion.Minor, serverFullVersion.Build)
        libraryServerServiceVersion = String.Format("{0}.{1}.{2}", serverSimplifiedVersion.Major, serverSimplifiedVersion.Minor, serverSimplifiedVersion.Build)

        ' Version comparison is component-wise, and these three branches cover every outcome, so
        ' Unknown comes only from the early returns.
        If libraryManagerSimplifiedVersion = serverSimplifiedVersion Then
            ' library manager app and server service version are same
            resStatus = LibraryManagerVersionStatus.Same
        ElseIf libraryManagerSimplifiedVersion > serverSimplifiedVersion Then
            ' library manager app version is newer compare to server service version
            resStatus = LibraryManagerVersionStatus.Newer
        ElseIf libraryManagerSimplifiedVersion < serverSimplifiedVersion Then
            ' library manager app version is older compare to server service version
            resStatus = LibraryManagerVersionStatus.Older
        End If

        Return resStatus
    End Function

    Private Function VersionTableExists() As Boolean
        Dim dbManager As New Database()
        Using cnCatalog As OleDbConnection = dbManager.GetConnection()
            cnCatalog.Open()

            ' checks if 'CV_Versions' table exists in the database
            Dim stSchema As DataTable = cnCatalog.GetSchema("tables")

            ' GetSchema returns a detached DataTable, so the connection can be closed before its
            ' rows are scanned.
            cnCatalog.Close()

            If Not stSchema Is Nothing AndAlso stSchema.Rows.Count > 0 Then
                For Each sttRow As DataRow In stSchema.Rows
                    ' Rows whose TABLE_NAME is DBNull or not a string are skipped rather than
                    ' cast.
                    If Not TypeOf sttRow("TABLE_NAME") Is DBNull AndAlso _
                       TypeOf sttRow("TABLE_NAME") Is String AndAlso _
                       CType(sttRow("TABLE_NAME"), String) = "CV_Versions" Then
                        Return True
                    End If
                Next
            End If
        End Using

        Return False
    End Function

    Private Function GetServerVersion() As String
        Dim strServerVersion As String = Nothing
        Dim dbManager As New Database
        Using cnCatalog As OleDbConnection = dbManager.GetConnection()
            ' only latest server version will be compared

            Dim strSearch As String = String.Format("SELECT Version FROM CV_Versions WHERE ID IN (SELECT MAX(ID) FROM CV_Versions WHERE Component='{0}');", LibraryServerVersionVerifier.SERVER_SERVICE_COMPONENT_NAME)
            Using cmdRequest As New OleDbCommand(strSearch, cnCatalog)
                cnCatalog.Open()

                ' ExecuteScalar returns Nothing when no row matches, which leaves the result as
                ' Nothing for callers to treat as unknown.
                Dim objVersion As Object = cmdRequest.ExecuteScalar()
                If Not objVersion Is Nothing Then
                    strServerVersion = CType(objVersion, String).Trim()
                End If
            End Using
        End Using

        Return strServerVersion
    End Function

    ''' <summary>
    ''' Returns 1, 0 or -1. An empty string ranks below any non-empty one, and two empty strings are
    ''' equal.
    ''' </summary>
    Private Function CompareVersion(ByVal strVersion1 As String, ByVal strVersion2 As String) As Integer
        If String.IsNullOrEmpty(strVersion1) Then
            If Not String.IsNullOrEmpty(strVersion2) Then
                Return -1
            Else
                Return 0
            End If
        End If
        If String.IsNullOrEmpty(strVersion2) Then
            Return 1
        End If

        Dim strVer1 As String() = strVersion1.Split(New Char() {"."c})
        Dim strVer2 As String() = strVersion2.Split(New Char() {"."c})
        Dim ndx As Integer = 0

        If strVer1.Length = 0 AndAlso strVer2.Length = 0 Then
            Return 0
        End If
        If strVer1.Length = 0 AndAlso strVer2.Length > 0 Then
            Return -1
        End If
        If strVer1.Length > 0 AndAlso strVer2.Length = 0 Then
            Return 1
        End If

        If strVer1.Length < strVer2.Length Then
            ndx = strVer2.Length
        Else
            ndx = strVer1.Length
        End If

        For num As Integer = 0 To ndx - 1
            Dim ver1 As Integer = 0
            Dim ver2 As Integer = 0

            If num < strVer1.Length Then
                ' Segments are compared as integers, not text, so "1.10" is greater than "1.9".
                ' CInt throws on a non-numeric segment.
                ver1 = CInt(strVer1(num))
            End If
            If num < strVer2.Length Then
                ver2 = CInt(strVer2(num))
            End If

            If ver1 > ver2 Then
                Return 1
            End If
            If ver1 < ver2 Then
                Return -1
            End If
        Next

        Return 0
    End Function

    Private Function GetLibraryManagerVersion() As Version
        Dim managerVersion As Version

        ' Reads the product version from the entry assembly's file version resource rather than
        ' from its assembly version.
        Dim versionInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo( _
                                            Assembly.GetEntryAssembly().Location)
        managerVersion = New Version(versionInfo.ProductVersion)

        Return managerVersion
    End Function

End Class
