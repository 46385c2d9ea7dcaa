Imports ElvaRiaPackageUtil
Imports System.Reflection
Friend Class LibraryInfoReader
    Private Shared netUtil As New CvNetEx

    ''' <summary>
    ''' Any exception from the server check is swallowed and reported as False, unlike the two path
    ''' properties below, which let exceptions propagate.
    ''' </summary>
    Public Shared ReadOnly Property IsLibraryServer() As Boolean
        Get
            Try
                Return netUtil.IsLocalLibraryServer()
            Catch ex As Exception
                ' ignore
                Return False
            End Try
        End Get
    End Property

    Public Shared ReadOnly Property DatabaseFilePath() As String
        Get
            Return netUtil.GetLibraryServerDatabasePath()
        End Get
    End Property

    Public Shared ReadOnly Property BinaryDirPath() As String
        Get
            Return netUtil.GetLibraryServerDataPath()
        End Get
    End Property

    Public Shared Function GetProductName() As String
        Return "ElvaRia Publisher"
    End Function

    ''' <summary>
    ''' Returns the first AssemblyCopyrightAttribute found, or Nothing when the entry assembly has
    ''' none.
    ''' </summary>
    Public Shared Function GetCopyrightInfo() As String
        Dim attributes() As Object = Assembly.GetEntryAssembly().GetCustomAttributes(True)

        For Each current As Object In attributes
            If TypeOf current Is AssemblyCopyrightAttribute Then
                Dim ct As AssemblyCopyrightAttribute = CType(current, AssemblyCopyrightAttribute)
                Return ct.Copyright
            End If
        Next current

        Return Nothing
    End Function

    Public Shared Function GetLibraryVersion() As Version
        ' The Version constructor throws if ProductVersion is not a dotted numeric string.
        Return New Version(Application.ProductVersion)
    End Function

End Class
