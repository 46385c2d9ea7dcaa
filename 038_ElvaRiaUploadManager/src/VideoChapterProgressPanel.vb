' Shows one table row per chapter of the bound record, with progress, status and an error
' indicator. LoadContent builds the rows and then applies saved chapter errors, file-system checks
' for uploaded or converted output, and cached service states. After that, the handlers added in
' RegisterReceiver push live file states and chapter errors through the same two update methods.
' Those methods share fileInfoRowList and a per-chapter flag in rowUpdateLock, taken under
' rowUpdateSync, so an update that arrives while another is being applied to the same row is
' dropped, not queued.
Imports ElvaRia.Upload.Components
Imports ElvaRia.Upload.Components.Controller.Database
Imports ElvaRia.Upload.Components.Data
Imports ElvaRia.Upload.Components.IPC
Imports ElvaRia.Upload.Components.IPC.ServiceIPC
Imports ElvaRia.Upload.Manager.ServiceIPC
Imports ElvaRiaPackageUtil
Imports ElvaRiaPackageUtil.Log
Imports System.IO
Imports System.Threading

Friend Class VideoChapterProgressPanel
    Inherits ContentPanel
    Implements IWithRecord

    Private Const CHAPTER_UPDATE_WAIT_TIMEOUT = 5000

    ''' <summary>
    ''' Must be set before LoadContent runs, because table setup and every loader enumerate
    ''' Record.Chapters.
    ''' </summary>
    Public Property Record() As ICvdbRecordWithChapter Implements IWithRecord.Record

    'Store rows by id
    Dim rowUpdateLock As New Dictionary(Of Integer, Integer)
    ' Guards the flags: a dictionary value passed ByRef is copied in and out, so Interlocked alone
    ' is not atomic on it.
    Private rowUpdateSync As New Object
    ''' <summary>
    ''' Keyed by chapter ID; the update methods ignore any ID that has no entry here.
    ''' </summary>
    Private fileInfoRowList As New Dictionary(Of Integer, VideoChapterProgressRow)

    Private fileSyncMgr As FileSyncManager
    Private libInfo As ILibraryInfo

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

        libInfo = CvState.LibraryInfo

        ' Disposed in the Disposed handler; LoadStateFromFileSystem uses it to ask whether a
        ' chapter's checksum is already synced.
        fileSyncMgr = New FileSyncManager(CvAccountData.OnlineAccount)

        'Init presentation style
        tblFileInfo.ForeColor = UiCss.NormalTextFontColor

        AddHandler tblFileInfo.CellDoubleClick, AddressOf tblFileInfo_CellDoubleClick
    End Sub

    ''' <summary>
    ''' The order matters: rows must exist before any update, since updates only touch known IDs.
    ''' The file-system pass runs before the cache pass because the cache pass skips rows already
    ''' marked Uploaded or Converted.
    ''' </summary>
    Public Overrides Sub LoadContent()
        MyBase.LoadContent()
        InitializeDataTable()
        LoadErrorState()
        LoadStateFromFileSystem()
        LoadStateFromGlobalCache()

    End Sub

    Protected Overrides Sub RegisterReceiver()
        MyBase.RegisterReceiver()

        Dim rcv As FileStateReceiver = GetServiceInType(Of FileStateReceiver)()
        If rcv IsNot Nothing Then AddHandler rcv.FileStateReceived, AddressOf FileInfoReceiver_OnFileStateReceived

        Dim errRcv As ErrorStateReceiver = GetServiceInType(Of ErrorStateReceiver)()
        If errRcv IsNot Nothing Then AddHandler errRcv.ErrorInfoReceived, AddressOf ErrorReceiver_OnErrorInfoReceived
    End Sub

    ''' <summary>
    ''' Removes the same delegates that RegisterReceiver added, before the base class tears down.
    ''' </summary>
    Protected Overrides Sub UnregisterReceiver()
		Dim rcv As FileStateReceiver = GetServiceInType(Of FileStateReceiver)()
		If rcv IsNot Nothing Then RemoveHandler rcv.FileStateReceived, AddressOf FileInfoReceiver_OnFileStateReceived

		Dim errRcv As ErrorStateReceiver = GetServiceInType(Of ErrorStateReceiver)()
		If errRcv IsNot Nothing Then RemoveHandler errRcv.ErrorInfoReceived, AddressOf ErrorReceiver_OnErrorInfoReceived

		MyBase.UnregisterReceiver()
    End Sub

    ''' <summary>
    ''' Any exception thrown while disposing the sync manager is swallowed, so disposal of the panel
    ''' continues.
    ''' </summary>
    Private Sub VideoChapterProgressPanel_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        Try
            If fileSyncMgr IsNot Nothing Then fileSyncMgr.Dispose()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub tblFileInfo_CellDoubleClick(ByVal sender As Object, ByVal e As XPTable.Events.CellMouseEventArgs)
        Try
            ' Only column index 5 reacts. The log is copied to the temp folder, overwriting an
            ' earlier copy with the same name, and the copy is opened with the shell's associated
            ' program. Any failure is swallowed.
            If e.Cell.Index = 5 Then
                Dim row As VideoChapterProgressRow = e.Cell.Row
                If Not String.IsNullOrEmpty(row.LogFilePath) AndAlso IO.File.Exists(row.LogFilePath) Then
                    Dim tempFilePath = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetFileName(row.LogFilePath))
                    IO.File.Copy(row.LogFilePath, tempFilePath, True)
                    Process.Start(tempFilePath)
                End If
            End If
        Catch ex As Exception

        End Try

    End Sub

    Private Sub FileInfoReceiver_OnFileStateReceived(ByVal sender As Object, ByVal e As FileStateReceivedEventArgs)
        UpdateFileInfoRow(e.FileState)
    End Sub

    Private Sub ErrorReceiver_OnErrorInfoReceived(ByVal sender As Object, ByVal e As ErrorStateReceivedEventArgs)
        Dim errInfo As ProcessError = e.ErrorInfo
        ' Errors for other object kinds, and null payloads, are ignored by this panel.
        If errInfo IsNot Nothing AndAlso errInfo.Object = ProcessError.ErrorObject.Chapter Then
                UpdateFileErrorInfo(e.ErrorInfo)
        End If

    End Sub

    Private Sub InitializeDataTable()
        If Disposing OrElse IsDisposed Then Exit Sub

        ' Number is a 1-based position in the enumeration order of Record.Chapters, so the third
        ' chapter shows 3 whatever its ID is.
        Dim rowSN = 1
        For Each currChapterEntry In Record.Chapters
            Dim currChapter = currChapterEntry.Value
            Dim row = New VideoChapterProgressRow
            With row

                .ID = currChapter.ID
                .Number = rowSN
                .Title = currChapter.Title
                .Status = "Queued"
            End With
            mdlFileData.Rows.Add(row)
            ' Dictionary.Add throws on a repeated key, so chapter IDs must be unique.
            fileInfoRowList.Add(currChapter.ID, row)
            rowSN += 1
        Next

        'Create lock for row updates
        rowUpdateLock = fileInfoRowList.Keys.ToDictionary(Function(key) key)

        For Each currKey In rowUpdateLock.Keys.ToList
            rowUpdateLock(currKey) = 0
        Next

    End Sub

    Private Sub LoadErrorState()
        Try
            Dim errStateReader As New Controller.ProcessErrorStateReader
            Dim errInfoList = errStateReader.GetStatesFromXml

            For Each chapter In Record.Chapters
                Dim chapterId = chapter.Key
                ' Takes the first saved error whose ID matches and whose object kind is Chapter; a
                ' chapter without one is left unchanged.
                Dim errInfo = errInfoList.Where(Function(errState) errState.ID = chapterId AndAlso errState.Object = ProcessError.ErrorObject.Chapter).Select(Function(errState) errState).FirstOrDefault

                If errInfo IsNot Nothing Then
                    UpdateFileErrorInfo(errInfo)
                End If
            Next

        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            LoggerManager(Of ManagerLogger).RecordMessage(ex, Nothing, "{11DC3D58-3F28-493D-9078-383F93B15781}")
        End Try
    End Sub

    ''' <summary>
    ''' Checks run in priority order. Synced at the default online location gives Uploaded;
    ''' otherwise an existing converted file or cached file gives Converted. Chapters without a
    ''' checksum, or with nothing found, keep Queued.
    ''' </summary>
    Private Sub LoadStateFromFileSystem()
		Dim currentState As CvState = CvState.GetCurrentState

		Dim binaryDirPath = currentState.BinaryDirPath
		Dim localTempCacheDirPath = currentState.LocalCacheDirPath
		Dim defaultLocation As DataLocations = currentState.DefaultOnlineLocation

		For Each chapterToChk In Record.Chapters
			Dim chapStatus As String = Nothing
			' UpdateFileInfoRow multiplies by 100, so these chapters show 100.
			Dim chapProgress As Integer = 1

			Dim chapter As CvdbVideoChapter(Of CvdbRecordWithChapter) = chapterToChk.Value

            Dim chapterChecksum As String = chapter.Checksum
            If Not String.IsNullOrEmpty(chapterChecksum) Then
                If (fileSyncMgr.IsDataSync(chapter.Checksum, False, defaultLocation)) Then chapStatus = "Uploaded"
                If String.IsNullOrEmpty(chapStatus) AndAlso File.Exists(FilePathFinder.GetConvertedFilePath(localTempCacheDirPath, chapterChecksum, defaultLocation, ClkPackage.ObjectType.VideoChapter)) Then chapStatus = "Converted"
                If String.IsNullOrEmpty(chapStatus) AndAlso File.Exists(FilePathFinder.GetCachedFilePath(localTempCacheDirPath, chapterChecksum, defaultLocation)) Then chapStatus = "Converted"
            End If

            If Not String.IsNullOrEmpty(chapStatus) Then
				'Create state info
                Dim stateInfo = New ProcessState With {.ID = chapter.ID, .Message = chapStatus, .Progress = chapProgress, .UpdateTime = DateTime.Now}

				'Update
				UpdateFileInfoRow(stateInfo)
			End If
        Next

    End Sub

    Private Sub LoadStateFromGlobalCache()
        For Each videoChapter In Record.Chapters
            Dim chapter As ICvdbChapter = videoChapter.Value

            Dim row As VideoChapterProgressRow = Nothing

            If fileInfoRowList.ContainsKey(chapter.ID) Then
                row = fileInfoRowList(chapter.ID)
                ' Only rows that are still non-empty and not Uploaded or Converted take the cached
                ' state. For example, a Queued row with a cache entry gets the cached message and
                ' progress, while an Uploaded row keeps its status.
                If Not String.IsNullOrEmpty(row.Status) AndAlso Not row.Status.Contains("Uploaded") AndAlso Not row.Status.Contains("Converted") AndAlso
                        CvServiceStateCache.FileStates.ContainsKey(chapter.ID) Then
                    UpdateFileInfoRow(CvServiceStateCache.FileStates(chapter.ID))
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Returns the updated row. It returns Nothing if the ID is unknown, or if another update holds
    ''' this row's flag, in which case the update is skipped.
    ''' </summary>
    Private Function UpdateFileInfoRow(ByVal fileInfo As ProcessState) As VideoChapterProgressRow
        Dim fileID = fileInfo.ID
        Dim row As VideoChapterProgressRow = Nothing

        If fileInfoRowList.ContainsKey(fileID) Then
            row = fileInfoRowList(fileID)

            'Get lock here
            Dim lockGranted = False
            If rowUpdateLock.ContainsKey(fileID) Then
                'Not implement the mutex/wait penalty because there is no such process does the FileState polling
                SyncLock rowUpdateSync
                    ' CompareExchange sets the flag to 1 only if it is currently 0. The result
                    ' equals 0 exactly when this call won the flag.
                    lockGranted = Interlocked.CompareExchange(rowUpdateLock(fileID), 1, 0) = 0
                End SyncLock
            Else
                ' IDs with a row but no flag entry are updated without the flag. After
                ' InitializeDataTable, both dictionaries hold the same keys.
                lockGranted = True
            End If

            If Not lockGranted Then Return Nothing 'Skip this update

            Try
                ' Progress is scaled by 100, so a state with Progress 1 displays 100.
                row.Progress = fileInfo.Progress * 100
                row.Status = fileInfo.Message
            Finally
                SyncLock rowUpdateSync
                    If rowUpdateLock.ContainsKey(fileID) Then Interlocked.Exchange(rowUpdateLock(fileID), 0)
                End SyncLock
            End Try
		End If

		Return row

	End Function

    ''' <summary>
    ''' Uses the same flag protocol and return rules as UpdateFileInfoRow, but sets the error
    ''' indicator, its description and possibly a failure status.
    ''' </summary>
    Private Function UpdateFileErrorInfo(ByVal errState As ProcessError) As VideoChapterProgressRow
		Dim fileID = errState.ID
		Dim row As VideoChapterProgressRow = Nothing

        If fileInfoRowList.ContainsKey(fileID) Then
			row = fileInfoRowList(fileID)

            'Get lock here
            Dim lockGranted = False
            If rowUpdateLock.ContainsKey(fileID) Then
                'Not implement the mutex/wait penalty because there is no such process does the FileState polling
                SyncLock rowUpdateSync
                    lockGranted = Interlocked.CompareExchange(rowUpdateLock(fileID), 1, 0) = 0
                End SyncLock
            Else
                lockGranted = True
            End If

            If Not lockGranted Then Return Nothing 'Skip this update

            Try
                Dim indDesc As String = Nothing

                If String.IsNullOrEmpty(errState.Message) Then
                    indDesc = String.Format("Error occurred while converting this video.{0}", vbCrLf)
                Else
                    indDesc = errState.Message
                End If


                'Check conditions
                Dim logFilePath = GetLogFilePath(errState.LogFilePath)
                ' The double-click hint is added only when a log file actually resolves, and the
                ' row keeps that path for the double-click handler.
                If Not String.IsNullOrEmpty(logFilePath) Then
                    indDesc = String.Format("{0}(Double-click the error icon to open a detailed log of the conversion process, which has failed.)", indDesc)
                    row.LogFilePath = logFilePath
                End If

                ' A repeat of the same description changes nothing, so duplicate error reports do
                ' not reapply the icon or status.
                If Not String.IsNullOrEmpty(indDesc) AndAlso indDesc <> row.IndicatorDescription Then
                    row.Indicator = My.Resources.ConversionResources.CriticalError_02

                    row.IndicatorDescription = indDesc

                    Dim newChapStatus As String = Nothing
                    ' A failure status is derived only while the row is still Queued, so Uploaded
                    ' or Converted rows keep their status. The matches are case-sensitive and
                    ' tried in order. For example, "File missing. Retry" splits to "File missing",
                    ' which becomes "File Missing". The default message contains neither
                    ' "Conversion", "Upload" nor "File", so on its own it leaves Queued in place.
                    If row.Status.Contains("Queued") Then
                        If indDesc.Contains("Conversion") Then
                            newChapStatus = "Conversion Failed"
                        ElseIf indDesc.Contains("Upload") Then
                            newChapStatus = "Upload Failed"
                        ElseIf indDesc.Contains("File") Then
                            Dim tokens = indDesc.Split("."c)

                            If tokens.Count > 0 Then
                                newChapStatus = Threading.Thread.CurrentThread.CurrentCulture.TextInfo.ToTitleCase(tokens(0))
                            End If
                        End If
                    End If

                    If Not String.IsNullOrEmpty(newChapStatus) Then row.Status = newChapStatus
                End If
            Finally
                SyncLock rowUpdateSync
                    If rowUpdateLock.ContainsKey(fileID) Then Interlocked.Exchange(rowUpdateLock(fileID), 0)
                End SyncLock
            End Try
		End If

		Return row

	End Function

    ''' <summary>
    ''' Returns Nothing for an empty input, or when no candidate file exists. With the online
    ''' service installed, only the provided path is tried. Otherwise, a file with the same name in
    ''' the service's video conversion log folder under the database file's directory is preferred,
    ''' with the provided path as fallback. For example, a database in D:\Data and the log a.log
    ''' resolve to D:\Data\Logs\...\Video Conversion Logs\a.log.
    ''' </summary>
    Private Function GetLogFilePath(ByVal providedLogFilePath As String) As String
        If String.IsNullOrEmpty(providedLogFilePath) Then Return Nothing

        Dim logFilePath As String = Nothing
        If libInfo.OnlineServiceInstalled Then
            If File.Exists(providedLogFilePath) Then
                logFilePath = providedLogFilePath
            End If
        Else 'User might observe via ElvaRia Online
			Dim logFileName = Path.GetFileName(providedLogFilePath)

            ' Path errors, such as an invalid database path, are swallowed, and the method returns
            ' whatever was found before the failure.
            Try
                Dim dataDirPath = Path.GetDirectoryName(libInfo.DatabaseFilePath)
                Dim logFilePath2 = Path.Combine(String.Format("{0}\Logs\ElvaRia Online\Service\Video Conversion Logs\", dataDirPath), logFileName)

                If IO.File.Exists(logFilePath2) Then logFilePath = logFilePath2
                If logFilePath Is Nothing AndAlso File.Exists(providedLogFilePath) Then logFilePath = providedLogFilePath
            Catch ex As Exception

            End Try
        End If

        Return logFilePath
    End Function

End Class
