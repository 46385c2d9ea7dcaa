' Writes a record's home status back to the library database through the data source's raw video
' table.
Imports ElvaRia.Data.Local
Imports ElvaRiaPackageUtil
Imports ElvaRiaPackageUtil.CvDbConstants

Module CvLibraryDataSourceUpdate
    <Obsolete("Don't use this class. It is not good for data sync.")>
    Public Function UpdateHomeStatus(ByVal datasource As CvLibraryDataSource, ByVal recordId As Integer, ByVal homeStatus As HomeStatus, ByVal dbConn As Database) As HomeStatus
        Dim dbTableName As String = datasource.RawData.CV_Videos.TableName
        Dim videoRow As ElvaRiaVideo.CV_VideosRow = datasource.RawData.CV_Videos.FirstOrDefault(Function(r As ElvaRiaVideo.CV_VideosRow) r.ID = recordId)
        If videoRow Is Nothing Then
            ' An id with no matching row returns Nothing and leaves both the table and the
            ' database unchanged.
            Return Nothing
        Else
            ' The row is changed in memory first, then dbConn.Update pushes the CV_Videos table of
            ' RawData to the database by its table name.
            videoRow.HomeStatus = homeStatus
            dbConn.Update(datasource.RawData, dbTableName)
            Return homeStatus
        End If
    End Function

    <Obsolete("Don't use this class. It is not good for data sync.")>
    Public Sub UpdateDataSourceLastWriteTime(ByVal datasource As CvLibraryDataSource)
        Dim databaseFile As New IO.FileInfo(datasource.DatabaseFilePath)
    End Sub
End Module
