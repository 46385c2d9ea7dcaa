Imports System.Data.OleDb
Imports ElvaRiaPackageUtil

''' <summary>
''' Writes the home sync status (HomeStatus bit 1, StatusOnline) of a category, its sub-categories
''' and their records into the library database, and into the in-memory objects.
''' </summary>
Friend Class CvMediaWriter(Of T As ICvdbRecord)
    Implements IDisposable

    Private ReadOnly connection As OleDbConnection

    Public Sub New(ByVal databaseFilePath As String)
        connection = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & databaseFilePath)
        connection.Open()
    End Sub

    Public Sub SetSynchronizeStatusToSelfAndAllChildren(ByVal category As CvCate(Of T), ByVal synchronized As Boolean)
        category.Synchronized = synchronized
        UpdateHomeStatus("CV_Categories", category.ID, category.HomeStatus)
        For Each record As T In category.Records
            record.HomeStatus = If(synchronized, record.HomeStatus Or CvDbConstants.HomeStatus.StatusOnline, record.HomeStatus And Not CvDbConstants.HomeStatus.StatusOnline)
            UpdateHomeStatus("CV_Videos", record.ID, record.HomeStatus)
        Next
        For Each child In category.Children
            SetSynchronizeStatusToSelfAndAllChildren(CType(child, CvCate(Of T)), synchronized)
        Next
    End Sub

    Private Sub UpdateHomeStatus(ByVal table As String, ByVal id As Integer, ByVal homeStatus As Integer)
        Using cmd As New OleDbCommand("UPDATE " & table & " SET HomeStatus=? WHERE ID=?", connection)
            cmd.Parameters.AddWithValue("HomeStatus", homeStatus)
            cmd.Parameters.AddWithValue("ID", id)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        connection.Dispose()
    End Sub
End Class

''' <summary>
''' Brings the records' cached-link status in line with the account's local cache setting: with the
''' local cache off, no record keeps HaveCachedLinks (HomeStatus bit 2).
''' </summary>
Friend Class CvMediaLinkWriter
    Implements IDisposable

    Private ReadOnly connection As OleDbConnection

    Public Sub New(ByVal databaseFilePath As String)
        connection = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & databaseFilePath)
        connection.Open()
    End Sub

    Public Sub UpdateLocalCacheLinks()
        If CvAccountData.OnlineAccount.IsLocalCacheEnabled Then Return
        Dim statusById As New Dictionary(Of Integer, Integer)
        Using cmd As New OleDbCommand("SELECT ID, HomeStatus FROM CV_Videos", connection), reader = cmd.ExecuteReader()
            While reader.Read()
                statusById(CInt(reader("ID"))) = If(IsDBNull(reader("HomeStatus")), 0, CInt(reader("HomeStatus")))
            End While
        End Using
        For Each pair In statusById
            If (pair.Value And CvDbConstants.HomeStatus.HaveCachedLinks) = 0 Then Continue For
            Using cmd As New OleDbCommand("UPDATE CV_Videos SET HomeStatus=? WHERE ID=?", connection)
                cmd.Parameters.AddWithValue("HomeStatus", pair.Value And Not CvDbConstants.HomeStatus.HaveCachedLinks)
                cmd.Parameters.AddWithValue("ID", pair.Key)
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        connection.Dispose()
    End Sub
End Class

''' <summary>
''' HomeStatus bits that the manager sets on a library record.
''' </summary>
Friend Class CvLibraryOnlineDS
    Public Enum RecordHomeStatus
        SyncWithHomeDB = CvDbConstants.HomeStatus.StatusOnline
        ''' <summary>The record's media could not be made available online (first free bit).</summary>
        Unavailable = 32
    End Enum
End Class
