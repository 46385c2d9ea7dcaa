Option Explicit On

Imports System.IO
Imports System.Threading
Imports System.Data.OleDb
Imports ElvaRia.Components.MediaEditor
Imports ElvaRia.Data.Local
Imports ElvaRia.Data.Local.Models
Imports ElvaRiaPackageUtil.Log
Imports OBLETRA
Imports OBLETRA.Utility

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form
    Implements IServiceProvider, IProgressMonitor

#Region "Constructors and Destructors"

#End Region

#Region "Variables and Properites"

#End Region

#Region "Methods"

    'Utility method for removing a file when required
    Private Sub DeleteFile(ByVal filePath As String)
        ' Null or empty paths are ignored. Any IO error is logged under this id and not rethrown,
        ' so callers continue.
        Try
            If String.IsNullOrEmpty(filePath) Then
                Return
            End If

            If File.Exists(filePath) Then
                ' The file is set to Normal first because read-only files cannot be deleted
                ' otherwise.
                File.SetAttributes(filePath, FileAttributes.Normal)
                File.Delete(filePath)
            End If
        Catch ex As Exception
            LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{93926383-8A87-42A3-BF03-793F6D0CC607}")
        End Try
    End Sub

    ''' <summary>
    ''' Removes merged chapters from the video table after video chapters have been merged.
    ''' </summary>
    ''' <param name="videoDBRecordID"></param>
    ''' <param name="chapterDBRecordIds"></param>
    ''' <param name="silentMode"></param>
    ''' <remarks></remarks>
    Private Sub RemoveChapters(ByVal videoDBRecordID As Integer, ByVal chapterDBRecordIds() As Integer, Optional ByVal silentMode As Boolean = False)
        'Sql statement to be used
        Dim sqlStatement As String

        'Database object
        Dim db As New Database

        Dim dbConnection As System.Data.OleDb.OleDbConnection = db.GetConnection()
        Dim dataSource = IServiceProviderExtension.GetService(Of DirectLibraryDataSource)(Me)

        ' In silent mode this stays 0, which is never MsgBoxResult.Cancel, so the deletion runs
        ' with no prompt and no selection check.
        Dim confirmationOfDeletion As Integer
        If Not silentMode Then
            ' The prompt counts the grid's selected rows, but the deletion itself works only from
            ' chapterDBRecordIds, so the two counts can differ.
            If dgvVideos.SelectedRows.Count > 0 Then
                If dgvVideos.SelectedRows.Count > 1 Then
                    ' The style flags are added as integers to combine them. The result is
                    ' compared against Cancel further down.
                    confirmationOfDeletion = CInt(Me.ShowMessageBox("Are you sure you want to delete these " & CStr(dgvVideos.SelectedRows.Count) & " chapters?", CType(CInt(MsgBoxStyle.Question) + CInt(MsgBoxStyle.OkCancel), MsgBoxStyle), Me.Text))
                Else
                    confirmationOfDeletion = CInt(Me.ShowMessageBox("Are you sure you want to delete this chapter?", CType(CInt(MsgBoxStyle.Question) + CInt(MsgBoxStyle.OkCancel), MsgBoxStyle), Me.Text))
                End If
            Else
                ' With nothing selected, a non-silent call returns here and no files or records
                ' are touched.
                Me.ShowMessageBox("Please select the chapter you wish to delete and then click the Delete button", MsgBoxStyle.Information, Me.Text)
                Return
            End If
        End If

        'Proceed if user has agreed to delete the chapters
        If confirmationOfDeletion <> MsgBoxResult.Cancel Then
            'All chapters to update
            Dim updatingDBRecordsForChaptersRemoved As New List(Of Integer)

            'Transaction parameter list that will be processed to make a complete transaction
            Dim deletionTransactionParameters As New OleDbTransactionParameter

            ' This one Try covers the whole loop. An error on any chapter skips the remaining
            ' chapters and the batched deletes, and shows the -1530 message instead.
            Try
                'Iterate chapters to remove
                For Each chapterDBRecordId In chapterDBRecordIds
                    Try
                        updatingDBRecordsForChaptersRemoved.Add(chapterDBRecordId)
                    Catch
                        'Do nothing.  Exception may occur when element is already added to the list
                    End Try

                    'Get the vid file path to use later, when calling RemoveChapters method.
                    sqlStatement = "SELECT * FROM CV_VideoChapters WHERE ID = " & chapterDBRecordId.ToString & ";"
                    Dim dbCommand As New OleDbCommand(sqlStatement, dbConnection)
                    ' Each chapter lookup times out after 30 seconds.
                    dbCommand.CommandTimeout = 30

                    Dim dbDataAdapter As New OleDbDataAdapter() With {
                        .SelectCommand = dbCommand
                    }

                    Dim resultSet As New DataSet
                    ' "Resources" is only the key used to read the table back on the next lines.
                    dbDataAdapter.Fill(resultSet, "Resources")

                    Dim resultTable As DataTable = resultSet.Tables("Resources")

                    ' A chapter id with no row deletes no files and queues no statements.
                    If resultTable.Rows.Count > 0 Then
                        Dim dr As DataRow = resultTable.Rows(0)

                        ' The media path is DataPath & "Files\" & ID & FileExtension. DataPath
                        ' must end with a separator and FileExtension must include its dot. For
                        ' example, "C:\Data\", 42 and ".mp4" give "C:\Data\Files\42.mp4".
                        Dim vidfile As New System.IO.FileInfo(DataPath & "Files\" & dr("ID") & dr("FileExtension"))
                        ' Files are deleted here, inside the loop, before the queued database
                        ' deletes run. If the transaction later fails, the records remain but
                        ' these files are already gone.
                        If vidfile.Exists() Then
                            ' Clearing attributes first lets read-only files be deleted, since
                            ' File.Delete refuses read-only files.
                            vidfile.Attributes = System.IO.FileAttributes.Normal
                            vidfile.Delete()
                        End If

                        Dim subtitlePath As String = ""
                        ' The subtitle path uses the same ID, for example
                        ' "C:\Data\Subtitles\42.srt".
                        subtitlePath = DataPath & "Subtitles\" & dr("ID") & ".srt"
                        If File.Exists(subtitlePath) Then
                            File.SetAttributes(subtitlePath, FileAttributes.Normal)
                            File.Delete(subtitlePath)
                        End If

                        'Delete video chapters
                        sqlStatement = "DELETE FROM CV_VideoChapters WHERE ID = @chapterDBRecordId;"
                        Dim deletionVideoChapterTransactionParameter As New OleDbTransactionParameter.OleDbTransactionParameterItem() With {
                        .SqlStatement = sqlStatement
                    }
                        ' OleDb binds parameters by position, not by name. Each statement here has
                        ' exactly one parameter, so the order always matches.
                        deletionVideoChapterTransactionParameter.Parameters.Add(New OleDbParameter("@chapterDBRecordId", chapterDBRecordId.ToString()))
                        ' The statements are only queued here. Nothing is deleted from the
                        ' database until the whole batch runs after the loop.
                        deletionTransactionParameters.Items.Add(deletionVideoChapterTransactionParameter)

                        'Delete lesson content
                        sqlStatement = "DELETE FROM CV_LessonContent WHERE ContentID = @chapterDBRecordId AND Type = 1;"
                        Dim deletionLessonContentTransactionParameter As New OleDbTransactionParameter.OleDbTransactionParameterItem() With {
                        .SqlStatement = sqlStatement
                    }
                        deletionLessonContentTransactionParameter.Parameters.Add(New OleDbParameter("@chapterDBRecordId", chapterDBRecordId.ToString()))
                        deletionTransactionParameters.Items.Add(deletionLessonContentTransactionParameter)
                    End If

                    'Release resources
                    resultTable.Dispose()
                    dbDataAdapter.Dispose()
                    dbCommand.Dispose()
                Next

                'All records in CV_VideoChapters table that need to be removed should have
                'been collected in DeletionTransactionParameters object
                dbConnection.ExecuteNonQuery(deletionTransactionParameters)
            Catch ex As Exception
                Me.ShowMessageBox(String.Format("{0} has encountered an error whilst removing the selected chapters from the ElvaRia database. Error: -1530" & vbCr & vbCr & "Please restart {1} and try again.", "ElvaRia Chapter Concatenator", "ElvaRia Chapter Concatenator"), MsgBoxStyle.Exclamation, Me.Text)
            End Try

            ' This is outside the Try, so the connection is closed whether or not the deletion
            ' failed.
            dbConnection.Close()

            'Calculate new video duration
            If Not silentMode Then
                ' Silent mode skips the duration update. Failures here are only logged, not shown
                ' to the user.
                Try
                    Dim duration As String = DurationUtils.ToReadableDuration(0)

                    'Update database
                    Using cvdb As New ElvaRiaPackageUtil.CvdbWriter(LibraryDatabasePath)
                        cvdb.AcceptConcurrencyIssue = True
                        cvdb.BinaryDataPath = DataPath

                        'Update video table
                        cvdb.UpdateVideoDuration(videoDBRecordID, duration, dataSource.RawData)
                    End Using
                Catch ex As Exception
                    LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{F6E0AD0C-B085-4D72-BA9C-22D63E2A8AAE}")
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' After a failed download or merge: unless the run is stopped, counts a failure for the video and shows
    ''' the exclamation mark on it and in its row's status cell, with the tooltip given; then wakes the control
    ''' thread for the next video.
    ''' </summary>
    Private Sub MarkVideoMergeFailed(ByVal item As CVVideoBinding, Optional ByVal statusTooltip As String = Nothing)
        Try
            ' A stopped run is not counted as a failure and leaves the row's status unchanged.
            If (Not Me.isStopped AndAlso Not IsNothing(item)) Then
                'Update the status of a VideoBinding object
                item.NumbreOfFailures += 1
                item.MergeStatus = MergeStates.MergeFailure
                item.errorIcon = My.Resources.Exclamation

                ' The row is matched by reference to the bound object (Is), not by equal
                ' values. Column 2 is the status cell.
                Dim mergedChapterRow As DataGridViewRow = (From r As DataGridViewRow In dgvVideos.Rows Where CType(r.DataBoundItem, CVVideoBinding) Is item).FirstOrDefault()
                Dim statusCell As DataGridViewCell = If(mergedChapterRow Is Nothing, Nothing, mergedChapterRow.Cells(2))

                If (Not IsNothing(statusCell)) Then
                    CV247Utility.Instance().UpdateDataGridViewCellItem(statusCell, My.Resources.Exclamation)
                    If (Not IsNothing(statusTooltip)) Then
                        CV247Utility.Instance().UpdateDataGridViewCellItemTooltip(statusCell, statusTooltip)
                    End If
                End If
            End If

            ' Setting the ManualResetEvent releases any thread waiting on _queueEvent. When
            ' stopped it is left unset.
            If (Me.isStopped = False) Then
                Me._queueEvent.Set()
            End If
        Catch ex As Exception
            Me.LogException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handle the events when video download operation encounter error situation.
    ''' </summary>
    ''' <param name="item"></param>
    ''' <param name="videoDownloadErr"></param>
    ''' <remarks></remarks>
    Private Sub HandleVideoDownloadError(ByVal item As CVVideoBinding, ByVal videoDownloadErr As Exception)
        Me.UpdateMessage("Failed to download the video.")
        ' The error is both shown in the status label and logged with its exception.
        LoggerManager(Of GeneralLogger).RecordMessage(videoDownloadErr, "Video download is aborted during video merging/editing operation.", "{EA273A4D-0361-4CCE-86EC-21784CD7101C}")

        ' StartMergeNewVideo leaves a started download to its handlers: as after a failed
        ' merge, the video is marked failed and the control thread is woken unless stopped.
        Me.MarkVideoMergeFailed(item)
    End Sub

    ''' <summary>
    ''' Handle the event when downloading is complete for a CVVideoBinding. Before starts video
    ''' chapter merging process, ensure when video loading completes, then videos are loaded
    ''' properly and have the correct value for duration.
    ''' </summary>
    ''' <param name="item"></param>
    ''' <param name="loadedFilePaths"></param>
    ''' <param name="chapterIdList"></param>
    ''' <param name="progressForm"></param>
    ''' <remarks>
    ''' This overload of method is for video chapter merging process
    ''' </remarks>
    Private Sub HandleVideoDownloadCompleteForVideoMerging(ByVal item As CVVideoBinding, ByVal sourceClkPkg As ElvaRiaPackageUtil.ClkPackage, ByVal loadedFilePaths As List(Of String), ByVal chapterIdList As List(Of Integer), ByVal progressForm As MainForm)
        Me.UpdateMessage("Videos are successfully downloaded.")

        If Me.ExecuteVideoMergingProcess(item, sourceClkPkg, loadedFilePaths, chapterIdList) Then
            Me.UpdateMessage("Video chapters are merged successfully.")
        Else
            Me.UpdateMessage("Video chapters failed to be merged.")
            Me.MarkVideoMergeFailed(item, "Click to open the conversion log file.")
        End If
    End Sub

    ''' <summary>
    ''' mergedChapterItem is only carried across the Invoke. On the UI thread the method only clears
    ''' the selection.
    ''' </summary>
    Protected Sub SelectVideo(ByVal mergedChapterItem As CVVideoBinding)

        If dgvVideos.InvokeRequired Then
            dgvVideos.Invoke(New MethodInvoker(Of CVVideoBinding)(AddressOf SelectVideo),
                             New Object() {mergedChapterItem})
        Else
            dgvVideos.SelectedRows.Clear()
        End If

    End Sub

    ''' <summary>
    ''' Returns the number of videos that are to be merged
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetNumberOfVideosToConvert() As Integer
        ' Rows with no bound item, such as the grid's new row, are excluded. Both Unstarted and
        ' MergeFailure rows count as still to merge.
        Return (From r As DataGridViewRow In dgvVideos.Rows Where Not IsNothing(r.DataBoundItem) AndAlso (CType(r.DataBoundItem, CVVideoBinding).MergeStatus = MergeStates.ReadyForMerge OrElse CType(r.DataBoundItem, CVVideoBinding).MergeStatus = MergeStates.MergeFailure)).Count
    End Function

#Region "Thread-safe UI Calls (Show MessageBox)"
    ''' <summary>
    ''' Shows a Message Box as a thread-safe way for interactive input from users.
    ''' </summary>
    ''' <param name="Prompt"></param>
    ''' <param name="Buttons"></param>
    ''' <param name="Title"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ShowMessageBox(ByVal Prompt As Object, Optional ByVal Buttons As MsgBoxStyle = Nothing, Optional ByVal Title As Object = "ElvaRia Chapter Concatenator") As MsgBoxResult
        'To create a message box as a thread-safe way 
        If Me.InvokeRequired Then
            ' Invoke blocks until the UI thread returns. The re-entered call then takes the direct
            ' MsgBox branch. A Buttons value of Nothing is 0, the OK-only style.
            Return CType(CInt(Me.Invoke(New Func(Of Object, MsgBoxStyle, Object, MsgBoxResult)(AddressOf ShowMessageBox), New Object() {Prompt, Buttons, Title})), MsgBoxResult)
        End If

        Return MsgBox(Prompt, Buttons, Title)
    End Function

    Private Function ShowMessageBox(ByVal ownerWindow As IWin32Window, ByVal messageText As String, ByVal caption As String, ByVal buttons As MessageBoxButtons, ByVal icons As MessageBoxIcon, ByVal defaultButton As MessageBoxDefaultButton) As DialogResult
        'To create a message box as a thread-safe way 
        If Me.InvokeRequired Then
            ' Same marshalling as the MsgBox overload above. The caller's thread waits for the
            ' user's answer.
            Return CType(CInt(Me.Invoke(New Func(Of IWin32Window, String, String, MessageBoxButtons, MessageBoxIcon, MessageBoxDefaultButton, DialogResult)(AddressOf ShowMessageBox), New Object() {ownerWindow, messageText, caption, buttons, icons, defaultButton})), DialogResult)
        End If

        Return MessageBox.Show(ownerWindow, messageText, caption, buttons, icons, defaultButton)
    End Function

#End Region


    ''' <summary>
    ''' Select all/none of the videos in the datagridview
    ''' </summary>
    ''' <param name="selectAll">Control flag to check weather select or unselect all videos</param>
    ''' <remarks></remarks>
    Private Sub SelectAllDataGridViewItems(ByVal selectAll As Boolean)
        ' Column 0 is the check box column. Every row is written, including rows with no bound
        ' item.
        EnumerableHelpers.Iterate(Of DataGridViewRow)((From r As DataGridViewRow In dgvVideos.Rows), Sub(s) s.Cells(0).Value = selectAll)
    End Sub

    ''' <summary>
    ''' After merging chapters or when refreshing the library, databound object may be changed,
    ''' so perform synchronization of checked state of dgv items and the actual selected state of corresponding ViData objects
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SyncDataGridViewItemsCheckedState()
        ' This copies each bound CVVideoBinding.Selected into the check box, so the grid follows
        ' the data objects, not the reverse.
        EnumerableHelpers.Iterate(Of DataGridViewRow)((From r As DataGridViewRow In dgvVideos.Rows),
                                  Sub(s) s.Cells(0).Value = CType(s.DataBoundItem, CVVideoBinding).Selected)

    End Sub

    Private Function IsRowSelected(ByVal r As DataGridViewRow) As Boolean
        ' Column 0 is the check box column written by SelectAllDataGridViewItems and
        ' SyncDataGridViewItemsCheckedState.
        Return r.Cells(0).Value = True
    End Function

#Region "Thread-Safety Logging Utitlities"

    ''' <summary>
    ''' Log Exception to log file.
    ''' </summary>
    ''' <param name="ex">Exception to be logged</param>
    ''' <remarks></remarks>
    Public Sub LogException(ByVal ex As Exception)
        ' All four logging methods lock the same shared object, so writes from worker threads do
        ' not interleave in the log file.
        SyncLock syncLocLog
            LoggerManager(Of GeneralLogger).RecordMessage(ex, "", "")
        End SyncLock
    End Sub

    ''' <summary>
    ''' Custom logging function. For improving general logging performance, It will synclonize all logging writing in order to avoid writing conflict on log file.
    ''' </summary>
    ''' <param name="msg">Message to be logged.</param>
    ''' <remarks></remarks>
    Public Sub Log(ByVal msg As String)
        SyncLock syncLocLog
            LoggerManager(Of GeneralLogger).RecordMessage(Nothing, msg, "")
        End SyncLock
    End Sub

    ''' <summary>
    ''' Custom logging function. Append a new line character before logging for stylish sake,
    ''' </summary>
    ''' <param name="msg">Message to be logged.</param>
    ''' <remarks></remarks>
    Public Sub LnLog(ByVal msg As String)
        SyncLock syncLocLog
            ' The newline goes before the timestamp, starting a visually separate block.
            LoggerManager(Of GeneralLogger).RecordMessage(Nothing, vbNewLine & CV247Utility.Instance().NowTimeString & msg, "")
        End SyncLock
    End Sub

    ''' <summary>
    ''' Custom logging function. Append a CrLf for stylish sake
    ''' </summary>
    ''' <param name="msg">Message to be logged.</param>
    ''' <remarks></remarks>
    Public Sub LogLn(ByVal msg As String)
        SyncLock syncLocLog
            ' The newline goes after the message, unlike LnLog.
            LoggerManager(Of GeneralLogger).RecordMessage(Nothing, CV247Utility.Instance().NowTimeString & msg & vbNewLine, "")
        End SyncLock
    End Sub

#End Region

#Region "Implementation of IProgressMonitor"

    Private Sub InitProgressbar(ByVal videoTitle As String)
        'Initialize the progress bar for video merging
        CvUiUtil.UpdateControlText(lblVideoTitleValue, videoTitle)
        CV247Utility.Instance().UpdateComponentTooltip(tlpVideoTitle, lblVideoTitleValue, videoTitle)

        UpdateMessage("Look for next video...")

        'Initialize progress bar
        CvUiUtil.UpdateControlValue(prgProgress, 0)
        ' A range of 0 to 100 means the values reported to this monitor are percentages.
        Me.Minimum = 0
        Me.Maximum = 100
    End Sub


    ''' <summary>
    ''' DoEvents processes pending window messages so the new title paints during long work on the
    ''' UI thread. It can also run other queued event handlers at this point.
    ''' </summary>
    Public Sub UpdateVideoTitle(ByVal title As String)
        CvUiUtil.UpdateControlText(lblVideoTitleValue, title)
        CV247Utility.Instance().UpdateComponentTooltip(tlpVideoTitle, lblVideoTitleValue, title)

        'Update Win32 windowing messages synchronously.
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Enable/disable the start merge button for user to click
    ''' </summary>
    ''' <param name="toEnable"></param>
    ''' <remarks></remarks>
    Public Sub EnableStartMergeControl(ByVal toEnable As Boolean)
        EnableControl(btnStartMerge, toEnable)
    End Sub

    ''' <summary>
    ''' Enable/Disable the stop merge button for user to click
    ''' </summary>
    ''' <param name="toEnable"></param>
    ''' <remarks></remarks>
    Public Sub EnableStopMergeControl(ByVal toEnable As Boolean)
        EnableControl(btnStopMerge, toEnable)
    End Sub

    Public Sub ShowStartMergeControl()
        ' Stop is hidden before Start is shown, so the two buttons are never visible together.
        CvUiUtil.UpdateControlVisiableStatus(btnStopMerge, False)
        EnableControl(btnStartMerge, True)
        CvUiUtil.UpdateControlVisiableStatus(btnStartMerge, True)
    End Sub

    ''' <summary>
    ''' This mirrors ShowStartMergeControl, hiding Start first.
    ''' </summary>
    Public Sub ShowStopMergeControl()
        CvUiUtil.UpdateControlVisiableStatus(btnStartMerge, False)
        EnableControl(btnStopMerge, True)
        CvUiUtil.UpdateControlVisiableStatus(btnStopMerge, True)
    End Sub

    ''' <summary>
    ''' The colours are set together with Enabled so the button's look always matches its state.
    ''' Grey means disabled, orange means enabled.
    ''' </summary>
    Private Sub EnableControl(ByVal ctrl As Control, ByVal toEnable As Boolean)
        If (toEnable = False) Then
            CvUiUtil.UpdateControlBackColor(ctrl, Color.FromArgb(215, 215, 215))
            CvUiUtil.UpdateControlForeColor(ctrl, Color.FromArgb(151, 151, 151))
        Else
            CvUiUtil.UpdateControlBackColor(ctrl, Color.FromArgb(248, 152, 29))
            CvUiUtil.UpdateControlForeColor(ctrl, Color.White)
        End If

        CvUiUtil.UpdateControlEnableStatus(ctrl, toEnable)
    End Sub

    ''' <summary>
    ''' Every status message is also written to the log. ex is Nothing for plain status text.
    ''' </summary>
    Public Sub UpdateMessage(ByVal msg As String, Optional ByVal ex As Exception = Nothing)
        CvUiUtil.UpdateControlText(lblMessageValue, msg)
        'Update the display of messages
        Application.DoEvents()

        LoggerManager(Of GeneralLogger).RecordMessage(ex, msg, "")
    End Sub

#End Region

    ''' <summary>
    ''' Trigger a move position event for all associated forms.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub MainForm_LocationChanged(sender As Object, e As EventArgs) Handles Me.LocationChanged
        ' EventMovePosition is Shared, so subscribers are held until they remove their handlers,
        ' and they receive moves from every MainForm instance.
        RaiseEvent EventMovePosition(Me, e)
    End Sub

    ''' <summary>
    ''' Open a link for user to navigate to.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub lnklblHelp_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnklblHelp.LinkClicked
        ' _kbArticle goes to the shell, so a URL opens in the default browser.
        Process.Start(_kbArticle)
    End Sub

#End Region

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer

End Class
