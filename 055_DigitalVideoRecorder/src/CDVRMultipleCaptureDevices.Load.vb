Option Explicit On
Option Strict On

Imports System.IO
Imports ElvaRia.Components.DVR
Imports ElvaRia.Components.PackageInstaller
Imports ElvaRia.Components.WinExplorer
Imports CaptureAndConvert.Constants
Imports System.Drawing
Imports System.Threading
Imports System.Text.RegularExpressions

Imports CV_DTTChannel = CaptureAndConvert.DTTChannel
Imports CV_XmlHDHRTunerAction = OBLETRA.XmlDVRTunerAction
Imports OBLETRA.Utility
Imports CV_XmlTuningFile = CaptureAndConvert.XmlTuningFile

Partial Public Class CDVRMultipleCaptureDevices
    Inherits System.Windows.Forms.Form

    Private Sub CDVR_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' This runs before GetDVRCaptureFolder is read below, so the folder created there is
            ' built from the cleared value.
            If CV247Utility.Instance().IsDVRCapturePathRegistryInWindowsTemp Then
                CaptureAndConvert.Utilities.RegistryEditor.Instance.WriteCVLibraryRegistryValue(REG_CaptureFolder, "")
            End If

            CaptureAndConvert.Utilities.DirectShowUtils.Instance.Init(CaptureAndConvert.ApplicationSource.DigitalVideoRecorder)

            'creating recording folder
            Dim droot As New DirectoryInfo(GetDVRCaptureFolder())
            If Not droot.Exists Then
                Call droot.Create()
            End If

            ' Failures while showing the load screen are ignored; cvbls may then stay Nothing,
            ' which is checked before closing it.
            Try
                ElvaRia.Components.Configuration.CConfig.DVR.CountryCode = CInt(ElvaRia.Resources.CountryCode)
                cvbls = New CVBasicLoadScreen("ElvaRia Digital Video Recorder is loading." + vbCrLf + vbCrLf + "Please wait...", 300, 65)
                cvbls.ShowInTaskbar = False
                cvbls.Show()
                ' Lets the load screen paint before the long checks that follow.
                Application.DoEvents()
            Catch ex As Exception
            End Try

            ' Check OS required to run DVR
            Try
                ' Any exception here is treated as an unsupported operating system and closes the
                ' form.
                CheckDVROperatingSystemRequirements()
            Catch gex As Exception
                Log("Encountered an exception in CheckDVROperatingSystemRequirements" + vbCrLf + gex.ToString)
                MsgBox("The ElvaRia Digital Video Recorder detected that your operating system does not meet the system requirements to run the ElvaRia Digital Video Recorder." + vbCrLf + vbCrLf + gex.Message, MsgBoxStyle.Exclamation, "ElvaRia Digital Video Recorder")
                Me.Cursor = Cursors.Default
                Close()
                Exit Sub
            End Try

            Try
                CaptureAndConvert.CaptureDeviceFinder.CheckSoundCardInstall()
            Catch ex As CaptureAndConvert.RecorderException
                Log("Encountered an exception in CheckSoundCardInstall" + vbCrLf + ex.ToString)
                MsgBox("The ElvaRia Digital Video Recorder could not detect a sound card." + vbCrLf + vbCrLf + "Please ensure that the sound card drivers are correctly installed.", MsgBoxStyle.Exclamation, "ElvaRia Digital Video Recorder")
                Me.Cursor = Cursors.Default
                Close()
                Exit Sub
            Catch gex As Exception
                Log("Encountered an exception in CheckSoundCardInstall" + vbCrLf + gex.ToString)
                MsgBox("The ElvaRia Digital Video Recorder could not detect a sound card." + vbCrLf + vbCrLf + "Please ensure that the sound card drivers are correctly installed.", MsgBoxStyle.Exclamation, "ElvaRia Digital Video Recorder")
                Me.Cursor = Cursors.Default
                Close()
                Exit Sub
            End Try

            ' Check system meet minimum requirements
            Try
                ' Unlike the checks above, a failure here is only logged and startup continues.
                CheckDVRSystemRequirements()
            Catch gex As Exception
                Log("Encountered an exception in CheckDVRSystemRequirements" + vbCrLf + gex.ToString)
            End Try

            Me.Cursor = Cursors.AppStarting

            ' Move obsolete DVR files to capture folder
            '
            ' In previous version of the DVR application, the *_DTTChannels.xml file is in application installation folder. After
            ' upgrade the user also run the Australia Tuner task to scan the channel to genereate the new XML file. Since the xml
            ' files are not moved from installation folder to capture folder, the DVR application cannot access it and prompt the 
            ' user to re-run channel scan after every restart. Herein, below code is to move the obsolete XML to capture folder.
            ' This move routine should be remval after couple upgrade releases.
            Try
                Dim appFolder As String = AppDomain.CurrentDomain.BaseDirectory
                Dim filePath As String = Path.Combine(GetDVRCaptureFolder, XML_FREEVIEW_CHANNELS)
                Dim obsoleteFilePath As String = appFolder + XML_FREEVIEW_CHANNELS
                If File.Exists(obsoleteFilePath) Then
                    LnLog(obsoleteFilePath & " is located in DVR installation folder. Move it...")
                    ' File.Move throws when the target exists, so an existing copy in the capture
                    ' folder is removed first.
                    If File.Exists(filePath) Then
                        File.Delete(filePath)
                    End If
                    File.Move(obsoleteFilePath, filePath)
                    LogLn("File is moved.")
                End If

                Dim tuningfiles As String() = Directory.GetFiles(appFolder, "*_DTTChannels.xml")
                For Each tuningFilePath As String In tuningfiles
                    LnLog(tuningFilePath & " is located in DVR installation folder. Move it...")
                    filePath = Path.Combine(GetDVRCaptureFolder, Path.GetFileName(tuningFilePath))
                    ' No delete precedes this move. A same-named file already in the capture
                    ' folder makes it throw, and the remaining tuning files are then left in
                    ' place.
                    File.Move(tuningFilePath, filePath)
                    LogLn("File is moved.")
                Next tuningFilePath
            Catch gex As Exception
                Log("Encountered an exception in check and moving DVR xml files." + vbCrLf + gex.ToString)
            End Try

            ' need to check is there windows media player 9 installed? if Not - show a messagebox
            Try
                ' The Windows Media Player check only tests that wmvcore.dll exists in the system
                ' folder; errors during the check are ignored.
                If Not File.Exists(System.Environment.GetFolderPath(System.Environment.SpecialFolder.System) + "\wmvcore.dll") Then
                    MsgBox("The ElvaRia Digital Video Recorder requires Windows Media Player 9 or above." + vbCrLf + vbCrLf + "Please upgrade the application and then try again.", MsgBoxStyle.Information, "ElvaRia Digital Video Recorder")
                    Me.Cursor = Cursors.Default
                    Me.Close()
                    Exit Sub
                End If
            Catch ex As Exception

            End Try

            ' need to check what is the DirectX version? if < 9 - show messagebox and ask to update it
            Dim strDirectXVersion As String = "na"
            Try
                ' If the DirectX key is missing, the exception is ignored and the version stays
                ' "na".
                strDirectXVersion = CStr(Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\\Microsoft\\DirectX").GetValue("Version", ""))
                If (strDirectXVersion = "") Or (strDirectXVersion = "na") Then
                    MsgBox("The ElvaRia Digital Video Recorder requires DirectX 9.0 or above." + vbCrLf + vbCrLf + "Please download the latest release of DirectX from http://www.microsoft.com/directx.", MsgBoxStyle.Exclamation, "ElvaRia Digital Video Recorder")
                    Me.Cursor = Cursors.Default
                    Me.Close()
                    Exit Sub
                End If
            Catch ex As Exception
            End Try

            ' before openning All Streams window let's check if DirectX installed version >= 9
            Try
                ' The second dot-separated field is read as the DirectX major number. For "na" or
                ' a value without a dot, indexing field 1 throws and is only logged, so startup
                ' goes on.
                If CInt(strDirectXVersion.Split(CChar("."))(1)) < 9 Then
                    MsgBox("The ElvaRia Digital Video Recorder requires DirectX 9.0 or above." + vbCrLf + vbCrLf + "Please download the latest release of DirectX from http://www.microsoft.com/directx", MsgBoxStyle.Exclamation, "ElvaRia Digital Video Recorder")
                    Me.Cursor = Cursors.Default
                    Me.Close()
                    Exit Sub
                End If
            Catch ex As Exception
                LogException(ex)
            End Try

            UpdateLocalSpace()
            UpdateServerSpace()

            ' Check corruption of tuning files and correct them here.
            LnLog("Check corruption of digital TV tuning files...")
            Dim dvrServiceController As New CDVRServiceController(cvbls)
            ' When the service does not start, no tuner is read. The settings link is hidden, and
            ' all six tuner icons are disabled further down.
            Dim bDVRServiceStarted As Boolean = dvrServiceController.CheckAndStartDVRRecordingService()

            Dim _NumberOfEnabledTuners As Integer = 0

            If bDVRServiceStarted Then
                ' check digital TV capture event path
                ' Inform Tuner Management Service of registered watch folder.
                Dim watchPath As DirectoryInfo = CV247Utility.Instance().GetCVDVRFileWatchDirectory()
                Log("WatchPath: " & watchPath.FullName)
                If Not watchPath.Exists Then
                    CV247Utility.Instance().CreateDirectory(watchPath)
                End If

                GetEnabledTuners()
                _NumberOfEnabledTuners = GetNumberOfEnabledTuners()
                ' allDevices stays Nothing when the DVR is not enabled, and the form then closes.
                If (allDevices Is Nothing) Then
                    Me.Close()
                    Exit Sub
                End If

                Try
                    ' Give warning message about the HDCP

                    ' Check whether the DVR should give warning message about Colossus 2.
                    ' Colossus 2 card with high definition copy protection (HDCP) support causes problem of r
                    ' recording content if connection is via HDMI cable. This may result in black screen in
                    ' recorded files.
                    Dim isColossus2Exist As Boolean = False
                    For Each action As KeyValuePair(Of OBLETRA.XmlDVRTunerAction, Boolean) In allDevices
                        ' A tuner is treated as Colossus 2 when its display name equals the enum
                        ' member name.
                        If action.Key.TunerDisplayName.Equals(System.Enum.GetName(GetType(CaptureAndConvert.CV_TUNER), CaptureAndConvert.CV_TUNER.Colossus2)) Then
                            isColossus2Exist = True
                            Exit For
                        End If
                    Next

                    If isColossus2Exist Then
                        Dim isWarningMessageAlwaysPrompted As String = CaptureAndConvert.Utilities.RegistryEditor.Instance.Read("Colossus2Check")
                        ' The flag is written before the box is shown, so the warning appears only
                        ' once per registry setting, even if showing it fails.
                        If String.IsNullOrEmpty(isWarningMessageAlwaysPrompted) OrElse (Not isWarningMessageAlwaysPrompted.Equals("1")) Then
                            CaptureAndConvert.Utilities.RegistryEditor.Instance.Write("Colossus2Check", "1")
                            MsgBox("HDMI connections support High Definition Copy Protection (HDCP), as such devices connected to the Colossus 2 cards via HDMI, and that support HDCP, will be not display copy protected content." & ControlChars.NewLine & ControlChars.NewLine, MsgBoxStyle.Information, "ElvaRia Digital Video Recorder")
                        End If
                    End If
                Catch gex As Exception
                    Log("Encountered an exception to display Colossus 2 tuner warning message.")
                End Try

                If _NumberOfEnabledTuners = 0 Then
                    noCaptureDevicesLabel.Visible = True
                End If

                ' The low bound is 200 MiB (209715200 bytes) per enabled tuner; for example 3
                ' tuners give 629145600 bytes, and no tuners give 0.
                LowHDSpaceLowBound = Convert.ToUInt64(_NumberOfEnabledTuners * CV247Constants.CVDVR_HDSPACE_THRESHHOLD)

                Log("Detected " & _NumberOfEnabledTuners & " enabled tuner cards.")
                Log("LowHDSpaceUpperBound: " & CV247Utility.Instance().GetFormattedHDSpace(LowHDSpaceUpperBound))
                Log("LowHDSpaceLowBound: " & CV247Utility.Instance().GetFormattedHDSpace(LowHDSpaceLowBound))
                DisplayLowSpaceWarningMessage()

                Dim errorCaptureDevicesMsg As String = String.Empty
                For Each action As KeyValuePair(Of OBLETRA.XmlDVRTunerAction, Boolean) In allDevices
                    ' Only enabled tuners are processed from here on.
                    If action.Value = False Then Continue For

                    ' The queue handler is attached only for tuners whose action file is valid.
                    If action.Key.IsValidFile Then
                        ' Add item if there is work to do in the queue.
                        AddHandler ActionQueue.Instance(action.Key.TunerFriendlyID).AddedCaptureItem _
                         , AddressOf OnAddStep2Item
                    End If

                    ' UI event registration
                    ' Work around solution for tuners which is not yet setup dvb tuning xml.
                    ' Perform validation DVB XML check if it is yes
                    If CDVRRecordControl.Instance(action.Key.TunerFriendlyID).IsDTTChannleScanned(action.Key.TunerFriendlyID) Then
                        ' Enum.Parse throws when TunerDisplayName is not a CV_TUNER name. It sits
                        ' outside the inner Try, so that goes to the fatal error handler.
                        Dim CVTunerDisplayName As String = CaptureAndConvert.Utilities.DirectShowUtils.Instance.GetTunerDisplayName(CType([Enum].Parse(GetType(CaptureAndConvert.CV_TUNER), action.Key.TunerDisplayName), CaptureAndConvert.CV_TUNER))
                        Try
                            Dim FreeViewFile As FileInfo = CaptureAndConvert.Utilities.DirectShowUtils.Instance.GetFreeViewXMLFileInfo(CaptureAndConvert.ApplicationSource.DigitalVideoRecorder, action.Key.TunerFriendlyID)
                            If FreeViewFile.Exists Then 'Check corruption of digital TV tuning files
                                LnLog("[T" & action.Key.TunerFriendlyID.ToString & "] found " & FreeViewFile.FullName & ". Checking if it is corrupted...")
                                ' A file for which no network list can be read counts as corrupt.
                                If IsNothing(CaptureAndConvert.Utilities.DirectShowUtils.Instance.GetDVBNetworkList(FreeViewFile.FullName, False)) Then
                                    ' Entries are collected so that one message lists every
                                    ' affected tuner.
                                    errorCaptureDevicesMsg += String.Format("- {0} (tuner {1})." & vbCrLf, CVTunerDisplayName, action.Key.TunerFriendlyID.ToString)
                                End If
                            End If
                        Catch ex As Exception
                            LogException(ex)
                        End Try
                    End If
                Next

                If Not errorCaptureDevicesMsg.Equals(String.Empty) Then
                    MsgBox(String.Format("The ElvaRia Digital Video Recorder detected invalid {0} tuning XML files on following TV tuners:", "Freeview (DVBT)") & vbCrLf & vbCrLf & errorCaptureDevicesMsg & vbCrLf & String.Format("Please rescan to enable access to {0} channels.", "Freeview (DVBT)"), MsgBoxStyle.Exclamation, "ElvaRia Digital Video Recorder")
                End If

                For Each action As KeyValuePair(Of OBLETRA.XmlDVRTunerAction, Boolean) In allDevices
                    If action.Value = False Then Continue For
                    'this work only if in dvr folder we have files
                    CheckAndRemoveDVR_Prefix(action.Key.TunerFriendlyID)

                    ' Tuners with an invalid action file get no record control and no wait event.
                    If Not action.Key.IsValidFile Then Continue For
                    ' Dictionary.Add throws on a repeated TunerFriendlyID, which ends in the fatal
                    ' error handler below.
                    cvEventListWaitForTunerQueueStart.Add(action.Key.TunerFriendlyID, New ManualResetEvent(False))

                    Dim deviceControl As CDVRRecordControl
                    ' This one is for normal capture
                    deviceControl = CDVRRecordControl.Instance(action.Key.TunerFriendlyID)
                    ' This is a placeholder position; the resize logic places the control.
                    deviceControl.Location = New Point(0, 32) ' To be updated via resizing process.

                    ' Event registration
                    AddHandler deviceControl.OnTooltipContentUpdate, AddressOf Me.UpdateTooltipContent
                    AddHandler deviceControl.EventUpdateLocalSpace, AddressOf OnUpdateLocalSpace
                    AddHandler deviceControl.DVBTChannelScanRequest, AddressOf OnEventDVBTChannelScanRequest
                    AddHandler deviceControl.OnTunerActionQueueStarted, AddressOf OnTunerActionQueueStarted
                    deviceControls.Add(deviceControl)
                Next

                ' Controls are added to the form only after all of them are built and wired.
                For Each deviceControl As CDVRRecordControl In deviceControls
                    Me.Controls.Add(deviceControl)
                    Log("deviceControl " & deviceControl.TunerFriendlyID.ToString & " is initialized.")
                Next

            Else
                VideoSettingsLinkLabel.Hide()
            End If

            Log("cvEventListWaitForTunerQueueStart size: " & cvEventListWaitForTunerQueueStart.Count.ToString())
            Try
                LogLn("Blocked. Wait for tuners to complete tuner initialization...")
                ' These are the events added per tuner above, with OnTunerActionQueueStarted
                ' registered for each control. The wait lasts up to 10 seconds; its result is only
                ' logged and startup continues either way.
                Dim retValue As Boolean = WaitAll(cvEventListWaitForTunerQueueStart.Values.ToArray(), 10000, True)
                LnLog("UnBlocked. Tuner initialization done, retValue: " & retValue.ToString())

                ' release resources
                For Each pair As KeyValuePair(Of Integer, ManualResetEvent) In cvEventListWaitForTunerQueueStart
                    If Not IsNothing(pair) Then
                        pair.Value.Close()
                    End If
                Next

                cvEventListWaitForTunerQueueStart.Clear()
                ' The dictionary is released after load, so any later use of this field needs a
                ' new instance.
                cvEventListWaitForTunerQueueStart = Nothing


                Try
                    ' Added to show list of in progress capturing.
                    populateStep2ListView()
                Catch ex As Exception

                End Try

                populateOptimiseListView()
            Catch ex As Exception
                LogException(ex)
            End Try

            ' Display TV tuner
            ' -----------------
            ' Update TV turner icons positions and disable TV tuner which is not available in Digital Video Recorder interface.
            If IsNothing(allDevices) Then
                ' There are six tuner icon slots, numbered 1 to 6.
                For i As Byte = 1 To CV247Constants.CVDVR_MAX_SUPPORT_TUNERS
                    DisableTunerIcon(i)
                Next
            Else
                ' Enabled tuners are packed into consecutive icon positions from 1, in list order.
                ' Disabled tuners have their icon disabled by their own ID.
                Dim iEnableTunerPosition As Byte = 1

                For Each action As KeyValuePair(Of OBLETRA.XmlDVRTunerAction, Boolean) In allDevices
                    If action.Value = False Then
                        DisableTunerIcon(action.Key.TunerFriendlyID)
                    Else
                        ' Both icon variants of a tuner are moved to the same position.
                        GetTunerIconControl(action.Key.TunerFriendlyID, True).Location = GetTunerIconPosition(iEnableTunerPosition)
                        GetTunerIconControl(action.Key.TunerFriendlyID, False).Location = GetTunerIconPosition(iEnableTunerPosition)
                        iEnableTunerPosition += CByte(1)
                    End If
                Next

                ' Disable remaing TV tuner icons.
                If allDevices.Count < CV247Constants.CVDVR_MAX_SUPPORT_TUNERS Then
                    ' Icon slots numbered above the list count are disabled.
                    For i As Byte = CType(allDevices.Count + 1, Byte) To CV247Constants.CVDVR_MAX_SUPPORT_TUNERS
                        DisableTunerIcon(i)
                    Next
                End If
            End If

            VideoSettingsContextMenu = New ContextMenu
            VideoSettingsContextMenu.MenuItems.Add("Recording Folder", AddressOf showRecordingFolderSettings)
            If IsDVREnabled() Then
                VideoSettingsContextMenu.MenuItems.Add("Tuner Settings", AddressOf ShowDevicesSettings)
            End If

            VideoSettingsLinkLabel.ContextMenu = VideoSettingsContextMenu
            AddHandler VideoSettingsContextMenu.Popup, AddressOf VideoSettingsContextMenu_Popup

            If Not IsNothing(cvbls) Then
                cvbls.Close()
                cvbls = Nothing
            End If

            BringToFront()

            If _NumberOfEnabledTuners > 0 Then
                ' This is reached only with at least one enabled tuner; the first enabled entry in
                ' list order becomes the active control.
                ActiveDeviceControl(allDevices.Find(Function(p1) p1.Value = True).Key.TunerFriendlyID)
            End If

            SetFunctionWhenLowHDSpace()

            ' The timer is started only when disk space is not fully functional.
            If GetHDSpaceStatus() <> HDSpaceStatus.HIGH_HD Then
                lowHDSpaceDetectTimer.Enabled = True
            End If

            ' Remove temp transcoding files if there is any files got leave behind due to power failure or system hang last time.
            RemoveAbortedTranscodingFiles()

            Me.Cursor = Cursors.Default
        Catch ex As Exception
            LogException(ex)

            MsgBox(String.Format("The ElvaRia Digital Video Recorder encountered a fatal error whilst inilization.{0}Please try to restart the ElvaRia Digital Video Recorder.", vbCrLf & vbCrLf + ex.Message), MsgBoxStyle.Exclamation, "ElvaRia Digital Video Recorder")
            Me.Cursor = Cursors.Default
            Close()
        End Try
    End Sub

    ''' <summary>
    ''' One work item per handle waits for that handle and sets its slot in waitResults; the last
    ''' one to finish ends the wait. After the timed wait the slots are read as they stand, so a
    ''' handle not yet signalled counts as failure. An empty array returns True at once.
    ''' </summary>
    Private Function WaitAll(ByVal waitHandles As WaitHandle(), ByVal millisecondsTimeout As Integer, ByVal exitContext As Boolean) As Boolean
        LnLog("WaitAll...")
        Log("waitHandles size: " & waitHandles.Length.ToString())

        Dim allSucceeded As Boolean = True
        Dim AllFinished As New ManualResetEvent(waitHandles.Length = 0)
        Dim remaining As Integer = waitHandles.Length
        Dim waitResults As New List(Of Boolean)(waitHandles.Length)

        For i As Integer = 0 To waitHandles.Length - 1
            waitResults.Add(False)
            Dim idx As Integer = i
            ' The host class is using a ThreadFactory that will provider a new thread pool which is 
            ' dedicated for the host class. We need to check if there are resource intensive thread 
            ' which is using resources(CPU usage) for a long time, if not then it is OK to call 
            ' Threadfactory.QueueUserWorkItem to get a reserved thread.
            ' Otherwise, get threads from the default ThreadPool will be a better choice.
            CaptureAndConvert.Utilities.ThreadFactory.QueueUserWorkItem(
               (Sub()
                    Try
                        ' An exception here leaves the slot False, so that handle counts as not
                        ' signalled.
                        waitResults(idx) = waitHandles(idx).WaitOne()
                    Catch ex As Exception
                    End Try
                    If Interlocked.Decrement(remaining) = 0 Then AllFinished.Set()

                    ' If we have been set to exit, this thread will be cleaned up for us.
                    If (exitContext) Then
                        Exit Sub
                    End If
                End Sub)
           )
        Next

        If millisecondsTimeout < 0 Then
            AllFinished.WaitOne()
        Else
            Log("Blocked. AllFinished.WaitOne(millisecondsTimeout, exitContext)...")
            AllFinished.WaitOne(millisecondsTimeout, exitContext)
            Log("Unblocked. AllFinished.WaitOne(millisecondsTimeout, exitContext).")
        End If

        For Each flag As Boolean In waitResults
            Log(String.Format("waitResults({0}):{1}", waitResults.IndexOf(flag).ToString, flag.ToString))
            If Not flag Then
                allSucceeded = False
                Exit For
            End If
        Next

        Return allSucceeded
    End Function

    Private Sub VideoSettingsContextMenu_Popup(ByVal sender As Object, ByVal e As EventArgs)
        For Each item As MenuItem In VideoSettingsContextMenu.MenuItems
            If item.Text = "Tuner Settings" Then
                ' This is evaluated each time the menu opens, so it follows the current tuner
                ' list; items after "Tuner Settings" are not visited.
                item.Enabled = allDevices.Count > 0
                Exit Sub
            End If
        Next
    End Sub

    Private Sub SetFunctionWhenLowHDSpace()
        ' Only the LOW_HD state hides editing; other low-space states keep it
        ' available.
        Dim isEnable As Boolean = GetHDSpaceStatus() <> HDSpaceStatus.LOW_HD
        EditRecordingToolStripMenuItem.Visible = isEnable
        startEditButton.Enabled = isEnable
    End Sub

    Private Sub CheckOrphanChapterizationFiles()
        ' there should not be a ".chapterization.xml" file that is not ".edit.add.chapterization.xml"
        ' (if there is a ".chapterization.xml" file that is not ".edit.add.chapterization.xml", then
        'that particular ".chapterization.xml" is orphaned/not going to convert/processing)
        Dim droot As New DirectoryInfo(GetDVRCaptureFolder())
        For Each previewChapterizationXmlFile As FileInfo In droot.GetFiles("*.chapterization.xml")
            ' find matching edit file and if not exists delete this chapterization 'file
            Dim previewEditFile As New FileInfo(previewChapterizationXmlFile.FullName.Remove(previewChapterizationXmlFile.FullName.Length - ".chapterization.xml".Length) & ".edit")
            If Not New FileInfo(Path.ChangeExtension(previewEditFile.FullName, ".add")).Exists Then previewChapterizationXmlFile.Delete()
        Next previewChapterizationXmlFile
    End Sub

    Private Sub CheckOrphanVideoFiles(ByVal fileExtension As String)
        Dim previewVideoFiles As String() = Directory.GetFiles(GetDVRCaptureFolder(), "*" & fileExtension)
        For Each previewVideoFileName As String In previewVideoFiles
            ' find matching edit file and if not exists delete this "wmv/mp4" file
            Dim previewVideoFile As New FileInfo(previewVideoFileName)
            ' For example, "clip.wmv" is deleted unless "clip.edit" exists beside it;
            ' fileExtension is expected to include the leading dot.
            If Not New FileInfo(Path.ChangeExtension(previewVideoFileName, ".edit")).Exists Then previewVideoFile.Delete()
        Next previewVideoFileName
    End Sub

    Private Sub CheckOrphanSRTFiles()
        Dim srtFiles As String() = Directory.GetFiles(GetDVRCaptureFolder(), "*" & CaptureAndConvert.Constants.FILE_EXTENSION_SRT)
        For Each srtFileName As String In srtFiles
            ' find matching DVRMS file and if not exists delete this 'SRT' file
            Dim srtFile As New FileInfo(srtFileName)
            ' An SRT file is deleted unless a file with the same name and the DVRMS extension
            ' exists.
            If Not New FileInfo(Path.ChangeExtension(srtFileName, CaptureAndConvert.Constants.FILE_EXTENSION_DVRMS)).Exists Then srtFile.Delete()
        Next srtFileName
    End Sub

    Private Sub GetEnabledTuners()
        If IsDVREnabled() Then
            ' Access to watch folder to find enabled tuner information.
            Dim actionFiles As FileInfo() = CV247Utility.Instance().GetCVDVRFileWatchDirectory().GetFiles("T*_action.xml")
            ' The list is built only once; a second call keeps the existing entries. Action files
            ' that are not valid or cannot be read are left out.
            If Not IsNothing(actionFiles) AndAlso IsNothing(allDevices) Then 'Read files before anything else. Tuners from file Not in the list would be added there
                allDevices = New List(Of KeyValuePair(Of CV_XmlHDHRTunerAction, Boolean))(actionFiles.Count)
                For Each actionFile As FileInfo In actionFiles
                    ' Only the single character after "T" is read as the tuner number, so
                    ' "T3_action.xml" gives tuner 3 and a two-digit name like "T12_action.xml"
                    ' would also give 1.
                    Dim xmlqueuefile As FileInfo = CV247Utility.Instance().GetWatchXMLQueueDVRAction(CV247Utility.Instance().GetCVDVRFileWatchDirectory().FullName, CByte(actionFile.Name.Substring(1, 1)))
                    Dim action As CV_XmlHDHRTunerAction = CV247Utility.Instance().ReadXmlDVRTunerAction(xmlqueuefile)
                    If Not IsNothing(action) AndAlso action.IsValidFile() Then
                        allDevices.Add(New KeyValuePair(Of CV_XmlHDHRTunerAction, Boolean)(action, True))
                    End If
                Next actionFile
            End If

            If Not IsNothing(allDevices) Then
                GetEnabledDevices(allDevices)

                ' With more enabled tuners than allowed, the user picks which to disable. After
                ' OK, the disabled set is read again from configuration.
                If GetNumberOfEnabledTuners() > ElvaRia.Components.Configuration.CConfig.DVR.MaxTunersCount Then
                    ' we cannot continue with more tuners, then ask the user to disable one.
                    Dim actionsToShow As New List(Of CV_XmlHDHRTunerAction)
                    For Each action As KeyValuePair(Of CV_XmlHDHRTunerAction, Boolean) In allDevices
                        actionsToShow.Add(action.Key)
                    Next
                    If (New DevicesSettingsForm(actionsToShow) With {.TopMost = True}).ShowDialog() = DialogResult.OK Then
                        ' Refresh DVR.DisableTuners...
                        GetEnabledDevices(allDevices)
                    End If
                    Application.DoEvents()
                End If
            End If
        End If
    End Sub

    Private Sub GetEnabledDevices(ByVal devices As List(Of KeyValuePair(Of CV_XmlHDHRTunerAction, Boolean)))
        Dim deviceStateSplit As String() = ElvaRia.Components.Configuration.CConfig.DVR.DisabledTuners.Split(";"c)
        Dim disableIndex As List(Of Integer) = New List(Of Integer)
        For Each device As KeyValuePair(Of CV_XmlHDHRTunerAction, Boolean) In devices
            ' DisabledTuners is a ";"-separated list of device unique IDs; an entry whose ID
            ' appears in it is marked disabled.
            If Array.IndexOf(deviceStateSplit, DevicesSettingsForm.GetDeviceUniqueID(device.Key)) >= 0 Then
                disableIndex.Add(devices.IndexOf(device))
            End If
        Next
        ' Indexes are collected first and replaced afterwards because assigning into the list
        ' while a For Each runs over it makes the enumerator throw.
        For Each item As Integer In disableIndex
            ' Entries are only ever switched to False here, never back to True.
            devices(item) = New KeyValuePair(Of CV_XmlHDHRTunerAction, Boolean)(devices(item).Key, False)
        Next
    End Sub
End Class
