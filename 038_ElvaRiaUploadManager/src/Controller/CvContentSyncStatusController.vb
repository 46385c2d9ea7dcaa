' Changes whether a category of video records, or a single record, is synchronized with the home
' database. Each public entry point packs the target and the flag into a two-element array and
' hands it either to Run on the caller's thread or to Start from the ThreadController base. Run
' unpacks the array, dispatches on the target's type, and raises started, finished or aborted. For
' a single record it opens a data source and writes the home status flags; when synchronizing, it
' also clears leftover error-state files and broken-data marks for the record's chapters.
Imports ElvaRia.Upload.Components.IPC
Imports ElvaRia.Upload.Components.Controller.Database
Imports ElvaRiaPackageUtil

Imports System.Runtime.InteropServices


Namespace Controller
  Friend Class CvContentSyncStatusController
    Inherits CvManagerThreadController

    Public Sub New(ByVal parentProvider As IServiceProvider)
      MyBase.New(parentProvider)
    End Sub

    Public Sub ChangeCategoryContentSyncStatus(ByVal category As CvCate(Of CvdbRecordWithChapter), ByVal sync As Boolean)
      Run(New Object() {category, sync})
    End Sub

    Public Sub ChangeCategoryContentSyncStatusAsync(ByVal category As CvCate(Of CvdbRecordWithChapter), ByVal sync As Boolean)
      Start(New Object() {category, sync})
    End Sub

    Public Sub ChangeRecordContentSyncStatus(ByVal record As CvdbRecordWithChapter, ByVal sync As Boolean)
      Run(New Object() {record, sync})
    End Sub

    Public Sub ChangeRecordContentSyncStatusAsync(ByVal record As CvdbRecordWithChapter, ByVal sync As Boolean)
      Start(New Object() {record, sync})
    End Sub

    Protected Overrides Sub Run(ByVal parameter As Object)
      Try
        Me.OnProcedureStarted(EventArgs.Empty)

        ' Element 0 is the category or record and element 1 is the sync flag; any other target
        ' type matches neither branch below, yet the finished event is still raised.
        Dim parameterArray As Object() = DirectCast(parameter, Object())

        Dim contentData As Object = parameterArray(0)
        Dim allSync As Boolean = CBool(parameterArray(1))

        If TypeOf contentData Is CvCate(Of CvdbRecordWithChapter) Then
          ChangeCategoryStatus(DirectCast(contentData, CvCate(Of CvdbRecordWithChapter)), allSync)
        ElseIf TypeOf contentData Is CvdbRecordWithChapter Then
          ChangeRecordStatus(DirectCast(contentData, CvdbRecordWithChapter), allSync)
        End If

        OnProcedureFinished(New CvContentSyncStatusChangedEventArgs() With {.ContentData = contentData})
      Catch ex As Exception
        ' Any failure, including a bad array cast, ends in the aborted event instead of
        ' propagating to the caller.
        Me.OnProcedureAborted(New CvEventArgs(Nothing, ex))
      End Try
    End Sub

    Private Sub ChangeCategoryStatus(ByVal category As CvCate(Of CvdbRecordWithChapter), ByVal allSync As Boolean)
      If allSync Then
        category.SynchronizeAllWithHome()
      Else
        category.DesynchronizeAllWithHome()
      End If
    End Sub

    Private Sub ChangeRecordStatus(ByVal record As CvdbRecordWithChapter, ByVal allSync As Boolean)
      If allSync Then
        ' Synchronizing also clears the compression error flag, while desynchronizing leaves it as
        ' it is.
        record.CompressError = False
        record.Synchronized = True
      Else
        record.Synchronized = False
      End If

      Dim libraryDS As CvLibraryDataSource = Nothing
      Try
        libraryDS = CvLibraryData.CreateDataSource()
        ' Loads the record's content into the data source, whose chapter rows RemoveBrokenFiles
        ' reads later.
        libraryDS.LoadRecordContent(record.ID)

        ' The SyncWithHomeDB status mirrors the flag; only when synchronizing is the Unavailable
        ' status also cleared and the cleanup run.
        libraryDS.UpdateRecordHomeStatus(record.ID, CvLibraryOnlineDS.RecordHomeStatus.SyncWithHomeDB, allSync)
        If allSync Then
          libraryDS.UpdateRecordHomeStatus(record.ID, CvLibraryOnlineDS.RecordHomeStatus.Unavailable, False)

          RemoveErrorStateFiles(record)
          RemoveBrokenFiles(record, libraryDS)
        End If
      Finally
        ' The data source is disposed even when loading or an update throws, and the exception
        ' then reaches Run.
        If libraryDS IsNot Nothing Then
          libraryDS.Dispose()
        End If
      End Try
    End Sub

    Private Sub RemoveErrorStateFiles(ByVal record As CvdbRecordWithChapter)
      Try
        Dim errorStorageDir As String = Components.IPC.ServiceIPC.ProcessErrorStateSerializer.StorageDirPath
        ' With no configured or existing error-state directory, there is nothing to delete.
        If String.IsNullOrWhiteSpace(errorStorageDir) OrElse Not IO.Directory.Exists(errorStorageDir) Then
          Return
        End If

        For Each chapter As ICvdbChapter In record.Chapters.Values
          ' Each chapter has its own handler, so one undeletable file is logged and the remaining
          ' files are still tried.
          Try
            Dim errorStateFilePath As String = Components.IPC.ServiceIPC.ProcessErrorStateSerializer.GetStateFilePath(chapter.ID)
            If (Not String.IsNullOrWhiteSpace(errorStateFilePath)) AndAlso IO.File.Exists(errorStateFilePath) Then
              IO.File.Delete(errorStateFilePath)
            End If
          Catch ex As Exception
            Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, String.Format("Failed to remove error state file for a chapter '{0}'.", chapter.Title), "{7ADF1F9A-BED1-4974-A09B-86CBF41D9826}")
          End Try
        Next
      Catch ex As Exception
        Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, String.Format("Failed to remove error state files for a video '{0}'.", record.Title), "{9A871DFB-1880-41BB-AFC3-7CA964440710}")
      End Try
    End Sub

    Private Sub RemoveBrokenFiles(ByVal record As CvdbRecordWithChapter, ByVal datasource As CvLibraryDataSource)
      Dim brokenManager As BrokenDataManager = GetServiceInType(Of BrokenDataManager)()
      Try
        ' Collects the checksums of the chapter rows for this record, deduplicated so each media
        ' entry is reset once; the query only executes inside the loop, under the Try.
        Dim affectedMediaIDs As IEnumerable(Of String) = (From chapterRow As ElvaRiaVideo.CV_VideoChaptersRow _
                                                   In datasource.RawData.CV_VideoChapters _
                                                   Where chapterRow.VideoID = record.ID _
                                                   Select chapterRow.Checksum).Distinct

        For Each checkSum As String In affectedMediaIDs
          If Not String.IsNullOrWhiteSpace(checkSum) Then
            ' Blank checksums are skipped; for the rest, False is passed to the broken-data
            ' manager, and any failure is logged rather than thrown.
            brokenManager.SetDataStatus(checkSum, False)
          End If
        Next
      Catch ex As Exception
        Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, String.Format("Failed to reset conversion error state for a video '{0}'.", record.Title), "{1A727007-3491-41F0-A1A5-E761A23C25B6}")
      End Try
    End Sub

  End Class
End Namespace
