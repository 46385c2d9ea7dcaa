' Runs OleDb commands with a 50-second timeout, either as a non-query, as a single-value query or
' as a table fill. The first two open a closed connection for the call and close it again in
' Finally, leaving open any connection the caller opened.
Imports System.Data.OleDb

Friend Class DatabaseUtil
    Private Const SELECT_CMD_TIMEOUT As Integer = 50

    ' execute non-query command such as UPDATE, INSERT, etc.
    Public Shared Function ExecuteNonQuery(ByVal query As String, ByVal dbConn As OleDbConnection) As Integer
        Using cmd As New OleDbCommand(query, dbConn)
            cmd.CommandTimeout = SELECT_CMD_TIMEOUT
            ' True means the caller already opened the connection, so it is neither opened nor
            ' closed here.
            Dim canCloseConn As Boolean = (dbConn.State = ConnectionState.Open)
            Try
                If (Not canCloseConn) Then
                    dbConn.Open()
                End If
                Return cmd.ExecuteNonQuery()
            Catch ex As Exception
                Throw ex
            Finally
                If (Not canCloseConn) Then
                    dbConn.Close()
                End If
            End Try
        End Using
    End Function

    ' execute sql query that returns single value
    Public Shared Function ExecuteScalar(Of TRETURN)(ByVal query As String, ByVal dbConn As OleDbConnection) As TRETURN
        Using cmd As New OleDbCommand(query, dbConn)
            cmd.CommandTimeout = SELECT_CMD_TIMEOUT
            Dim canCloseConn As Boolean = (dbConn.State = ConnectionState.Open)
            Try
                If (Not canCloseConn) Then
                    dbConn.Open()
                End If
                Dim returnObj As Object = cmd.ExecuteScalar()
                ' A query with no result row yields Nothing, which becomes the default of TRETURN,
                ' such as 0 for Integer.
                If (returnObj Is Nothing) Then Return Nothing

                Return CType(returnObj, TRETURN)
            Catch ex As Exception
                Throw ex
            Finally
                If (Not canCloseConn) Then
                    dbConn.Close()
                End If
            End Try
        End Using
    End Function

    ' execute select command and put returned records into destination table
    Public Shared Function FillData(ByVal tableName As String, ByVal query As String, ByVal destDs As DataSet, ByVal dbConn As OleDbConnection) As Integer
        ' The data adapter opens and closes a closed connection itself; Fill returns the number of
        ' rows added to the table named tableName and creates that table if it is absent.
        Using selCmd As New OleDbCommand(query, dbConn)
            selCmd.CommandTimeout = SELECT_CMD_TIMEOUT
            Using da As New OleDbDataAdapter()
                da.SelectCommand = selCmd
                Return da.Fill(destDs, tableName)
            End Using
        End Using
    End Function

End Class
