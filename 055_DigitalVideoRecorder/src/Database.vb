' Gives access to a Jet OLE DB database file whose path is fixed at construction. getConnection
' returns a fresh unopened connection that callers open, for example through openWithCheck, and
' dispose themselves. OpenDB and CloseDB instead manage the single shared DBCn field, and
' GetDataOC runs its query on that field. Most failures are shown to the user in a message box and
' turned into False, Nothing or True rather than thrown; exceptions from GetDataOC's Fill
' propagate.
Imports System.Data.OleDb

Public Class Database

    ''' <summary>
    ''' Used both for the file existence check and as the Data Source in the connection string.
    ''' </summary>
    Private databasePath As String
    ''' <summary>
    ''' Shared connection; each OpenDB call replaces it with a new connection and CloseDB closes and
    ''' disposes it.
    ''' </summary>
    Private DBCn As OleDbConnection

    Public Sub New(ByVal dbPath As String)

        Me.databasePath = dbPath


    End Sub

    ''' <summary>
    ''' Shows an error and returns Nothing when the file is missing, so callers must check the
    ''' result; otherwise the connection is returned unopened.
    ''' </summary>
    Public Function getConnection() As OleDb.OleDbConnection

        If Not System.IO.File.Exists(Me.databasePath) Then
            MsgBox("ElvaRia Library could not locate the library database. Error: -1150" & vbCr & vbCr & "It should be located at: " & vbCr & Me.databasePath & vbCr & vbCr & "Please report this error to your system administrator." & vbCr & vbCr & "For more information please visit the ElvaRia Support website", MsgBoxStyle.Critical, "ElvaRia Library")
            Return Nothing
        End If

        Return New OleDb.OleDbConnection(getConnectionString())

    End Function

    Public Function getConnectionString() As String

        Return "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Me.databasePath & ";Persist Security Info=False"

    End Function

    ''' <summary>
    ''' Any exception from Open, or a state other than Open afterwards, shows a message and gives
    ''' False.
    ''' </summary>
    Public Function openWithCheck(ByVal cn As OleDbConnection) As Boolean

        Try
            cn.Open()
        Catch ex As Exception
            MsgBox("ElvaRia Library was unable to open the ElvaRia Library Server database at the following location:" & vbCrLf & vbCrLf & Me.databasePath & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, "ElvaRia Library")
            Return False
        End Try

        If cn.State <> ConnectionState.Open Then
            MsgBox("ElvaRia Library could not connect to the library database. Error: -1100" & vbCr & vbCr & "Please contact your system administrator", MsgBoxStyle.Critical, "ElvaRia Library")
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' A Nothing connection throws inside the Try and gives False, as does any state other than
    ''' Open.
    ''' </summary>
    Public Function checkState(ByVal cn As OleDbConnection) As Boolean

        Try
            If cn.State = ConnectionState.Open Then
                Return True
            End If

            Return False

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Counts the rows of CV_VideoChapters. Any failure reports the database as empty: a missing
    ''' file makes getConnection return Nothing, and cn.Open then throws into the outer Catch, which
    ''' returns True.
    ''' </summary>
    Public Function isDatabaseEmpty() As Boolean
        Dim cn As OleDb.OleDbConnection = Nothing

        Try

            cn = getConnection()

            Dim isEmpty As Boolean = True

            Dim selectSQL As String = "SELECT count(*) AS totalChapters " & _
            "FROM CV_VideoChapters;"

            cn.Open()

            Dim chapterCmd As OleDbCommand = New OleDbCommand(selectSQL, cn)
            chapterCmd.CommandTimeout = 30

            Dim chapterAdapter As New OleDbDataAdapter
            chapterAdapter.SelectCommand = chapterCmd
            Dim chapterDS As New DataSet
            chapterAdapter.Fill(chapterDS, "Chapters")

            Dim chapterDT As DataTable
            chapterDT = chapterDS.Tables("Chapters")

            ' A count that cannot be read as an integer leaves isEmpty at True.
            Try
                Dim total As Integer = CInt(chapterDT.Rows(0).Item(0))
                If total > 0 Then
                    isEmpty = False
                End If
            Catch ex As Exception

            End Try

            chapterDS.Dispose()
            chapterAdapter.Dispose()
            ' The command's connection is cn, so this closes it; the Finally block then disposes
            ' it.
            chapterCmd.Connection.Close()

            Return isEmpty

        Catch ex As Exception
            Return True
        Finally
            If cn IsNot Nothing Then cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Runs query as given and fills it into a table with the given name. Exceptions from Fill
    ''' propagate after CloseDB has run.
    ''' </summary>
    Public Function GetDataOC(ByVal query As String, ByVal table As String) As DataSet
        Dim ds As New DataSet
        OpenDB()
        Try
            Dim com As New OleDbCommand(query, DBCn)
            com.CommandTimeout = 30

            Dim da As New OleDbDataAdapter
            da.SelectCommand = com
            da.Fill(ds, table)
        Finally
            CloseDB()
        End Try

        Return ds
    End Function

    ''' <summary>
    ''' Each call assigns a new connection to DBCn and opens it. A missing file makes getConnection
    ''' show its message and return Nothing, so Open then throws and a second message is shown
    ''' before False is returned.
    ''' </summary>
    Public Function OpenDB() As Boolean
        Try
            DBCn = getConnection()
            DBCn.Open()
        Catch ex As Exception
            MsgBox("ElvaRia Library was unable to open the ElvaRia Library Server database at the following location:" & vbCrLf & vbCrLf & Me.databasePath & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, "ElvaRia Library")
            Return False

        End Try

        Return True
    End Function

    ''' <summary>
    ''' Errors from Close or Dispose are swallowed, so calling this from a Finally block cannot
    ''' raise. DBCn still refers to the disposed connection afterwards.
    ''' </summary>
    Public Sub CloseDB()
        Try
            If Not DBCn Is Nothing Then
                DBCn.Close()
                DBCn.Dispose()
            End If
        Catch ex As Exception

        End Try

    End Sub

End Class
