' Helper members of the recorder form: they decide whether a tuner's capture file is still named
' inside its SBE profile, build capture-folder paths and lists of metadata files, check free space
' and busy tuners before an action, switch each tuner's active and inactive icons, delete leftover
' "DVR_" transcoding output, adapt the layout to small screens and build open-file dialog filters.
' The class's converter, th and AbortAllConversion fields are shared here: IsTranscoding reads th,
' while StopConverter and DisposeConverter act on converter in two separate steps. The icon
' methods all run through SetActiveTunerIconVisible and GetTunerIconControl. The list-view helpers
' call themselves back through Invoke so that controls are touched on their own thread.
Imports System.IO
Imports System.Threading.Thread
Imports System.Text.RegularExpressions
Imports CaptureAndConvert.Utilities
Imports System.Windows.Forms
Imports System.Text
Imports ElvaRia.Components.MediaEditor.VideoConversion
Imports CaptureAndConvert

Imports CaptureAndConvert.Utilities.FileSystemUtils
Imports ElvaRia.Components.MediaEditor.MediaContainerSplitter
Imports OBLETRA.Utility

Partial Public Class CDVRMultipleCaptureDevices
    Inherits System.Windows.Forms.Form

#Region "Declaration"
    Public Delegate Sub CompressionCompleteEventHandler()
    Public Delegate Sub LowHDSpaceHander(ByVal lowHDSpace As UInt64)
    Public Delegate Sub TranscodeVideoErrorHandler(ByVal videoTranscodeErr As String)

    ''' <summary>
    ''' Space levels from lowest to highest; DisplayLowSpaceWarningMessage acts only on LOW_HD.
    ''' </summary>
    Public Enum HDSpaceStatus As Integer
        LOW_HD = 0
        WARNING_HD = 1
        HIGH_HD = 2
    End Enum

    ''' <summary>
    ''' Status icons of the step-3 list: their indexes in its image list, which AddStep3Item fills
    ''' with the error, information and plain icons in that order.
    ''' </summary>
    Private Enum states As Integer
        Failed = 0
        Completed = 1
        Ready = 2
    End Enum

#End Region

#Region "Control Declaration"
#End Region

#Region "Private Shared Functions"
    ''' <summary>
    ''' Skips add-external-video actions. Otherwise it takes the tuner's queued item that has a
    ''' valid SBE profile, copies that profile to "__tmp_&lt;name&gt;&lt;SBE extension&gt;" in the
    ''' capture directory, reads the copy as UTF-8 text and deletes it. It then tests whether that
    ''' text contains the item's output path after Utf8ToUtf16. Any exception, such as a failed
    ''' copy, is logged and gives False.
    ''' </summary>
    Private Function IsCapturedWTVFileReferredBySBEProfile(ByVal item As TunerScheduleItem) As Boolean
        Try
            Dim isDone = False
            ' Only if it's a recording request
            If Not item.m_tuner.IsTunerAction_ADD_EXTERNAL_VIDEO() Then
                ' Find the latest record item with a valid SBE profile.
                Dim tunerConfigObj = ActionQueue.Instance(item.tunerFriendlyID).GetItemWithValidSBEProfile()
                ' With no such queue item, isDone stays False.
                If IsNothing(tunerConfigObj) = False Then
                    Dim sbeFullPath = Path.Combine(DirectShowUtils.Instance.GetTunerCaptureDiretory(item.tunerFriendlyID).FullName, tunerConfigObj.SBEProfile)
                    ' Copy the SBE profile to a temp file.
                    Dim tempFileInfo = New FileInfo(Path.Combine(Path.GetDirectoryName(sbeFullPath), "__tmp_" + Path.GetFileNameWithoutExtension(sbeFullPath) + CaptureAndConvert.Constants.FILE_EXTENSION_SBE))
                    ' Overwrite is on, so a temp copy left by an earlier call does not make the
                    ' copy throw.
                    File.Copy(sbeFullPath, tempFileInfo.FullName, True)
                    Dim sbeContainerPath As String = Nothing
                    Try
                        ' Read the whole temp profile.
                        sbeContainerPath = Encoding.UTF8.GetString(File.ReadAllBytes(tempFileInfo.FullName))
                    Catch ex As Exception
                        ' After a failed read, sbeContainerPath stays Nothing, so the Contains
                        ' call below throws and the outer Catch returns False.
                        LogException(ex)
                    Finally
                        ' Delete the temp profile.
                        tempFileInfo.Delete()
                    End Try
                    ' The output path is built in the same tuner capture directory as the profile,
                    ' then converted before it is searched for in the profile text.
                    Dim filefullPath = Path.Combine(DirectShowUtils.Instance.GetTunerCaptureDiretory(item.tunerFriendlyID).FullName, item.m_tuner.OutputFile)
                    Dim outputFilename = CV247Utility.Instance.Utf8ToUtf16(filefullPath)

                    ' The capture file is still referred by the SBE profile.
                    isDone = sbeContainerPath.Contains(outputFilename)
                End If

            End If
            Return isDone
        Catch ex As Exception
            LogException(ex)
            Return False
        End Try
    End Function

#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Gives the root of the DVR capture folder, e.g. "D:\" for "D:\Recordings\DVR", or "C:\" when
    ''' that folder does not exist; the low-space message uses only its first character.
    ''' </summary>
    Private Function GetCaptureDriveLetter() As String
        Dim LetterOfCapturingDrive As String = "C:\"
        If Directory.Exists(GetDVRCaptureFolder) Then
            LetterOfCapturingDrive = Directory.GetDirectoryRoot(GetDVRCaptureFolder)
        End If
        Return LetterOfCapturingDrive

    End Function

    ''' <summary>
    ''' Prefixes the file name and keeps folder and extension, e.g. "D:\Rec\show.wtv" becomes
    ''' "D:\Rec\DVR_show.wtv"; RemoveAbortedTranscodingFiles deletes such "DVR_" files of type .wmv
    ''' and .avi from the capture folder.
    ''' </summary>
    Private Function GetTempDVRTranscodingVideoName(ByVal fullPathToCapturedVideoFile As String) As String
        Dim dvrTranscodingFileName As String
        dvrTranscodingFileName = "DVR_" + Path.GetFileName(fullPathToCapturedVideoFile)
        Return Path.Combine(Path.GetDirectoryName(fullPathToCapturedVideoFile), dvrTranscodingFileName)
    End Function

    Private Function IsDVREnabled() As Boolean
        Return ElvaRia.Settings.Default.EnableRecorder
    End Function

    ''' <summary>
    ''' Transcoding is judged only by whether th is set.
    ''' </summary>
    Private Function IsTranscoding() As Boolean
        Return Not (IsNothing(th))
    End Function

    ''' <summary>
    ''' The abort flag is set even when there is no converter; the result tells whether a converter
    ''' was stopped. The converter is not disposed here, which DisposeConverter does.
    ''' </summary>
    Private Function StopConverter() As Boolean
        AbortAllConversion = True
        If IsNothing(converter) = False Then
            converter.Stop()
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub DisposeConverter()
        If IsNothing(converter) = False Then
            ' Clearing the field makes a second call do nothing.
            converter.Dispose()
            converter = Nothing
        End If
    End Sub

    Private Function GetDVRCaptureFolder() As String
        Return DirectShowUtils.Instance().GetFullPathToDefaultCaptureFolder(CaptureAndConvert.ApplicationSource.DigitalVideoRecorder)
    End Function
    ''' <summary>
    ''' Logs and shows a modal warning, then returns True, only for LOW_HD; WARNING_HD and HIGH_HD
    ''' return False with no message. The text shows LowHDSpaceLowBound as formatted by
    ''' GetFormattedHDSpace and the upper-cased drive letter.
    ''' </summary>
    Private Function DisplayLowSpaceWarningMessage() As Boolean
        Dim status = GetHDSpaceStatus()
        If status = HDSpaceStatus.LOW_HD Then
            Log("Low hard drive space is detected. Video transcoding will not be started.")
            MsgBox("The ElvaRia Digital Video Recorder detected that there is less than " + _
                   CV247Utility.Instance().GetFormattedHDSpace(LowHDSpaceLowBound) + " available for recordings on " + GetCaptureDriveLetter.Substring(0, 1).ToUpper + " drive." + _
                   vbCrLf + vbCrLf + _
                   "Please free up more space to record or edit videos.", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "ElvaRia Digital Video Recorder")
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' All names are placed in the DVR capture folder whatever folder the argument has, and the
    ''' fixed entries are added whether or not the files exist. Example: "show.wtv" with
    ''' isExternalFile gives show.edit, show.add, show.chapterization.xml and show.wtv.inx, plus any
    ''' numbered add files found on disk.
    ''' </summary>
    Private Function GetDVRMetadataFileList(ByVal otuputFileNamWithExtension As String, ByVal isExternalFile As Boolean) As IList(Of FileInfo)
        Dim outputFileNameNoExtension = Path.GetFileNameWithoutExtension(otuputFileNamWithExtension)
        Dim files As New List(Of FileInfo)
        files.Add(New FileInfo(Path.Combine(GetDVRCaptureFolder(), outputFileNameNoExtension + ".edit")))
        files.Add(New FileInfo(Path.Combine(GetDVRCaptureFolder(), outputFileNameNoExtension + ".add")))
        files.Add(New FileInfo(Path.Combine(GetDVRCaptureFolder(), outputFileNameNoExtension + ".chapterization.xml")))
        If isExternalFile Then
            files.Add(New FileInfo(Path.Combine(GetDVRCaptureFolder(), Path.GetFileName(otuputFileNamWithExtension) + ".inx")))
        End If

        ' Also check for manual add files
        For Each filePath As String In Directory.GetFiles(GetDVRCaptureFolder(), outputFileNameNoExtension + "(*).add")
            files.Add(New FileInfo(filePath))
        Next

        Return files
    End Function

    ''' <summary>
    ''' When called from another thread, it runs itself again on the list view's thread through the
    ''' synchronous Invoke, and that call takes the Else branch to apply the menu.
    ''' </summary>
    Private Sub SetListViewContextMenu(lv As DVRListView, ByVal m_contextMenu As ContextMenu, Optional ByVal transcodingError As Boolean = False)
        If lv.InvokeRequired Then
            lv.Invoke(New Action(Of DVRListView, ContextMenu, Boolean)(AddressOf SetListViewContextMenu), lv, m_contextMenu, transcodingError)
        Else
            lv.SetContextMenu(m_contextMenu, transcodingError)
        End If
    End Sub

    ''' <summary>
    ''' Even indexes get the alternate colour and odd ones white, e.g. row 0 alternate, row 1 white.
    ''' </summary>
    Private Function GetDVRListAlternativeBackColor(ByVal lviIndex As Integer) As Color
        If (lviIndex Mod 2 = 0) Then
            Return CV247Utility.Instance().GetDVRBackColorListViewAlter()
        Else
            Return Color.White
        End If
    End Function

    ''' <summary>
    ''' Same even/odd rule, taken from the item's current Index, which is read on the list view's
    ''' thread through Invoke when needed.
    ''' </summary>
    Private Function GetDVRListAlternativeBackColor(ByVal lv As ListView, ByVal lvi As ListViewItem) As Color
        If lv.InvokeRequired Then
            Return CType(lv.Invoke(New Func(Of ListView, ListViewItem, Color)(AddressOf GetDVRListAlternativeBackColor), lv, lvi), Color)
        Else
            If (lvi.Index Mod 2 = 0) Then
                Return CV247Utility.Instance().GetDVRBackColorListViewAlter()
            Else
                Return Color.White
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns True when any tuner is recording or scanning, when a transcode runs (only checked if
    ''' checkTranscoding is set) or when any tuner has scheduled items. warningMsg is rebuilt from
    ''' empty with one "- " line per reason, each followed by a blank line, so a caller can show it
    ''' as a list of steps.
    ''' </summary>
    Private Function AreTunersBusy(ByVal checkTranscoding As Boolean, ByRef warningMsg As String) As Boolean
        Dim hasCapturingItems = False
        Dim hasTranscodingItems = False
        Dim hasSchedulingItems = False
        Dim hasDVBTChannelScanning = False
        warningMsg = String.Empty

        Try
            ' An exception here is logged, and the flags and lines gathered so far are kept; the
            ' scheduled-items loop below has no such guard.
            For Each ctrl As CDVRRecordControl In deviceControls
                If ctrl.IsTunerScheduleCapturing OrElse ctrl.IsTunerManualCapturing Then
                    hasCapturingItems = True
                    Dim tunerName = ActionQueue.Instance(ctrl.TunerFriendlyID).GetTunerDisplayName()
                    warningMsg += String.Format("- Stop recording on {0} (tuner {1}).", tunerName, ctrl.TunerFriendlyID.ToString()) + vbCrLf + vbCrLf
                ElseIf ctrl.IsTunerScanningDVBTChannel Then
                    hasDVBTChannelScanning = True
                    warningMsg += String.Format("- Wait for {0} channel scanning to complete.", "Freeview (DVBT)") + vbCrLf + vbCrLf
                    ' The loop stops at the first scanning tuner, so later tuners add no recording
                    ' lines; for one control, recording is checked before scanning.
                    Exit For
                End If
            Next
        Catch ex As Exception
            LogException(ex)
        End Try

        If checkTranscoding Then
            If IsTranscoding() Then
                hasTranscodingItems = True
                warningMsg += "- Cancel importing videos into the ElvaRia Library." + vbCrLf + vbCrLf
            End If
        End If

        ' Each tuner whose scheduled list has at least one row adds its own line.
        For Each ctrl As CDVRRecordControl In deviceControls
            If ctrl.scheduledItemListView.Items.Count > 0 Then
                hasSchedulingItems = True
                Dim tunerName = ActionQueue.Instance(ctrl.TunerFriendlyID).GetTunerDisplayName()
                warningMsg += String.Format("- Remove scheduled items on {0} (tuner {1}).", tunerName, ctrl.TunerFriendlyID.ToString()) + vbCrLf + vbCrLf
            End If
        Next


        If hasCapturingItems OrElse hasDVBTChannelScanning OrElse hasTranscodingItems OrElse hasSchedulingItems Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' IDs 1 to 6 map to their own picture boxes; any other ID falls back to tuner 1's boxes.
    ''' </summary>
    Private Function GetTunerIconControl(ByVal tunerFriendlyID As Byte, ByVal isActiveIcon As Boolean) As Control
        Select Case tunerFriendlyID
            Case 1 : Return If(isActiveIcon, device1ActivePictureBox, device1InActivePictureBox)
            Case 2 : Return If(isActiveIcon, device2ActivePictureBox, device2InActivePictureBox)
            Case 3 : Return If(isActiveIcon, device3ActivePictureBox, device3InActivePictureBox)
            Case 4 : Return If(isActiveIcon, device4ActivePictureBox, device4InActivePictureBox)
            Case 5 : Return If(isActiveIcon, device5ActivePictureBox, device5InActivePictureBox)
            Case 6 : Return If(isActiveIcon, device6ActivePictureBox, device6InActivePictureBox)
            Case Else : Return If(isActiveIcon, device1ActivePictureBox, device1InActivePictureBox)
        End Select
    End Function

    ''' <summary>
    ''' Unlike GetTunerIconControl, an ID outside 1 to 6 matches no case and changes nothing.
    ''' </summary>
    Private Sub SetActiveTunerIconVisible(ByVal tunerFriendlyID As Byte, ByVal isActiveIcon As Boolean, ByVal visible As Boolean)
        Select Case tunerFriendlyID
            Case 1
                If isActiveIcon Then
                    device1ActivePictureBox.Visible = visible
                Else
                    device1InActivePictureBox.Visible = visible
                End If
                Exit Select
            Case 2
                If isActiveIcon Then
                    device2ActivePictureBox.Visible = visible
                Else
                    device2InActivePictureBox.Visible = visible
                End If
                Exit Select
            Case 3
                If isActiveIcon Then
                    device3ActivePictureBox.Visible = visible
                Else
                    device3InActivePictureBox.Visible = visible
                End If
                Exit Select
            Case 4
                If isActiveIcon Then
                    device4ActivePictureBox.Visible = visible
                Else
                    device4InActivePictureBox.Visible = visible
                End If
                Exit Select
            Case 5
                If isActiveIcon Then
                    device5ActivePictureBox.Visible = visible
                Else
                    device5InActivePictureBox.Visible = visible
                End If
                Exit Select
            Case 6
                If isActiveIcon Then
                    device6ActivePictureBox.Visible = visible
                Else
                    device6InActivePictureBox.Visible = visible
                End If
                Exit Select
        End Select
    End Sub

    ''' <summary>
    ''' Hides both icons of the tuner.
    ''' </summary>
    Private Sub DisableTunerIcon(ByVal tunerFriendlyID As Byte)
        SetActiveTunerIconVisible(tunerFriendlyID, True, False)
        SetActiveTunerIconVisible(tunerFriendlyID, False, False)
    End Sub

    ''' <summary>
    ''' The inactive icon is hidden before the active one is shown, so only the active icon remains
    ''' visible, and BringToFront lifts it above overlapping controls.
    ''' </summary>
    Private Sub EnableActiveTunerIcon(ByVal tunerFriendlyID As Byte)
        SetActiveTunerIconVisible(tunerFriendlyID, False, False)
        SetActiveTunerIconVisible(tunerFriendlyID, True, True)

        GetTunerIconControl(tunerFriendlyID, True).BringToFront()
    End Sub

    ''' <summary>
    ''' Mirror of EnableActiveTunerIcon: it hides the active icon, shows the inactive one and brings
    ''' it to the front.
    ''' </summary>
    Private Sub EnableInActiveTunerIcon(ByVal tunerFriendlyID As Byte)
        SetActiveTunerIconVisible(tunerFriendlyID, True, False)
        SetActiveTunerIconVisible(tunerFriendlyID, False, True)

        GetTunerIconControl(tunerFriendlyID, False).BringToFront()
    End Sub

    ''' <summary>
    ''' X steps by 40 pixels from 240 for tuner 1 to 440 for tuner 6, always at Y 1; any other ID
    ''' reaches End Function with no Return and so gives the default Point (0, 0).
    ''' </summary>
    Private Function GetTunerIconPosition(ByVal tunerFriendlyID As Byte) As System.Drawing.Point
        Select Case tunerFriendlyID
            Case 1 : Return New System.Drawing.Point(240, 1)
            Case 2 : Return New System.Drawing.Point(280, 1)
            Case 3 : Return New System.Drawing.Point(320, 1)
            Case 4 : Return New System.Drawing.Point(360, 1)
            Case 5 : Return New System.Drawing.Point(400, 1)
            Case 6 : Return New System.Drawing.Point(440, 1)
        End Select
    End Function

    ''' <summary>
    ''' Deletes "DVR_*.wmv" files with their same-named .srt subtitle files, then "DVR_*.avi" files;
    ''' the first exception is logged and stops the remaining deletions.
    ''' </summary>
    Private Sub RemoveAbortedTranscodingFiles()
        ' Remove all aborted transcoding files in the folder
        Try
            For Each filenamewithpath In Directory.GetFiles(GetDVRCaptureFolder(), "DVR_*.wmv")
                Dim fileinfo As New FileInfo(filenamewithpath)
                If fileinfo.Exists Then fileinfo.Delete()
                Dim fileinfosb As New FileInfo(Path.ChangeExtension(fileinfo.FullName, ".srt"))
                If fileinfosb.Exists Then fileinfosb.Delete()
            Next

            For Each filenamewithpath In Directory.GetFiles(GetDVRCaptureFolder(), "DVR_*.avi")
                Dim fileinfo As New FileInfo(filenamewithpath)
                If fileinfo.Exists Then fileinfo.Delete()
            Next
        Catch ex As Exception
            LogException(ex)
        End Try
    End Sub

    ' Adjust the font and window size to fit in small screen after InitializeComponent()
    Private Sub CheckAndInitializeDVRInSmallScreen()

        Log("Screen.PrimaryScreen.Bounds: " & Screen.PrimaryScreen.Bounds.ToString)

        ' Layout is changed only on a small screen; the screen bounds are logged in either case.
        If CV247Utility.Instance().IsSmallScreenDVR() Then
            Dim fontName As String = "Segoe UI"
            Dim fontSize As Single = 8.25F

            AutoSize = True
            AutoSizeMode = AutoSizeMode.GrowAndShrink

            Font = New System.Drawing.Font(fontName, fontSize, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))

            editQueueItemColumnHeader.Width = step2ListView.Width - 34

            optimiseQueueColumnHeader.Width = step3ListView.Width - 70

            VideoSettingsLinkLabel.AutoSize = True
            ' With AutoSize on, the link is right-aligned 10 pixels from the form's right edge and
            ' moved 2 pixels down.
            VideoSettingsLinkLabel.Location = New System.Drawing.Point(Me.Width - 10 - VideoSettingsLinkLabel.Width, VideoSettingsLinkLabel.Location.Y + 2)

            Label4.AutoSize = True
            Label4.Margin = New Padding(0, 0, 0, 10)

            optimisationStatusLabel.AutoSize = True

            ' repositionX is the gap between the start button's right edge and the form's right
            ' edge. Example: form width 800, button X 650 and width 120 give 30; a value label 50
            ' wide goes to X 720, so its right edge (770) lines up with the button's, and the
            ' caption label sits 2 pixels left of it.
            Dim repositionX As Integer = Me.Width - startOptimiseButton.Location.X - startOptimiseButton.Width
            encodingTimeRemainingValueLabel.AutoSize = True
            encodingTimeRemainingValueLabel.Location = New System.Drawing.Point(Me.Width - repositionX - encodingTimeRemainingValueLabel.Width, encodingTimeRemainingValueLabel.Location.Y)
            encodingTimeRemainingLabel.AutoSize = True
            encodingTimeRemainingLabel.Location = New System.Drawing.Point(encodingTimeRemainingValueLabel.Location.X - 2 - encodingTimeRemainingLabel.Width, encodingTimeRemainingLabel.Location.Y)

            ' Each tuner icon box sizes itself to its image.
            device1ActivePictureBox.SizeMode = PictureBoxSizeMode.AutoSize
            device1InActivePictureBox.SizeMode = PictureBoxSizeMode.AutoSize
            device2ActivePictureBox.SizeMode = PictureBoxSizeMode.AutoSize
            device2InActivePictureBox.SizeMode = PictureBoxSizeMode.AutoSize
            device3ActivePictureBox.SizeMode = PictureBoxSizeMode.AutoSize
            device3InActivePictureBox.SizeMode = PictureBoxSizeMode.AutoSize
            device4ActivePictureBox.SizeMode = PictureBoxSizeMode.AutoSize
            device4InActivePictureBox.SizeMode = PictureBoxSizeMode.AutoSize
            device5ActivePictureBox.SizeMode = PictureBoxSizeMode.AutoSize
            device5InActivePictureBox.SizeMode = PictureBoxSizeMode.AutoSize
            device6ActivePictureBox.SizeMode = PictureBoxSizeMode.AutoSize
            device6InActivePictureBox.SizeMode = PictureBoxSizeMode.AutoSize
        End If

    End Sub

    ''' <summary>
    ''' Extensions are compared without regard to case: .mp3 and .m4a give audio mode; .mp4 and .wtv
    ''' give audio mode only when ContainerHasAudioDataOnly reports audio data alone, and otherwise
    ''' video-source mode. Any other extension gives video-source mode, and an exception is logged
    ''' and returns the mode set so far.
    ''' </summary>
    Private Function GetTranscodedObjectType(ByVal sourceWTVFilePath As String) As TunerOptimiseItem.TranscodeMode
        Dim defaultTranscriptObjectType = TunerOptimiseItem.TranscodeMode.WindowsMediaVideoSourceMode
        Try
            If String.IsNullOrEmpty(sourceWTVFilePath) Then
                Exit Function
            End If

            If String.Compare(IO.Path.GetExtension(sourceWTVFilePath), CaptureAndConvert.Constants.FILE_EXTENSION_MP3, True) = 0 OrElse _
                String.Compare(IO.Path.GetExtension(sourceWTVFilePath), CaptureAndConvert.Constants.FILE_EXTENSION_M4A, True) = 0 Then
                Return TunerOptimiseItem.TranscodeMode.WindowsMediaAudioMode
            End If

            If String.Compare(IO.Path.GetExtension(sourceWTVFilePath), CaptureAndConvert.Constants.FILE_EXTENSION_MP4, True) = 0 OrElse _
               String.Compare(IO.Path.GetExtension(sourceWTVFilePath), CaptureAndConvert.Constants.FILE_EXTENSION_WTV, True) = 0 Then

                Dim audioEncodingType As AudioEncodingType = AudioEncodingType.HD_AUDIO_RECORDING
                If DirectShowUtils.Instance.ContainerHasAudioDataOnly(CaptureAndConvert.ApplicationSource.DigitalVideoRecorder, sourceWTVFilePath, audioEncodingType) Then
                    defaultTranscriptObjectType = TunerOptimiseItem.TranscodeMode.WindowsMediaAudioMode
                Else
                    defaultTranscriptObjectType = TunerOptimiseItem.TranscodeMode.WindowsMediaVideoSourceMode
                End If
            Else
                defaultTranscriptObjectType = TunerOptimiseItem.TranscodeMode.WindowsMediaVideoSourceMode
            End If

        Catch ex As Exception
            LogException(ex)
        End Try

        Return defaultTranscriptObjectType
    End Function

#End Region

#Region "Optimisder"

#Region "Event Handlers"

    Private Sub step3ListView_ItemActivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles step3ListView.ItemActivate

    End Sub

#End Region

#Region "File Filter"

    ''' <summary>
    ''' Builds an "all types" entry followed by one entry per supported extension. Example: for
    ''' ".avi" and ".mp4" the first loop makes "*.avi; *.mp4; ", trimming leaves "*.avi; *.mp4", and
    ''' the result is "Media files (all types)|*.avi; *.mp4|AVI files (*.avi)|*.avi|MP4 files
    ''' (*.mp4)|*.mp4".
    ''' </summary>
    Private Function GetOpenVideoFileDialogFilterText() As String
        Dim filter As String = String.Empty

        For Each videoFileType As String In PlaybackInfo.GetCVSupportedFileList()
            filter &= String.Format("*{0}; ", videoFileType)
        Next
        ' Trim removes the trailing space before TrimEnd removes the last ";" separator.
        filter = filter.Trim().TrimEnd(";"c)
        filter = String.Format("Media files (all types)|{0}", filter)

        For Each videoFileType As String In PlaybackInfo.GetCVSupportedFileList()
            filter = String.Format("{0}|{1} files (*{2})|*{2}", filter, videoFileType.Trim("."c).ToUpper(), videoFileType)
        Next

        Return filter
    End Function

    ''' <summary>
    ''' Fixed list of five format groups, then a combined "Common Video Formats" entry that also
    ''' includes .mp4 and .mov, which no single group lists.
    ''' </summary>
    Private Function GetOpenVideoFileDialogFilterTextInFixGroup() As String
        Return ("AVI Video Files|*.avi|" & "MPEG Video Files|*.mpg;*.mpeg;*.mpe;*.m1v;*.m2v;*.vob|" & "DivX Video Files|*.divx|" & "DVR-MS Video Files|*.dvr-ms|" & "Windows Video Files|*.wmv;*.asf|" & "Common Video Formats|*.avi;*.mpg;*.divx;*.dvr-ms;*.mpeg;*.mpe;*.m1v;*.m2v;*.wmv;*.asf;*.mp4;*.mov")
    End Function

#End Region

#End Region

End Class
