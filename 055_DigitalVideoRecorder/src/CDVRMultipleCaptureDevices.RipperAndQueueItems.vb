' Checks the Windows version and hardware on startup and handles logging, the step 2 edit list,
' the step 3 optimise list, DVD ripping, packaging into the shared library folder and free disk
' space. A rip starts from the "Rip DVD" submenu, which RunDvdRipper turns into a low-priority
' thread running RipDVD. EndRipDVD then runs back on the UI thread and queues the ripped file for
' editing. List methods called from other threads re-invoke themselves on the control's thread
' before touching items. The fields lastClickedStep2LVI and _dvdRipper carry state between the
' highlight pair and between the rip methods.
#Region "Imports"
Imports System.IO
Imports System.Threading
Imports System.Reflection
Imports System.ComponentModel.Design
Imports CaptureAndConvert
Imports OBLETRA
Imports System.Xml
Imports ElvaRia.DVDRIP.BLL
Imports ElvaRia.DVDRIP.Data
Imports ElvaRia.CvControls
Imports CaptureAndConvert.Utilities
Imports System.ServiceProcess
Imports OBLETRA.Utility
Imports ElvaRia.Components.CommonFolder
Imports ElvaRia.Components.MediaEditor
Imports ElvaRia.Components.Configuration
Imports ElvaRiaPackageUtil
Imports System.Xml.Linq
Imports System.Linq
Imports CaptureAndConvert.FileSharing
Imports ElvaRia.Components
Imports ElvaRia.Upload.Components
Imports ElvaRia.IO
#End Region

Partial Public Class CDVRMultipleCaptureDevices

#Region "Declaration"

#End Region

#Region " Constants "
#End Region

#Region "Dictionary"
#End Region

#Region "Check DVR operating system browser requirements"
    ''' <summary>
    ''' QueryForProperties must run first because the version flags and service pack number are read
    ''' from it. The method throws on the first unsupported case, so callers must catch to report
    ''' it. Example: XP with ServicePackMajorNumber 1 takes the XP branch and throws because 1 &lt;
    ''' 2.
    ''' </summary>
    Private Sub CheckDVROperatingSystemRequirements()
        _osd.QueryForProperties()
        If _osd.IsUnknownWindowsVersion Then
            Throw New Exception _
                ("ElvaRia Digital Video Recorder does not support current Windows version.")
        End If

        ' The branches are ElseIf, so only the first platform flag that is true gets its service
        ' pack check.
        If _osd.IsWindowsServer2008 Then
            Throw New Exception _
                ("ElvaRia Digital Video Recorder does not support Windows Server 2008.")

        ElseIf _osd.IsWindowsVista Then
            If _osd.ServicePackMajorNumber < 1 Then
                Throw New Exception _
                    ("ElvaRia Digital Video Recorder does not support Windows Vista without Service Pack 1 being installed.")
            End If

        ElseIf _osd.IsWindowsXP Then
            If _osd.ServicePackMajorNumber < 2 Then
                Throw New Exception _
                    ("ElvaRia Digital Video Recorder does not support Windows XP without Service Pack 2 being installed.")
            End If

        ElseIf _osd.IsWindowsServer2003 Then
            If _osd.ServicePackMajorNumber < 2 Then
                Throw New Exception _
                    ("ElvaRia Digital Video Recorder does not support Windows Server without Service Pack 2 being installed.")
            End If

        ElseIf _osd.IsWindows2000 Then
            Throw New Exception _
                 ("ElvaRia Digital Video Recorder does not support Windows 2000.")
        End If
    End Sub

    ''' <summary>
    ''' Logs what the processor and video adapter detectors find short of the DVR's needs.
    ''' </summary>
    Private Sub CheckDVRSystemRequirements()
        ' Creates a processor detector and a video adapter detector from their factories so both
        ' go through the same query-then-check sequence.
        For Each detector As DVRSystemDetector In New DVRSystemDetector() {New ProcessorDetectorFactory().CreateDVRSystemDetector(), New VideoAdapterDetectorFactory().CreateDVRSystemDetector()}
            detector.QueryForProperties()
            ' Each string in the returned ArrayList is only logged; nothing is thrown, so unmet
            ' hardware needs never stop startup here.
            For Each problem As String In CType(detector.CheckDVRSystemRequirements(), ArrayList)
                Log(problem)
            Next
        Next
    End Sub
#End Region

#Region "Log Helper"
    ''' <summary>
    ''' These helpers forward the message unchanged to the matching DVRUtility method.
    ''' </summary>
    Sub Log(ByVal msg As String)
        DVRUtility.Log(msg)
    End Sub

    Sub LnLog(ByVal msg As String)
        DVRUtility.LnLog(msg)
    End Sub

    Sub LogLn(ByVal msg As String)
        DVRUtility.LogLn(msg)
    End Sub

    ''' <summary>
    ''' A null exception is ignored and any failure while logging is swallowed, so catch blocks that
    ''' call this cannot throw from it.
    ''' </summary>
    Private Sub LogException(ByVal ex As Exception)
        Try
            If Not IsNothing(ex) Then
                DVRUtility.Log(ex.ToString)
            End If
        Catch
        End Try
    End Sub
#End Region

#Region "Step 2 List View Highlighting"
    ''' <summary>
    ''' When called off the UI thread, it re-invokes itself on the list's thread and returns, so the
    ''' body below only runs on the UI thread.
    ''' </summary>
    Private Sub HighlightStep2LVI()
        If (step2ListView.InvokeRequired) Then
            step2ListView.Invoke(New Action(AddressOf HighlightStep2LVI))
            Exit Sub
        End If
        If step2ListView.Items.Count > 0 Then
            step2ListView.SelectedItems.Clear() 'unselect other step 2 items
            ' Highlights the last item by index, not the clicked one, and keeps it in
            ' lastClickedStep2LVI so UnHighlightStep2LVI can restore its colours.
            lastClickedStep2LVI = step2ListView.Items(step2ListView.Items.Count - 1)
            lastClickedStep2LVI.Focused = True
            lastClickedStep2LVI.BackColor = CV247Utility.Instance().GetDVRBackColorListViewHighlight()
            lastClickedStep2LVI.ForeColor = SystemColors.Window
            ' Only the item's bounds are invalidated, which is enough to repaint the new colours.
            step2ListView.Invalidate(lastClickedStep2LVI.Bounds)
            lastClickedStep2LVI.EnsureVisible()
        End If
    End Sub

    Private Sub UnHighlightStep2LVI()
        If (step2ListView.InvokeRequired) Then
            step2ListView.Invoke(New Action(AddressOf UnHighlightStep2LVI))
            Exit Sub
        End If
        ' A null field means nothing is highlighted, so a second call does nothing.
        If Not IsNothing(lastClickedStep2LVI) Then
            lastClickedStep2LVI.ForeColor = step2ListView.ForeColor
            ' The back colour is recomputed from the item's index to keep the alternating row
            ' pattern.
            lastClickedStep2LVI.BackColor = GetDVRListAlternativeBackColor(lastClickedStep2LVI.Index)
            step2ListView.Invalidate(lastClickedStep2LVI.Bounds)
            lastClickedStep2LVI = Nothing
        End If
    End Sub
#End Region


#Region "DVD Ripper"
    ''' <summary>
    ''' Handles clicks on the drive items built in GetDVDMenuItem, where the drive travels in Tag.
    ''' Build controls are disabled before the thread starts so nothing is edited or optimised
    ''' during the rip. EndRipDVD enables them again.
    ''' </summary>
    Private Sub RunDvdRipper(sender As Object, e As EventArgs)
        Dim cd As CDRomDevice = DirectCast(DirectCast(sender, MenuItem).Tag, CDRomDevice)
        If Not cd Is Nothing Then
            SetBuildControlEnable(False)
            Dim t As New Thread(AddressOf RipDVD)
            ' Lowest priority lets the rip yield to the UI and capture threads.
            t.Priority = ThreadPriority.Lowest
            t.Start(cd)
        End If
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. The status label and progress bar reach the ripper through a
    ''' ServiceContainer keyed by interface type, so the ripper never holds the form directly.
    ''' </summary>
    Private Sub RipDVD(device As Object)
        Try
            Dim cd As CDRomDevice = device
            Dim sc As New ServiceContainer()
            Dim statusBarService As New LabelStatusBarService(Me.optimisationStatusLabel)
            sc.AddService(GetType(IStatusBarService), statusBarService)
            Dim progressMonitor As New ProgressBarMonitor(Me.optimiseProgressBar)
            sc.AddService(GetType(IProgressMonitor), progressMonitor)
            ' Kept in a field because EndRipDVD later reads TargetFile from it.
            _dvdRipper = New DVDRipper(cd.Drive, GetDVRCaptureFolder(), cd.VolumeName, sc)
            _dvdRipper.StartRun()
        Finally
            ' The Finally block marshals EndRipDVD to the UI thread even when the rip throws, so
            ' the build controls are re-enabled after a failed rip too.
            Me.Invoke(New MethodInvoker(AddressOf EndRipDVD))
        End Try
    End Sub

    ''' <summary>
    ''' The blank child item makes "Rip DVD" a submenu that raises Popup. GetDVDMenuItem replaces
    ''' that child with the real drive list.
    ''' </summary>
    Private Sub InitDvdRipperMenu(contextMenu As ContextMenu)
        If Not contextMenu Is Nothing Then
            Dim mi As New MenuItem("Rip DVD")
            contextMenu.MenuItems.Add(mi)
            mi.MenuItems.Add(New MenuItem(""))
            mi.Visible = False
            AddHandler mi.Popup, AddressOf GetDVDMenuItem
        End If
    End Sub

    Private Sub GetDVDMenuItem(sender As Object, e As EventArgs)
        Dim mi As MenuItem = DirectCast(sender, MenuItem)
        ' Children are rebuilt on every popup so drive and media state are current each time the
        ' menu opens.
        mi.MenuItems.Clear()

        ' Called before enumerating DVDRipGlobalData.CDRomDevices below.
        DeviceOperation.GetCDRom()

        For Each cd As CDRomDevice In DVDRipGlobalData.CDRomDevices
            Dim mii As New MenuItem(cd.Drive)
            ' Drives without media are listed but disabled, with no Click handler and no Tag, so
            ' RunDvdRipper only receives drives with media loaded.
            mii.Enabled = cd.MediaLoaded
            If cd.MediaLoaded Then
                AddHandler mii.Click, AddressOf RunDvdRipper
                mii.Text = cd.Drive + " " + cd.VolumeName
                mii.Tag = cd
            End If
            mi.MenuItems.Add(mii)
        Next
    End Sub

    ''' <summary>
    ''' One toggle for both queue lists and the edit and optimise buttons, used to lock them for the
    ''' length of a rip.
    ''' </summary>
    Private Sub SetBuildControlEnable(enable As Boolean)
        CV247Utility.Instance.UpdateComponentEnable(step2ListView, enable)
        CV247Utility.Instance.UpdateComponentEnable(step3ListView, enable)
        CV247Utility.Instance.UpdateComponentEnable(startEditButton, enable)
        CV247Utility.Instance.UpdateComponentEnable(startOptimiseButton, enable)
    End Sub

    ''' <summary>
    ''' Runs on the UI thread. A file is queued for editing, with "External" as its source, only if
    ''' the ripper's target file exists.
    ''' </summary>
    Private Sub EndRipDVD()
        SetBuildControlEnable(True)
        CV247Utility.Instance.UpdateFormProgressBarValue(optimiseProgressBar, 0) 'Reset progressbar
        ' Reading _dvdRipper assumes RipDVD got far enough to assign it.
        If File.Exists(_dvdRipper.TargetFile) Then
            Dim fi As New FileInfo(_dvdRipper.TargetFile)
            addVideoFileToEditQueue("External", _dvdRipper.TargetFile, fi.Name, False, True, DateTime.MinValue, False)
        End If
    End Sub

#End Region

#Region "Rebuild mpg(ts)"
    'show / hide rebuild index context menu while opening it.
    Private Sub editContextMenu_Opening(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles editContextMenu.Opening
        ' Rebuild index is enabled only when the first selected item's output file is MPEG; with
        ' nothing selected it stays disabled.
        Dim isMpegFile As Boolean = False
        If step2ListView.SelectedItems.Count > 0 Then
            ' The Tag is cast to TunerScheduleItem, as AddStep2Item sets it.
            If (MpegHelper.IsMpegFile(CType(step2ListView.SelectedItems(0).Tag, TunerScheduleItem).m_tuner.OutputFile)) Then
                isMpegFile = True
            End If
        End If

        RebuildIndexToolStripMenuItem.Enabled = isMpegFile
    End Sub
#End Region


#Region "Event Handler"


    ''' <summary>
    ''' Puts optimised chapter files into a new folder under the shared DVR path, writes a catalogue
    ''' XML beside it and registers it through [base].AddCLK. outputFilenames must have at least as
    ''' many entries as chapterNames, since the chapter loop indexes both by i. A null item returns
    ''' at once.
    ''' </summary>
    Private Sub MoveToSharedFolder(ByVal outputFilenames As String(), _
                                        ByVal chapterNames As String(), _
                                        ByVal outputSrtNames As String(), _
                                        ByVal targetObjectType As TunerOptimiseItem.TranscodeMode, _
                                        ByVal item As XmlDVROptimise.QItem)
        If item Is Nothing Then Exit Sub

        ' Get total duration of videos.
        Dim totalDuration As Double = 0.0
        ' This first pass sums the durations of every output file for the whole record. Each
        ' iteration sleeps 200 ms and pumps messages so the form keeps repainting.
        For Each sleepTime As String In outputFilenames
            Thread.Sleep(200)
            Application.DoEvents()
            If targetObjectType = TunerOptimiseItem.TranscodeMode.Video Then
                totalDuration += VideoUtility.GetVideoDuration(sleepTime, True)
            Else
                totalDuration += VideoUtility.GetAudioDuration(sleepTime, True)
            End If
        Next

        'invoke a clk object for the ouput folder
        Dim objectType As Integer = 1 'for VIDEO/AUDIO
        ' Object type is 1 for video and 3 for audio; any other mode keeps 1.
        If targetObjectType = TunerOptimiseItem.TranscodeMode.Audio Then
            objectType = 3
        End If

        ' A null or empty rating becomes 0, an empty or unparsable broadcast date becomes Nothing,
        ' and CInt rounds the summed duration to a whole number before formatting.
        Dim clk As New CLK() With {.Title = item.Title, .Series = item.Series, .Description = item.Description, .Rating = Convert.ToInt32(IIf(String.IsNullOrEmpty(item.Rating), 0, item.Rating)), .Source = item.Channel, .BroadcastDate = ConvertBroadcastDate(item.BroadcastDate), .Year = item.Year, .Producer = item.Creator, .LocalRefFactor = 8379L, .ObjectTypeValue = objectType, _
            .Duration = DurationUtils.ToReadableDuration(CInt(totalDuration))}

        ' The folder name is made unique against both folders and .xml files of that name, so a
        ' repeated title gets a suffix instead of overwriting.
        Dim sharedFolderPath As String = LongPath.Combine(DataPath, "Shared", DVRFolder.Instance.Path)
        Dim uniqueFolderName As String = GetUniqueFolderName(item.Title, sharedFolderPath)
        Dim clkDirectory As String = LongPath.Combine(sharedFolderPath, uniqueFolderName)
        ' The XML sits beside the folder, not inside it, for example Shared\...\News(1) and
        ' Shared\...\News(1).xml.
        Dim clkPath As String = clkDirectory + ".xml"

        Try
            LongPathDirectory.Create(clkDirectory)
        Catch e As Exception
            Throw e
        End Try
        ' Generate .clk file.

        Dim encrytor As New Encryption
        Dim cvCal As New CvCalculator()
        ' For each chapter, the duration and MD5 are taken from the source before the move and
        ' encryption, so the checksum covers the unencrypted file. The chapter path is stored
        ' relative to the shared path, as folder\file.
        For i As Integer = 0 To chapterNames.Length - 1
            Dim sourceFilePath As String = outputFilenames(i)
            Dim sourceFileName As String = LongPath.GetFileName(sourceFilePath)
            Dim destFilePath As String = LongPath.Combine(clkDirectory, sourceFileName)

            'get Duration
            Dim duration As Integer = 0
            If targetObjectType = TunerOptimiseItem.TranscodeMode.Video Then
                duration = VideoUtility.GetVideoDuration(sourceFilePath, False) ' should be in seconds
            Else
                duration = VideoUtility.GetAudioDuration(sourceFilePath, False) ' should be in seconds
            End If

            Dim clkChapter As New CLKChapter() With {.Title = chapterNames(i), .Path = uniqueFolderName + "\" + sourceFileName, .Duration = duration, .Checksum = cvCal.MD5CalcFile(sourceFilePath)}

            clk.Chapters.Add(clkChapter)

            ' The file is moved first and then encrypted in place at its destination.
            LongPathFile.Move(sourceFilePath, destFilePath, False, Nothing)
            'encryption of the files
            encrytor.EncryptFile(destFilePath)
        Next

        'move subtitle file(s) to the clk directory
        If outputSrtNames IsNot Nothing Then

            ' Subtitle files are moved alongside the chapters but are neither encrypted nor listed
            ' as chapters.
            For Each sourceFilePath As String In outputSrtNames
                Dim destFilePath As String = LongPath.Combine(clkDirectory, LongPath.GetFileName(sourceFilePath))
                LongPathFile.Move(sourceFilePath, destFilePath, False, Nothing)
            Next
        End If

        ' Save to .clk file.
        clk.Save().Save(clkPath, SaveOptions.None)

        ' Add .clk file to Common Folder.
        clk.BaseUrl = clkPath
        ' BaseUrl is set to the XML path just before registration, after the file has been saved
        ' with every chapter.
        [base].AddCLK(DVRFolder.Instance, clk)

    End Sub

    ''' <summary>
    ''' Escapes the title for use as a file name, then tries suffixes (1), (2) and so on until
    ''' neither the folder nor the .xml exists. Example: if "News" and "News(1).xml" both exist, it
    ''' returns "News(2)".
    ''' </summary>
    Private Function GetUniqueFolderName(ByVal videoTitle As String, ByVal dir As String) As String
        Dim baseTitle As String = LongPath.EscapeFileName(videoTitle, "", True)

        Dim uniqueTitle As String = baseTitle
        Dim index As Integer = 0
        Do
            Dim folderPath As String = LongPath.Combine(dir, uniqueTitle)
            Dim filePath As String = folderPath + ".xml"
            If Not LongPathDirectory.Exists(folderPath) AndAlso Not LongPathFile.Exists(filePath) Then
                Exit Do
            End If

            index += 1
            uniqueTitle = String.Format("{0}({1})", baseTitle, index)
        Loop

        Return uniqueTitle
    End Function

    ''' <summary>
    ''' Returns Nothing for null or empty input. An unparsable string is logged and also gives
    ''' Nothing, so callers never see a parse exception.
    ''' </summary>
    Private Function ConvertBroadcastDate(ByVal dateTimeValue As String) As DateTime?

        Try
            If String.IsNullOrEmpty(dateTimeValue) Then
                Return Nothing
            End If
            Return DateTime.Parse(dateTimeValue)
        Catch ex As Exception
            Log(String.Format("An error has occurred while converting the broadcast date. Details: {0}", ex.ToString()))
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads BroadcastDate from the ".edit" XML beside the file, dropping a leading "DVR_" from its
    ''' name. Example: C:\cap\DVR_show.ts becomes C:\cap/show.edit. Returns DateTime.MinValue when
    ''' the file, the element or its text is missing; text that is present but unparsable throws
    ''' from DateTime.Parse.
    ''' </summary>
    Private Function GetBroadcastDate(ByVal fileName As String) As DateTime
        Dim eqFilePath As String = Path.ChangeExtension(fileName, "edit")
        Dim eqFileInfo As New FileInfo(eqFilePath)

        If eqFileInfo.Name.StartsWith("DVR_") Then
            eqFilePath = eqFileInfo.Directory.FullName + "/" + eqFileInfo.Name.Substring(4)
            eqFileInfo = New FileInfo(eqFilePath)
        End If

        If eqFileInfo.Exists Then
            Dim doc As New XmlDocument()
            ' With no resolver, loading does not fetch external DTDs or entities.
            doc.XmlResolver = Nothing
            doc.Load(eqFilePath)

            Dim element As XmlElement = doc.SelectSingleNode("/VideoRecorderLog/EditQueue/BroadcastDate")
            If element IsNot Nothing Then
                If element.InnerText <> String.Empty Then
                    Return DateTime.Parse(element.InnerText)
                End If
            End If
        End If

        Return DateTime.MinValue
    End Function

    ''' <summary>
    ''' An event handler whose sender is the TunerScheduleItem to add.
    ''' </summary>
    Private Sub OnAddStep2Item(sender As Object, e As EventArgs)
        AddStep2Item(step2ListView, CType(sender, TunerScheduleItem))
    End Sub

#End Region

#Region "AddStep3Item"
    ''' <summary>
    ''' Re-invokes itself on the UI thread with the same arguments when called from another thread.
    ''' The existing SmallImageList is reused when present; otherwise a new 36x36, 32-bit list is
    ''' built.
    ''' </summary>
    Private Sub AddStep3Item(ByVal guiComponent As DVRListView, ByVal m_item As TunerOptimiseItem)
        ' Cross threading exception
        If guiComponent.InvokeRequired Then
            guiComponent.Invoke(New Action(Of DVRListView, TunerOptimiseItem)(AddressOf AddStep3Item), guiComponent, m_item)
            Exit Sub
        End If


        ' Add icons to list view
        Dim imageList As ImageList = guiComponent.SmallImageList
        If IsNothing(imageList) Then
            imageList = New ImageList()
            imageList.ColorDepth = ColorDepth.Depth32Bit
            imageList.ImageSize = New Size(36, 36)
        End If

        ' Add default icon(s) in case the external channel is removed.
        imageList.Images.Add(TunerComboBoxItem.GetIconResourceError(), TunerComboBoxItem.GetIconError())
        Dim errorIconIndex As Integer = imageList.Images.IndexOfKey(TunerComboBoxItem.GetIconResourceError())
        Log("errorIconIndex: " + errorIconIndex.ToString())

        imageList.Images.Add(TunerComboBoxItem.GetIconResourceInformation(), TunerComboBoxItem.GetIconInformation())
        Dim informationIconIndex As Integer = imageList.Images.IndexOfKey(TunerComboBoxItem.GetIconResourceInformation())
        Log("informationIconIndex: " + informationIconIndex.ToString())

        imageList.Images.Add(TunerComboBoxItem.GetIconResourcePlain(), TunerComboBoxItem.GetIconPlain())
        Dim plainIconIndex As Integer = imageList.Images.IndexOfKey(TunerComboBoxItem.GetIconResourcePlain())
        Log("plainIconIndex: " + plainIconIndex.ToString())

        imageList.Images.Add(TunerComboBoxItem.GetOptimiseQueuIconResource(m_item.Item.IconResource), TunerComboBoxItem.GetOptimiseQueueIcon(m_item.Item.IconResource))
        Dim optimiseQueueIconIndex As Integer = imageList.Images.IndexOfKey(TunerComboBoxItem.GetOptimiseQueuIconResource(m_item.Item.IconResource))
        Log("optimiseQueueIconIndex: " + optimiseQueueIconIndex.ToString())

        guiComponent.LargeImageList = imageList
        guiComponent.SmallImageList = imageList

        ' Add item to List View.
        Dim sourceFilePath As String = String.Empty
        Dim sourceTempFilePath As String = String.Empty
        ' When SourceType is "0", Filename is joined to the tuner's capture directory and a
        ' temporary transcoding name is derived from that path. Otherwise Filename is used as the
        ' path and the temporary path stays empty.
        If m_item.Item.SourceType.Equals("0") Then
            Dim tunerFriendlyID As Byte = m_item.TunerFriendlyID
            sourceFilePath = Path.Combine(DirectShowUtils.Instance.GetTunerCaptureDiretory(tunerFriendlyID).FullName, m_item.Item.Filename)
            sourceTempFilePath = GetTempDVRTranscodingVideoName(sourceFilePath)
        Else
            sourceFilePath = m_item.Item.Filename
        End If

        ' An item is added only if its source file or temporary file exists. The context menu and
        ' refresh below run either way.
        If File.Exists(sourceFilePath) OrElse File.Exists(sourceTempFilePath) Then
            Dim lvi As New ListViewItem(m_item.Item.Title, optimiseQueueIconIndex)
            lvi.UseItemStyleForSubItems = False
            lvi.Name = m_item.Item.Title
            lvi.Tag = m_item

            guiComponent.Items.Add(lvi)
            lvi.BackColor = GetDVRListAlternativeBackColor(guiComponent.Items.IndexOf(lvi))

            Dim addIcon = plainIconIndex
            If m_item.Item.IsTranscodeError() Then
                addIcon = errorIconIndex
            End If

            ' The Status sub-item shows the error icon for an item with a transcode error and the
            ' plain icon otherwise.
            guiComponent.Add(guiComponent.Handle, guiComponent.Items.IndexOf(lvi), TunerOptimiseItem.SubItemIndex.Status, "", 2, addIcon)
        End If

        SetListViewContextMenu(guiComponent, optimiseContextMenu, False)
        guiComponent.Refresh()

    End Sub
#End Region


#Region "AddQueueItem"
    ''' <summary>
    ''' Re-invokes itself on the UI thread when needed. With no device controls, a default
    ''' TunerComboBoxItem(1, Nothing) is used. Otherwise the channel is looked up on
    ''' deviceControls(tunerFriendlyID - 1), so tuner IDs start at 1.
    ''' </summary>
    Private Sub AddStep2Item(ByVal guiComponent As ListView, ByVal captureItem As TunerScheduleItem)
        'Cross threading exception
        If guiComponent.InvokeRequired Then
            guiComponent.Invoke(New Action(Of ListView, TunerScheduleItem)(AddressOf AddStep2Item), guiComponent, captureItem)
            Exit Sub
        End If

        'Find the TunerComboBoxItem given the channel info.
        Dim cbi As TunerComboBoxItem = Nothing
        If deviceControls Is Nothing OrElse deviceControls.Count = 0 Then
            cbi = New TunerComboBoxItem(1, Nothing)
        Else
            cbi = deviceControls(captureItem.tunerFriendlyID - 1).GetDVBChannel(0, captureItem.m_tuner.Frequency, captureItem.m_tuner.ONID, captureItem.m_tuner.TSID, captureItem.m_tuner.SID, captureItem.m_tuner.Action)
        End If

        'Add icons to list view
        Dim imageList As ImageList = guiComponent.LargeImageList
        If IsNothing(imageList) Then
            imageList = New ImageList()
            imageList.ColorDepth = ColorDepth.Depth32Bit
            imageList.ImageSize = New Size(36, 36)
        End If
        ' A null channel falls back to the placeholder icon and key. External items with a channel
        ' show the external-file icon but keep the channel's resource key.
        Dim icon As Image = If(IsNothing(cbi), TunerComboBoxItem.GetPlaceHolderIcon(), cbi.GetIcon_ListView())
        If captureItem.m_tuner.IsExternalItem AndAlso Not IsNothing(cbi) Then
            icon = cbi.GetIcon_ListView_ExternalFile()
        End If
        Dim resourceName As String = If(IsNothing(cbi), TunerComboBoxItem.GetPlaceHolderIconResource(), cbi.ChannelIconResource)

        imageList.Images.Add(resourceName, icon)
        Dim iconIndex As Integer = imageList.Images.IndexOfKey(resourceName)
        Log("iconIndex: " + iconIndex.ToString())
        guiComponent.LargeImageList = imageList
        guiComponent.SmallImageList = imageList

        Dim lvi As New ListViewItem(captureItem.m_tuner.GetDVRStep2VideoDescription(), iconIndex)
        ' Items are named by output file, and the Tag holds the schedule item that
        ' editContextMenu_Opening reads back.
        lvi.Name = captureItem.m_tuner.OutputFile

        lvi.Tag = captureItem

        guiComponent.Items.Add(lvi)
        lvi.BackColor = GetDVRListAlternativeBackColor(guiComponent.Items.IndexOf(lvi))

        ' Setting a sorter re-sorts the items by start time. The highlight below therefore lands
        ' on the last item in sorted order.
        guiComponent.ListViewItemSorter = New DVRTunerScheduleStartTimeComparer()
        guiComponent.ContextMenuStrip = editContextMenu
        ' Clearing ContextMenu leaves editContextMenu as the only menu for the list.
        guiComponent.ContextMenu = Nothing

        Me.UnHighlightStep2LVI()
        Me.HighlightStep2LVI()
        guiComponent.Refresh()
    End Sub
#End Region

#Region "Update Component Text"
    ''' <summary>
    ''' The button reads "Cancel" while transcoding and "Add to the Library" otherwise.
    ''' </summary>
    Private Sub UpdateComponentText_OptimiseButton()
        If IsTranscoding() Then
            UpdateComponentText(startOptimiseButton, "Cancel")
        Else
            UpdateComponentText(startOptimiseButton, "Add to the Library")
        End If
    End Sub

    Private Sub UpdateComponentText(cmp As System.Windows.Forms.Control, msg As String)
        CV247Utility.Instance().UpdateComponentText(cmp, msg)
    End Sub

#End Region


#Region "CheckHighHDSpace"
    ''' <summary>
    ''' Compares free bytes with two bounds. Above LowHDSpaceUpperBound gives HIGH, and above
    ''' LowHDSpaceLowBound up to the upper bound gives WARNING with a tray balloon. Anything lower
    ''' gives LOW: the detection timer and converter stop and LowHDSpaceEvent is raised. Any
    ''' exception returns LOW_HD, so an unreadable drive counts as low.
    ''' </summary>
    Public Function GetHDSpaceStatus() As HDSpaceStatus
        Try

            Dim status As HDSpaceStatus = HDSpaceStatus.HIGH_HD
            Dim hDSpace As ULong = CV247Utility.Instance() _
                .GetDVRHardDriveFreeSpaceInByte(ApplicationSource.DVR)

            'update local variable FreeSpace in DVR Folder for later file uploading check
            UpdateLocalSpace(hDSpace)

            If hDSpace > LowHDSpaceUpperBound Then
                status = HDSpaceStatus.HIGH_HD
                LnLog("High HD space.")
                ResetCVSystemTrayTooltip()

            ElseIf LowHDSpaceLowBound < hDSpace AndAlso _
                hDSpace <= LowHDSpaceUpperBound Then
                status = HDSpaceStatus.WARNING_HD
                LnLog("Middle HD space. Less than " + CV247Utility.Instance.GetFormattedHDSpace(LowHDSpaceUpperBound) + " MB left. (" + CV247Utility.Instance.GetFormattedHDSpace(hDSpace) + ").")
                Me.[base].CVTrayIcon.Text = String.Format("Hard drive space is less than {0}.", CV247Utility.Instance.GetFormattedHDSpace(LowHDSpaceUpperBound))
                Me.[base].CVTrayIcon.ShowBalloon(CVSystemTrayBallonTooltip.EBalloonIcon.Warning, Me.[base].CVTrayIcon.Text, "ElvaRia Digital Video Recorder")

            Else
                status = HDSpaceStatus.LOW_HD
                LnLog("Low HD space!!  Less than " _
                    + CV247Utility.Instance.GetFormattedHDSpace(LowHDSpaceUpperBound) + " left. (" + CV247Utility.Instance.GetFormattedHDSpace(hDSpace) + ").")
                Me.lowHDSpaceDetectTimer.Stop()
                Me.lowHDSpaceDetectTimer.Enabled = False
                Log("Low HD space timer is stopped.")
                'Stop the current capture, if any
                StopConverter()
                'End of the Stop current capture

                Me.[base].CVTrayIcon.Text = "Hard drive space is less than " _
                    + CV247Utility.Instance.GetFormattedHDSpace(LowHDSpaceLowBound) + "."
                Me.[base].CVTrayIcon.ShowBalloon(CVSystemTrayBallonTooltip.EBalloonIcon.Warning, Me.[base].CVTrayIcon.Text, "ElvaRia Digital Video Recorder")
                Log("Raising OnLowHDSpaceEvent...")
                ' The event carries the free byte count that triggered it.
                RaiseEvent LowHDSpaceEvent(hDSpace)
                Log("Raised OnLowHDSpaceEvent.")
            End If

            Return status
        Catch ex As Exception
            LogException(ex)
            Return HDSpaceStatus.LOW_HD
        End Try
    End Function
#End Region

#Region "CheckHighRAM"
    ''' <summary>
    ''' The sender is the tuner ID as a Byte, used to index the wait-handle list and set that
    ''' tuner's handle. The null and empty checks skip setting it; an index outside the list throws
    ''' and is only logged.
    ''' </summary>
    Public Sub OnTunerActionQueueStarted(ByVal sender As Object, ByVal e As EventArgs)
        Try
            LnLog("OnTunerActionQueueStarted...")
            Dim tunerFriendlyID As Byte = CType(sender, Byte)
            Log("tunerFriendlyID: " + tunerFriendlyID.ToString())

            If IsNothing(cvEventListWaitForTunerQueueStart) = False AndAlso _
               cvEventListWaitForTunerQueueStart.Count > 0 AndAlso _
               IsNothing(cvEventListWaitForTunerQueueStart(tunerFriendlyID)) = False Then

                cvEventListWaitForTunerQueueStart(tunerFriendlyID).Set()
            End If

        Catch ex As Exception
            LogException(ex)
        End Try
    End Sub
#End Region

#Region "Start Conversion-UI routine"
    ''' <summary>
    ''' Unless showWait is False, a blank line and "Please wait..." are appended. onScreen defaults
    ''' to 2000 and is passed on unchanged.
    ''' </summary>
    Protected Sub UpdateDVRLoadScreenMsg(ByVal msg As String, Optional ByVal onScreen As Integer = 2000, Optional ByVal showWait As Boolean = True)
        cvbls.UpdateMessage(msg + If(showWait, vbNewLine + vbNewLine + "Please wait...", ""), onScreen)
    End Sub

    ''' <summary>
    ''' Returns every file in the tuner's capture directory whose name starts with the base name of
    ''' sbeFileName and ends with the SBE extension constant. Example: "rec" plus any extension
    ''' gives the pattern "rec*" followed by that constant, so split parts such as rec_1 match too.
    ''' </summary>
    Private Function GetCapturedSBEFiles(ByVal tunerFriendlyID As Byte, sbeFileName As String) As IList(Of FileInfo)
        ' FileInfo only normalises the path; only its base name is used afterwards.
        Dim filePath As String = New FileInfo(Path.Combine(DirectShowUtils.Instance.GetTunerCaptureDiretory(tunerFriendlyID).FullName, sbeFileName)).FullName
        Dim fileNamePattern As String = Path.GetFileNameWithoutExtension(filePath) & "*" & CaptureAndConvert.Constants.FILE_EXTENSION_SBE
        Dim files As String() = Directory.GetFiles(DirectShowUtils.Instance.GetTunerCaptureDiretory(tunerFriendlyID).FullName, fileNamePattern)
        Dim fileInfos As New List(Of FileInfo)
        For Each file As String In files
            fileInfos.Add(New FileInfo(file))
        Next

        Return fileInfos
    End Function

#End Region

End Class
