' Keeps the form's step 2 list (recordings and external videos ready for editing) and step 3 list
' (optimise queue) in line with the tuner action queues and with the .edit, .add and sidecar files
' in the DVR capture folder. The populate methods rebuild each list from that state and delete
' metadata whose video is gone. The remove methods take rows off the lists and delete the files
' behind them. Removing a step 2 item first stops any conversion of that video and removes its
' step 3 rows, then deletes files, updates the action queue and finally the list. External videos
' are added through an .edit file, and MPEG files can get an index built on a worker thread that
' reports back to the UI thread through a shared status field.
Imports CaptureAndConvert
Imports System.IO
Imports System.ServiceProcess
Imports System
Imports System.Collections.Generic
Imports CaptureAndConvert.Constants
Imports System.Xml
Imports System.Threading
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Runtime.CompilerServices
Imports OBLETRA.Utility
Imports CaptureAndConvert.Utilities
Imports ElvaRia.Components.MediaEditor
Imports ElvaRia.Components.MediaEditor.VideoConversion
Imports ElvaRia.Components.Configuration
Imports OBLETRA
Imports ElvaRia.Base

Partial Public Class CDVRMultipleCaptureDevices
    Inherits Form


#Region "class variables"

#Region "Multiple keys"

#End Region

#Region "Scheduling"

#End Region


#Region "Recording"

#End Region


#Region "Optimise"

#End Region

#End Region

#Region "Version 4.0"

#Region "Step 2 Multiple Tuner Methods"

#Region "Step 2 - Multiple Tuner Methods"
#Region "Verified"

    ''' <summary>
    ''' Removes a recording from step 2. With deleteRecordedFile True the capture is deleted and its
    ''' action queue entry removed; with False the file stays and the entry is marked Moved.
    ''' Metadata files are deleted either way. When refreshView is True the list must hold a row
    ''' keyed by the item's output file, because that row's index is read before removal.
    ''' </summary>
    Private Sub RemoveStep2Item(ByVal itemID As TunerScheduleItem, ByVal refreshView As Boolean, Optional ByVal deleteRecordedFile As Boolean = True)
        ' If a transcoding entry refers to this output file, work out the path the converter would
        ' read: an external file's own path, or the tuner capture directory plus "DVR_" and the
        ' name, so "show.wtv" becomes "<capture dir>\DVR_show.wtv". A running conversion of that
        ' path is stopped, followed by a two second pause.
        If Not IsNothing(TranscodingList) Then
            For Each transcodingItem As TunerOptimiseItem In TranscodingList
                If transcodingItem.Item.Filename.Equals(itemID.m_tuner.OutputFile) Then
                    Dim inputFile As String

                    If (transcodingItem.Item.IsExternalFile) Then
                        inputFile = transcodingItem.Item.Filename
                    Else
                        inputFile = System.IO.Path.Combine(DirectShowUtils.Instance.GetTunerCaptureDiretory(transcodingItem.TunerFriendlyID).FullName, "DVR_" + transcodingItem.Item.Filename)
                    End If

                    If Not IsNothing(converter) Then
                        If inputFile.Equals(converter.InputFile) Then
                            converter.Stop()
                            System.Threading.Thread.Sleep(2000)
                        End If
                    End If

                End If
            Next

        End If

        ' Matching step 3 rows are gathered first and removed in a second loop, because removing
        ' rows from Items while enumerating it would change the collection under the loop.
        Dim lviStep3 As New List(Of ListViewItem)
        For Each lviOptimisation As ListViewItem In Me.step3ListView.Items
            If CType(lviOptimisation.Tag, TunerOptimiseItem).Item.Filename.Equals(itemID.m_tuner.OutputFile) Then
                lviStep3.Add(lviOptimisation)
            End If
        Next

        For Each optimiseItem As ListViewItem In lviStep3
            ' Only the last removal passes True, so the step 3 back colours are recalculated once
            ' rather than after every row.
            Me.RemoveStep3Item(optimiseItem, optimiseItem Is lviStep3(lviStep3.Count - 1))
        Next

        'turn off all regular drawing operations
        Me.step2ListView.SuspendLayout()

        Dim filePrefix As String = System.IO.Path.GetFileNameWithoutExtension(itemID.m_tuner.OutputFile)
        Dim fileList As New List(Of FileInfo)

        ' A tuner capture is deleted from its tuner's capture directory. An external file is
        ' deleted only when its parent folder is named "Legacy", which is where
        ' populateStep2ListView moves old captures; the matching .srt goes with it. Any other
        ' external file is left on disk.
        If deleteRecordedFile Then

            ' if it is an external file ,then do not remove original file from directory

            If (Not itemID.m_tuner.IsExternalItem()) Then

                fileList.Add(New FileInfo(Path.Combine(DirectShowUtils.Instance.GetTunerCaptureDiretory(itemID.tunerFriendlyID).FullName, itemID.m_tuner.OutputFile)))

            ElseIf System.IO.Path.GetFileName(Path.GetDirectoryName(itemID.m_tuner.OutputFile)).Equals("Legacy") Then

                fileList.Add(New FileInfo(itemID.m_tuner.OutputFile))
                fileList.Add(New FileInfo(Path.ChangeExtension(itemID.m_tuner.OutputFile, FILE_EXTENSION_SRT)))

            End If

        End If


        ' Metadata is collected whether or not the recording itself is deleted.
        fileList.AddRange(GetDVRMetadataFileList(itemID.m_tuner.OutputFile, itemID.m_tuner.IsExternalItem))

        For Each fileToDelete As FileInfo In fileList
            If fileToDelete.Exists Then
                fileToDelete.Delete()
            End If
        Next

        ' The Legacy folder is removed once it holds no files.
        Dim legacyDir As New DirectoryInfo(System.IO.Path.Combine(GetDVRCaptureFolder, "Legacy"))
        If legacyDir.Exists Then
            If legacyDir.GetFiles().Length = 0 Then
                legacyDir.Delete()
            End If
        End If

        ' The row's index is taken before the row is removed, so the back colour update can
        ' restart from that position.
        Dim lvItemIndexTemp As Integer = 0


        If refreshView Then
            lvItemIndexTemp = Me.step2ListView.Items.Find(itemID.m_tuner.OutputFile, False)(0).Index()
        End If

        Dim modified As Boolean = False

        ' External items do not go through the action queue and always count as changed.
        If itemID.m_tuner.IsExternalItem Then

            ' if the item is external and smart found the video corrupted then you can remove it
            modified = True
        Else

            If deleteRecordedFile Then
                ' Remove from action queue if the deletion was started by the
                ' The user. If Audit track can not find file then it removes it
                ' from queue
                modified = ActionQueue.Instance(itemID.tunerFriendlyID).RemoveActionItem(itemID.m_tuner)

            Else
                modified = ActionQueue.Instance(itemID.tunerFriendlyID).UpdateActionItem(itemID.m_tuner, TunerWorkStates.Moved)

            End If

        End If

        Dim lvis As ListViewItem() = Me.step2ListView.Items.Find(itemID.m_tuner.OutputFile, False)
        ' And and AndAlso share a precedence level and run left to right, so rows are removed only
        ' when the queue change succeeded and at least one row carries the output file's key.
        modified = modified And Not IsNothing(lvis) AndAlso lvis.Count > 0

        If modified Then
            For Each deletedItem As ListViewItem In lvis
                Me.step2ListView.Items.Remove(deletedItem)
            Next
        End If

        ' An empty list gets the plain emptyEditContextMenu and no strip; otherwise the strip is
        ' set and the plain menu cleared, so only one menu is ever attached.
        If Me.step2ListView.Items.Count = 0 Then
            Me.step2ListView.ContextMenuStrip = Nothing
            Me.step2ListView.ContextMenu = emptyEditContextMenu
        Else
            Me.step2ListView.ContextMenu = Nothing
            Me.step2ListView.ContextMenuStrip = editContextMenu
        End If

        If refreshView Then
            ' Update Color of list to inidicate item is deleted
            UpdateListViewBackColor(Me.step2ListView, lvItemIndexTemp)

        End If

        ' The step 2 highlight is cleared and then reapplied after the rows have changed.
        UnHighlightStep2LVI()

        HighlightStep2LVI()

        Me.step2ListView.ResumeLayout()
        Me.step2ListView.Refresh()

    End Sub

    ''' <summary>
    ''' Scans the top level of the capture folder for files ending in refExtension, reads each one
    ''' as optimise XML, and returns True at the first whose queue filename matches filename without
    ''' regard to case. refExtension must include the dot (".add"), because FileInfo.Extension does.
    ''' A file that fails to read is logged and skipped.
    ''' </summary>
    Private Function IsLocallyReferenced(ByVal filename As String, ByVal refExtension As String) As Boolean

        Dim refFiles As New ArrayList

        Dim dvrFiles As String() = IO.Directory.GetFiles(GetDVRCaptureFolder())
        Dim dvrFilesPath As New ArrayList
        For Each dvrFile As String In dvrFiles
            If dvrFile.EndsWith(refExtension) Then
                dvrFilesPath.Add(dvrFile)
            End If
        Next
        For Each dvrFile As String In dvrFilesPath
            Try
                Dim fid As FileInfo = New FileInfo(dvrFile)
                If (fid.Extension = refExtension) Then
                    Dim objOptimiseXML As XmlDVROptimise = CV247Utility.Instance.ReadXmlDVROptimise(fid)
                    If (Not IsNothing(objOptimiseXML) AndAlso objOptimiseXML.QueueItem.Filename.ToLower().Equals(filename.ToLower())) Then
                        Return True
                    End If
                End If
            Catch e As Exception
                LogException(e)
            End Try
        Next
        Return False
    End Function


    ''' <summary>
    ''' Removes a step 3 row, recolours the list and resets its context menu, then deletes the .add
    ''' file named after the item's ID. A missing .add file is only logged. Calls from other threads
    ''' are marshalled to the list's UI thread.
    ''' </summary>
    Public Sub RemoveStep3Item(ByVal lvi As ListViewItem, ByVal updateBackColor As Boolean)

        ' Remove routine and status item 
        If Me.step3ListView.InvokeRequired Then
            ' Thread safe 
            Me.step3ListView.Invoke(New System.Action(Of ListViewItem, Boolean)(AddressOf RemoveStep3Item), lvi, updateBackColor)
            ' Returning after Invoke keeps the body from running a second time on the calling
            ' thread.
            Return
        End If


        Try
            If IsNothing(lvi) Then
                Return
            End If

            Me.step3ListView.SuspendLayout()
            ' The index is read before Remove, because a ListViewItem that is no longer in a list
            ' reports -1.
            Dim removedIndex As Integer = lvi.Index
            lvi.Remove()

            If updateBackColor Then
                UpdateListViewBackColor(Me.step3ListView, removedIndex)
            End If

            SetListViewContextMenu(Me.step3ListView, Me.optimiseContextMenu, False)

            Me.step3ListView.ResumeLayout()

            ' Get the video file name and remove the add file
            Dim toRemove As TunerOptimiseItem = CType(lvi.Tag, TunerOptimiseItem)
            ' The row's Tag is still readable after removal, so the .add path is built from the
            ' removed item. The ReadOnly attribute is cleared first because FileInfo.Delete fails
            ' on read-only files.
            Dim addFilename As String = Path.Combine(GetDVRCaptureFolder(), toRemove.Item.ID & ".add")
            Dim addFile As New FileInfo(addFilename)
            If Not addFile.Exists Then
                Log("Could not find " & addFile.FullName)
                Return
            End If

            ' Get the attributes..
            addFile.Attributes = addFile.Attributes And Not FileAttributes.ReadOnly

            ' and try to delete..
            addFile.Delete()

        Catch ex As Exception
            LogException(ex)

        End Try

    End Sub

#End Region
#End Region
#End Region

    ''' <summary>
    ''' Bubble sorts the rows in place by their StartTime column parsed with DateTime.Parse, and
    ''' returns the same array. i starts at 0 by default. Each pass over the first j rows moves the
    ''' latest of them to position j-1. Equal times are never swapped. For example 10:00, 08:00,
    ''' 09:00 becomes 08:00, 09:00, 10:00 in the first pass, and the second pass swaps nothing. An
    ''' empty array skips the loop, and an unparseable StartTime throws to the caller.
    ''' </summary>
    Private Function returnSortedByStartTime(ByVal inputDataRows As DataRow()) As DataRow()
        Dim i As Integer, j As Integer
        Dim drTemp As DataRow

        For j = inputDataRows.Length To 1 Step -1
            While (i < j - 1)
                If (DateTime.Parse(CStr(inputDataRows(i)("StartTime")))) > DateTime.Parse(CStr(inputDataRows(i + 1)("StartTime"))) Then
                    drTemp = inputDataRows(i)
                    inputDataRows(i) = inputDataRows(i + 1)
                    inputDataRows(i + 1) = drTemp
                End If
                i = i + 1
            End While
            i = 0
        Next j

        Return inputDataRows
    End Function


    ''' <summary>
    ''' Registers an external video for editing. It writes "&lt;base name&gt;.edit" into the capture
    ''' folder, adds a step 2 row on tuner 1, and for MPEG files can start an index build. It
    ''' returns False when an edit file already exists and showError is True, or when anything
    ''' throws (the exception is logged). With showError False an existing edit file is overwritten.
    ''' </summary>
    Public Function addVideoFileToEditQueue(ByVal source As String, ByVal filename As String, ByVal title As String, ByVal isLocal As Boolean, ByVal showError As Boolean, ByVal broadcastDate As DateTime, Optional buildIndex As Boolean = True) As Boolean
        Try
            Dim strFilename As String = IO.Path.GetFileNameWithoutExtension(filename)
            Dim editFile As String = Path.Combine(GetDVRCaptureFolder(), (strFilename.ToString() + ".edit"))

            If (File.Exists(editFile) And showError) Then
                Dim strMessage As String = "ElvaRia Digital Video Recorder detected the same video file has existed already."
                ' A hidden form gets an extra line pointing the user to the recorder.
                If (Not Me.Visible) Then
                    strMessage = String.Format("{0}{1}{1}You can open the recorder to review this file.", strMessage, vbCrLf)
                End If
                MessageBox.Show(Me, strMessage, "ElvaRia Digital Video Recorder", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End If

            Dim fid As New FileInfo(filename)
            Dim xmlDVRQueue As New XmlDVRExternal

            Dim qi As New XmlDVRExternal.QItem
            ' For a local file the queue stores only the file name with SourceType "0"; otherwise
            ' it stores the full path with "1". For example "C:\Videos\match.mpg" with isLocal
            ' False, title "Final" and source "Cam" gives ID "match", title "Final - Cam" and
            ' "<capture folder>\match.edit".
            qi.Filename = If(isLocal, fid.Name, fid.FullName)
            qi.ID = strFilename
            qi.SourceName = source
            qi.SourceType = If(isLocal, "0", "1")
            qi.Title = title + " - " + source

            xmlDVRQueue.QueueItem = qi

            CV247Utility.Instance.WriteXmlDVRExternal(New FileInfo(editFile), xmlDVRQueue)

            Dim tsi As New TunerScheduleItem
            tsi.m_tuner = New TunerConfig.Tuner()
            tsi.m_tuner.Action = TunerActions.AddedFromExternal
            tsi.tunerFriendlyID = 1
            tsi.m_tuner.OutputFile = filename

            AddStep2Item(Me.step2ListView, tsi)

            If (buildIndex AndAlso MpegHelper.IsMpegFile(filename)) Then
                BeginBuildIndex(filename)
            End If

            Return True

        Catch ex As Exception
            Log("Encountered an exception in addVideoFileToEditQueue." & vbCrLf & ex.ToString)
            Return False

        End Try


    End Function

#Region "BuildMPEGIndex"
    ''' <summary>
    ''' Disables the build controls and runs BuildIndexCore on a new lowest-priority thread, passing
    ''' the file name as the thread argument.
    ''' </summary>
    Private Sub BeginBuildIndex(filename As String)
        SetBuildControlEnable(False)

        Dim threadTask As New Thread(New ParameterizedThreadStart(AddressOf BuildIndexCore))
        With threadTask
            .Priority = ThreadPriority.Lowest
            .Start(filename)
        End With
    End Sub

    ''' <summary>
    ''' Builds the MPEG index next to the file on the index thread; an error's text goes to
    ''' _indexBuildStatus, and EndBuildIndex runs on the UI thread.
    ''' </summary>
    Private Sub BuildIndexCore(ByVal filename As Object)
        ' The status is reset first, so EndBuildIndex reports only this run's error.
        _indexBuildStatus = Nothing
        Try
            ' The builder gets a service container that routes its progress to optimiseProgressBar
            ' and its status text to optimisationStatusLabel. The index is written to the video's
            ' own directory.
            Dim sc As New System.ComponentModel.Design.ServiceContainer()
            sc.AddService(GetType(IProgressMonitor), New ProgressBarMonitor(Me.optimiseProgressBar))
            sc.AddService(GetType(IStatusBarService), New LabelStatusBarService(Me.optimisationStatusLabel))
            Call New ElvaRia.Components.MediaEditor.VideoConversion.MpegIndexBuilder(CStr(filename), Path.GetDirectoryName(CStr(filename))).Run(sc)
        Catch ex As Exception
            _indexBuildStatus = ex.Message
        End Try
        ' Invoke runs EndBuildIndex on the UI thread and blocks this worker until it returns,
        ' including while an error box is open. It runs whether the build succeeded or failed.
        Me.Invoke(New MethodInvoker(AddressOf EndBuildIndex))
    End Sub

    ''' <summary>
    ''' Re-enables the controls, resets the progress bar to 0 and the label to "Ready...", then
    ''' shows any error saved by BuildIndexCore.
    ''' </summary>
    Private Sub EndBuildIndex()
        SetBuildControlEnable(True)
        CV247Utility.Instance.UpdateFormProgressBarValue(Me.optimiseProgressBar, 0)
        UpdateComponentText(optimisationStatusLabel, "Ready...")

        If (Not _indexBuildStatus Is Nothing) Then
            MessageBox.Show("An error occurs whilst building index for mpeg file: " + _indexBuildStatus, "ElvaRia Digital Video Recorder", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub


#End Region

    ''' <summary>
    ''' Synchronized makes this instance method lock on the form object, so two rebuilds of step 2
    ''' cannot interleave.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Private Sub populateStep2ListView()
        Try
            Try
                ' Orphan checks run before the list is built, once per video extension and then
                ' for subtitle and chapterization files. Any failure in this phase or the legacy
                ' move is logged, and the rebuild still goes on.
                CheckOrphanVideoFiles(FILE_EXTENSION_DVRMS)
                CheckOrphanVideoFiles(FILE_EXTENSION_WTV)
                CheckOrphanVideoFiles(FILE_EXTENSION_WMV)
                CheckOrphanVideoFiles(FILE_EXTENSION_AVI)
                CheckOrphanVideoFiles(FILE_EXTENSION_MPG)
                CheckOrphanSRTFiles()
                CheckOrphanChapterizationFiles()

                ' Move old captures that are referenced by an edit file into the legacy folder
                For Each legacyEditFile As String In Directory.GetFiles(GetDVRCaptureFolder(), "*.edit")
                    Dim legacyExternal As XmlDVRExternal = CV247Utility.Instance.ReadXmlDVRExternal(New FileInfo(legacyEditFile))
                    If Not IsNothing(legacyExternal) AndAlso Not legacyExternal.QueueItem.IsExternalFile() Then
                        legacyExternal.QueueItem.GetTunerFriendlyID()
                        ' Each matching capture in the capture folder is moved into Legacy with
                        ' its .srt. Its .edit file is rewritten with SourceType "1" and the full
                        ' new path, and the .add file with the same base name gets the same
                        ' change, so both are treated as external files at the new location.
                        Dim videoFile As New FileInfo(Path.Combine(GetDVRCaptureFolder(), legacyExternal.QueueItem.Filename))
                        If videoFile.Exists Then
                            Dim legacyDir As New DirectoryInfo(Path.Combine(GetDVRCaptureFolder(), "Legacy"))
                            Dim srtFile As New FileInfo(Path.ChangeExtension(videoFile.FullName, FILE_EXTENSION_SRT))
                            If Not legacyDir.Exists Then
                                legacyDir.Create()
                            End If
                            videoFile.MoveTo(Path.Combine(legacyDir.FullName, videoFile.Name))
                            If srtFile.Exists Then
                                srtFile.MoveTo(Path.Combine(legacyDir.FullName, srtFile.Name))
                            End If
                            Dim movedExternal As New XmlDVRExternal With {.QueueItem = legacyExternal.QueueItem}
                            movedExternal.QueueItem.SourceType = "1"
                            movedExternal.QueueItem.Filename = videoFile.FullName
                            CV247Utility.Instance.WriteXmlDVRExternal(New FileInfo(legacyEditFile), movedExternal)
                            ' The search pattern has no wildcard, so it finds only the .add file
                            ' named after the video's base name.
                            For Each addFile As String In Directory.GetFiles(GetDVRCaptureFolder(), Path.GetFileNameWithoutExtension(videoFile.FullName) & ".add")
                                Dim optimiseXml As XmlDVROptimise = CV247Utility.Instance.ReadXmlDVROptimise(New FileInfo(addFile))
                                optimiseXml.QueueItem.Filename = videoFile.FullName
                                optimiseXml.QueueItem.SourceType = "1"
                                CV247Utility.Instance.WriteXmlDVROptimise(New FileInfo(addFile), optimiseXml)
                            Next
                        End If
                    End If
                Next
            Catch ex As Exception
                LogException(ex)
            End Try

            Me.step2ListView.SuspendLayout()
            ' lastClickedStep2LVI is cleared because the rows it could point at have just been
            ' removed.
            Me.step2ListView.Items.Clear()
            lastClickedStep2LVI = Nothing

            If Not IsNothing(allDevices) Then
                For Each device As KeyValuePair(Of XmlDVRTunerAction, Boolean) In allDevices
                    ' Only devices flagged True are read. A captured item whose file exists and is
                    ' not marked deleted becomes a row. An item whose file is missing is queued
                    ' for batch removal from the action queue, and its metadata is deleted.
                    If device.Value Then
                        Dim tunerFriendlyID As Byte = device.Key.TunerFriendlyID
                        Dim capturedItems As IList(Of TunerConfig.Tuner) = ActionQueue.Instance(tunerFriendlyID).GetCapturedItems()
                        Dim metadataFiles As New List(Of FileInfo)
                        Dim missingItems As New List(Of TunerConfig.Tuner)
                        Dim recordedFiles As New List(Of String)

                        For Each capturedItem As TunerConfig.Tuner In capturedItems
                            Dim capturedFile As New FileInfo(Path.Combine(DirectShowUtils.Instance.GetTunerCaptureDiretory(tunerFriendlyID).FullName, capturedItem.OutputFile))
                            If capturedFile.Exists Then
                                ' An item marked deleted whose file still exists gets no row and
                                ' stays in the queue. Its .wtv is also absent from recordedFiles,
                                ' so the age check below can delete it.
                                If Not capturedItem.IsTunerRecordingDeleted() Then
                                    recordedFiles.Add(capturedItem.OutputFile)
                                    AddStep2Item(Me.step2ListView, New TunerScheduleItem() With {.m_tuner = capturedItem, .tunerFriendlyID = tunerFriendlyID})
                                End If
                            Else
                                metadataFiles.AddRange(GetDVRMetadataFileList(capturedItem.OutputFile, False))
                                missingItems.Add(capturedItem)
                            End If
                        Next

                        If missingItems.Count > 0 Then
                            ActionQueue.Instance(tunerFriendlyID).RemoveActionItems(missingItems)
                        End If

                        For Each metadataFile As FileInfo In metadataFiles
                            If metadataFile.Exists Then
                                metadataFile.Delete()
                            End If
                        Next

                        ' Delete recordings older than six hours that no queue item refers to
                        For Each wtvFile As FileInfo In DirectShowUtils.Instance.GetTunerCaptureDiretory(tunerFriendlyID).GetFiles("*.wtv", SearchOption.TopDirectoryOnly)
                            ' The match is on file name only, so it relies on OutputFile holding a
                            ' bare name. Age is measured from creation time: a file created seven
                            ' hours ago is 25200 seconds old, which is above 21600, so it and its
                            ' .srt are deleted.
                            If Not recordedFiles.Contains(wtvFile.Name) Then
                                Dim fileAge As New TimeSpan(Now.Ticks - wtvFile.CreationTime.Ticks)
                                If fileAge.TotalSeconds > 21600 Then
                                    Dim srtFile As New FileInfo(Path.ChangeExtension(wtvFile.FullName, ".srt"))
                                    Log("Deleted .wtv file: " & wtvFile.FullName)
                                    wtvFile.Delete()
                                    If srtFile.Exists Then
                                        Log("Deleted .srt file: " & srtFile.FullName)
                                        srtFile.Delete()
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            End If

            ' Every .edit file, including those just rewritten, is read again. One whose video
            ' exists becomes a tuner 1 external row titled with the chapterization caption, or an
            ' empty title when there is no chapterization info. One whose video is gone has its
            ' external metadata deleted.
            For Each editFile As String In Directory.GetFiles(GetDVRCaptureFolder(), "*.edit")
                Dim external As XmlDVRExternal = CV247Utility.Instance.ReadXmlDVRExternal(New FileInfo(editFile))
                If Not IsNothing(external) Then
                    If File.Exists(external.QueueItem.Filename) Then
                        Dim chapterInfo As MediaInfo = VideoEditFormForDirectShow.GetMediaInfo(Path.Combine(GetDVRCaptureFolder(), external.QueueItem.ID & ".chapterization.xml"))
                        Dim tsi As New TunerScheduleItem() With {.m_tuner = New TunerConfig.Tuner() With {.Action = TunerActions.AddedFromExternal, .Title = If(IsNothing(chapterInfo), String.Empty, chapterInfo.Caption), .OutputFile = external.QueueItem.Filename}, .tunerFriendlyID = 1}
                        AddStep2Item(Me.step2ListView, tsi)
                    Else
                        Dim externalMetadataFiles As IList(Of FileInfo) = GetDVRMetadataFileList(external.QueueItem.Filename, True)
                        For Each metadataFile As FileInfo In externalMetadataFiles
                            If metadataFile.Exists Then
                                metadataFile.Delete()
                            End If
                        Next
                    End If
                End If
            Next

            If Me.step2ListView.Items.Count = 0 Then
                Me.step2ListView.ContextMenuStrip = Nothing
                Me.step2ListView.ContextMenu = emptyEditContextMenu
            Else
                Me.step2ListView.ContextMenu = Nothing
                Me.step2ListView.ContextMenuStrip = editContextMenu
            End If

            Me.step2ListView.ResumeLayout()

        Catch ex As Exception
            LogException(ex)
        End Try
    End Sub

#Region "Optimise"

    ''' <summary>
    ''' Adds " (Subtitles available)" to the caption when a non-empty .srt sits beside the video.
    ''' Path.ChangeExtension supplies the dot, so "news.wtv" with caption "News" becomes "News
    ''' (Subtitles available)". A missing or zero-length .srt leaves the caption unchanged.
    ''' </summary>
    Private Function AttachSubtitlesNotice(ByVal caption As String, ByVal videoFileName As String) As String
        Dim srtFilename As String = Path.ChangeExtension(videoFileName, "srt")
        Dim srtFile As New FileInfo(srtFilename)
        If Not srtFile.Exists OrElse srtFile.Length = 0 Then
            Return caption

        End If

        Return caption & " (Subtitles available)"
    End Function

    ''' <summary>
    ''' Sets every step 3 row's status icon to Completed, marshalling to the UI thread when needed.
    ''' A thread abort is swallowed silently and other errors are logged.
    ''' </summary>
    Private Sub ResetStep3Icons()
        Try

            If Me.step3ListView.InvokeRequired() Then
                Me.step3ListView.Invoke(New System.Action(AddressOf ResetStep3Icons))
                Exit Sub
            End If

            For Each lvwQueue As ListViewItem In Me.step3ListView.Items
                Me.step3ListView.Add(Me.step3ListView.Handle, Me.step3ListView.Items.IndexOf(lvwQueue), 1, "", 2, states.Completed)
            Next
        Catch ex As Threading.ThreadAbortException
            'Nevermind, just added for cleaner exit.

        Catch ex As Exception
            LogException(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Stores errMsg on the item and, when it counts as a transcode error, rewrites the item's .add
    ''' file so the error is still there after a repopulate. The matching row then shows Ready if
    ''' the conversion was aborted, Failed on error, and Completed otherwise; an abort takes
    ''' priority over an error.
    ''' </summary>
    Private Sub UpdateOptimiseItemStatus(ByVal item As TunerOptimiseItem, ByVal errMsg As String, ByVal isConversionAborted As Boolean)

        If Me.step3ListView.InvokeRequired Then
            Me.step3ListView.Invoke(New System.Action(Of TunerOptimiseItem, String, Boolean)(AddressOf UpdateOptimiseItemStatus), item, errMsg, isConversionAborted)
            Exit Sub
        End If

        item.Item.TranscodeError = errMsg
        If (item.Item.IsTranscodeError()) Then
            CV247Utility.Instance.WriteXmlDVROptimise(New FileInfo(Path.Combine(GetDVRCaptureFolder(), item.Item.ID & ".add")), New XmlDVROptimise() With {.QueueItem = item.Item})
        End If

        Dim lvi As ListViewItem = GetStep3LVI(item)
        If Not IsNothing(lvi) Then
            DirectCast(lvi.Tag, TunerOptimiseItem).Item.TranscodeError = errMsg
            Me.step3ListView.Add(Me.step3ListView.Handle, Me.step3ListView.Items.IndexOf(lvi), 1, "", 2, If(isConversionAborted, states.Ready, If(item.Item.IsTranscodeError, states.Failed, states.Completed)))
        End If

    End Sub


    ''' <summary>
    ''' This is the CS project way of populating Step 3 - Transcoding with available files.
    ''' </summary>
    Public Sub populateOptimiseListView()
        ' Rebuilds step 3 from the .add files in the capture folder, oldest first. A non-external
        ' video is looked up by name in its tuner's capture directory, then under its temporary
        ' transcoding name. When neither exists, its metadata is deleted and no row is added.
        ' Errors in one file are logged and the loop moves on.
        Try
            Me.step3ListView.Items.Clear()
            Me.step3ListView.SuspendLayout()
            ' EndsWith is case-sensitive here, so ".ADD" files are not picked up.
            For Each strFile As String In SortByCreationTime(Array.FindAll(Directory.GetFiles(GetDVRCaptureFolder()), Function(p1 As String) p1.EndsWith(".add")))
                Try
                    If (File.Exists(strFile)) Then
                        Dim optimiseXml As XmlDVROptimise = CV247Utility.Instance.ReadXmlDVROptimise(New FileInfo(strFile))
                        ' External files use tuner 0. Otherwise the tuner is the second character
                        ' of the queue filename, so a filename whose second character is "2" maps
                        ' to tuner 2. A non-digit there throws, and that file is skipped by the
                        ' per-file catch.
                        Dim tunerFriendlyID As Byte = If(optimiseXml.QueueItem.IsExternalFile, CByte(0), CByte(optimiseXml.QueueItem.Filename.Substring(1, 1)))
                        Dim videoFile As New FileInfo(optimiseXml.QueueItem.Filename)
                        If (Not optimiseXml.QueueItem.IsExternalFile()) Then
                            videoFile = New FileInfo(IO.Path.Combine(CaptureAndConvert.Utilities.DirectShowUtils.Instance().GetTunerCaptureDiretory(tunerFriendlyID).FullName(), videoFile.Name))
                        End If

                        Dim fileNotFound As Boolean = False
                        If Not videoFile.Exists Then
                            videoFile = New FileInfo(GetTempDVRTranscodingVideoName(videoFile.FullName))
                            If Not videoFile.Exists Then
                                fileNotFound = True
                            End If
                        End If
                        If (fileNotFound) Then
                            ' Delete metadata file
                            Try
                                Dim metadataFileList As IList(Of FileInfo) = GetDVRMetadataFileList(optimiseXml.QueueItem.Filename, optimiseXml.QueueItem.IsExternalFile)
                                For Each metadataFile As FileInfo In metadataFileList
                                    If (metadataFile.Exists) Then
                                        metadataFile.Delete()
                                    End If
                                Next
                            Catch ex As Exception
                                LogException(ex)
                            End Try

                        Else
                            ' The target type is taken from whichever path was found, which may be
                            ' the temporary transcoding name.
                            AddStep3Item(Me.step3ListView, New TunerOptimiseItem() With {.Item = optimiseXml.QueueItem, .TargetObjectType = GetTranscodedObjectType(videoFile.FullName()), .TunerFriendlyID = tunerFriendlyID})

                        End If
                    End If
                Catch ex As Exception
                    LogException(ex)
                End Try
            Next
            Me.step3ListView.ResumeLayout()
            SetListViewContextMenu(Me.step3ListView, Me.optimiseContextMenu, False)
        Catch outerEx As Exception
            LogException(outerEx)
        End Try
    End Sub

    ''' <summary>
    ''' Sorts the list in place by ascending file creation time, comparing each position with every
    ''' later one and swapping when the earlier file is newer. For example, files created at times
    ''' 3, 1, 2 become 1, 3, 2 and then 1, 2, 3. A String() array passed in is sorted in place. An
    ''' empty or one-item list is returned unchanged. Any exception is discarded, and the list is
    ''' returned in whatever order it had reached.
    ''' </summary>
    Private Function SortByCreationTime(ByVal files As IList(Of String)) As IList(Of String)
        Try
            Dim i As Integer = 0
            If files.Count > 0 Then
                While i <> files.Count - 1
                    For j As Integer = i + 1 To files.Count - 1
                        Dim file1 As New FileInfo(files(i))
                        Dim file2 As New FileInfo(files(j))

                        If file1.CreationTime > file2.CreationTime Then
                            Dim temp As String = files(j)
                            files(j) = files(i)
                            files(i) = temp
                        End If
                    Next
                    i += 1
                End While
            End If
        Catch ex As Exception
        End Try
        Return files
    End Function

#End Region

#End Region

End Class
