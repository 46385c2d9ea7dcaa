Imports System.Data.OleDb
Imports System.IO
Imports ElvaRiaPackageUtil.Log

''' <summary>
''' Wraps the Jet database at databasePath. GetConnection hands back connections that the caller
''' owns. GetDataOC and ExecuteScalar share the DBCn field, which is opened and closed on each
''' call, so one instance should not serve overlapping calls.
''' </summary>
Public Class Database
    Private databasePath As String = ""

    Public Sub New()

    End Sub

    Public Sub New(ByVal dbPath As String)
        databasePath = dbPath
    End Sub

    Private DBCn As OleDbConnection

    'create a database connection
    Public Function GetConnection() As OleDbConnection
        ' Fails early with the path in the message. The returned connection is not open, and
        ' the caller must open and dispose it.
        If Not File.Exists(databasePath) Then
            Throw New FileNotFoundException(String.Format("Cannot find library database {0}", databasePath))
        End If
        Dim Cn As New OleDbConnection(getConnectionString())
        Return Cn
    End Function

    Public Function getConnectionString() As String
        ' The Jet 4.0 OLE DB provider is available only to 32-bit processes.
        Return "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & databasePath & ";Persist Security Info=False"
    End Function

    Public Function openWithCheck(ByVal cn As OleDbConnection) As Boolean
        ' Open throws on failure instead of returning, so that exception reaches the caller.
        ' The check below only sees connections that opened without error.
        cn.Open()

        If cn.State <> ConnectionState.Open Then
            ' This operation also cannot be completed. Let the user know and abort the entire process.
            LoggerManager(Of CvLogger).RecordMessage(Nothing, "ElvaRia Backup Utility could not connect to ElvaRia database.", "{54DD65F9-A4DA-45B7-AEA7-6EC55AF85F80}") ' 005
            Return False
        End If
        Return True
    End Function

    Public Function checkState(ByVal cn As OleDbConnection) As Boolean
        Try
            ' Any exception while reading State is treated as not open.
            If cn.State = ConnectionState.Open Then Return True Else Return False
        Catch ex As Exception
            Return False
        End Try

    End Function

    'Function  :   [isDatabaseEmpty]
    'Parameters:   n/a 
    '-----------------------------------------------------------------------------
    'Description: This function will check if any data exists in the db
    '-----------------------------------------------------------------------------
    Public Function isDatabaseEmpty() As Boolean
        ' Every failure counts as empty. A missing file, a failed open or a missing
        ' CV_VideoChapters table all return True.
        Dim connection As OleDbConnection = Nothing
        Try
            connection = GetConnection()
            Dim isEmpty As Boolean = True
            Dim sSQL As String = "SELECT count(*) AS totalChapters FROM CV_VideoChapters;"
            connection.Open()
            Dim objCommand As New OleDbCommand(sSQL, connection)
            objCommand.CommandTimeout = 30
            Dim objDA As New OleDbDataAdapter()
            objDA.SelectCommand = objCommand
            Dim objDS As New DataSet()
            objDA.Fill(objDS, "Chapters")
            ' Get the DataTable.
            Dim myTable As DataTable = objDS.Tables("Chapters")
            Try
                ' count(*) yields one row. A null or non-numeric cell throws here, is ignored,
                ' and leaves isEmpty True.
                If CInt(myTable.Rows(0).Item(0)) > 0 Then
                    isEmpty = False
                End If
            Catch ex As Exception
            End Try

            objDS.Dispose()
            objDA.Dispose()
            objCommand.Connection.Close()

            Return isEmpty
        Catch ex As Exception
            Return True
        Finally
            If connection IsNot Nothing Then connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Results go into a table with the given name. The connection is closed before return, so
    ''' the DataSet is disconnected.
    ''' </summary>
    Public Function GetDataOC(ByVal query As String, ByVal table As String) As DataSet
        'open a database connection
        OpenDB()
        Try
            Return GetData(query, table, DBCn)
        Finally
            CloseDB()
        End Try
    End Function

    'execute sql script
    Public Function ExecuteScalar(ByVal sql As String) As Integer
        Dim i As Integer = 0

        ' Finally closes DBCn whether the query succeeds or throws.
        Try
            OpenDB()
            Using cmd = New OleDbCommand(sql, DBCn)
                ' ExecuteScalar gives Nothing when there is no row, so the result stays 0. Any
                ' value that is not an Integer is parsed from its text, and a failed parse
                ' also gives 0. For example, DBNull, "2.5" or "3000000000" all become 0.
                Dim obj As Object = cmd.ExecuteScalar()
                If obj IsNot Nothing Then
                    If TypeOf obj Is Integer Then
                        i = CInt(obj)
                    Else
                        ' try to read the value as an Int32
                        Int32.TryParse(obj.ToString(), i)
                    End If
                End If
            End Using
        Catch ex As Exception
            Throw ex
        Finally
            'close DB
            CloseDB()
        End Try

        Return i
    End Function

    'get data from database thru dataset
    Public Function GetData(ByVal query As String, ByVal table As String, ByVal Cn As OleDbConnection) As DataSet
        ' The caller owns Cn. It is neither opened nor closed here, and Fill opens a closed
        ' connection for the read and then restores its state.
        Dim ds As New DataSet
        Dim da As New OleDbDataAdapter()

        'build the cmd object
        Dim cmd As New OleDbCommand(query, Cn)

        'get data 
        cmd.CommandTimeout = 30
        da.SelectCommand = cmd
        da.Fill(ds, table)
        Return ds
    End Function

    'open DB 
    Public Function OpenDB() As Boolean
        ' Any failure, including the FileNotFoundException from GetConnection, is logged and
        ' returned as False rather than thrown.
        Try
            ' Each call replaces DBCn without closing the previous connection, so every OpenDB
            ' must be paired with a CloseDB.
            DBCn = GetConnection()
            DBCn.Open()
        Catch
            ' This operation also cannot be completed. Let the user know and abort the entire process.
            LoggerManager(Of CvLogger).RecordMessage(Nothing, "ElvaRia Backup Utility was unable to open ElvaRia database.", "{007779F8-A1F9-4BAD-AEC8-6930E070B304}") ' 002
            Return False
        End Try
        Return True
    End Function

    'close DB
    Public Sub CloseDB()
        ' Errors are swallowed so that CloseDB can run from Finally blocks without replacing
        ' the exception already in flight.
        Try
            If Not DBCn Is Nothing Then
                DBCn.Close()
                DBCn.Dispose()
            End If
        Catch ex As Exception
            ' Don't worry. Just ignore the error. It doesn't mean anything anyway.
        End Try
    End Sub
End Class
