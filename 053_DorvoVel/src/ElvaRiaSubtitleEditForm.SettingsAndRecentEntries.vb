' Keeps this editor form's user options and its recently opened movie list in step with
' My.Settings, and also holds startup setup, environment checks and a few text helpers. The recent
' list lives in three places that the methods below keep matched: two parallel StringCollections
' in settings (video paths and subtitle paths, paired by index), the cntLstMiOpenedMovies
' ArrayList, and the recent-files dropdown. Each menu item's Tag carries its
' CvMovieSubtitleEditEntry. InitializeParameters must run before LoadUserSettings, because loading
' uses ctrlText and cntLstMiOpenedMovies, which are created there. SaveUserSettings writes the
' list back.
Imports System.ComponentModel
Imports System.Threading
Imports CaptureAndConvert
Imports ElvaRia.Base
Imports ElvaRia.Components.CommonFolder
Imports ElvaRia.CvControls
Imports ElvaRia.CvControls.Utils
Imports ElvaRiaPackageUtil
Imports DorvoVel.PlayerControl
Imports DorvoVel.TextControl


Partial Friend Class ElvaRiaSubtitleEditForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Declared WithEvents so that the Handles clause on btnRefresh_Click can attach to its Click
    ''' event.
    ''' </summary>
    Private WithEvents btnRefresh As System.Windows.Forms.Button

    ''' <summary>
    ''' Builds the shortcut help shown in pnlInfo, one label and key combination per entry.
    ''' </summary>
    Private Sub SetDataGridViewInfoText()
        Try
            ' When called from a worker thread, BeginInvoke queues this same method on the UI
            ' thread and returns at once. The queued call then finds InvokeRequired False and does
            ' the work.
            If Me.InvokeRequired = True Then
                Me.BeginInvoke(New ProcedureDelegate(AddressOf SetDataGridViewInfoText))
                Exit Sub
            End If
            ' The first entry is assigned and the others are appended, so repeated calls replace
            ' the text instead of growing it. Each key string ends with CrLf and the format adds
            ' another, so entries are separated by a blank line. The longer first label gets one
            ' tab fewer than the others, which lines up the key column.
            pnlInfo.InformationText = String.Format("{0}: " + ControlChars.Tab + ControlChars.Tab + "{1}" + ControlChars.CrLf,
                                                    "Play Previous Section",
                                                    "Ctrl + Shift + [-]" + ControlChars.CrLf)
            pnlInfo.InformationText &= String.Format("{0}: " + ControlChars.Tab + ControlChars.Tab + ControlChars.Tab + "{1}" + ControlChars.CrLf,
                                                     "Play Next Section",
                                                     "Ctrl + Shift + [+]" + ControlChars.CrLf)
            pnlInfo.InformationText &= String.Format("{0}: " + ControlChars.Tab + ControlChars.Tab + ControlChars.Tab + "{1}" + ControlChars.CrLf,
                                                     "Toogle Repeat",
                                                     "Ctrl + Shift + R" + ControlChars.CrLf)
        Catch ex As ThreadAbortException
            ' A ThreadAbortException is passed on rather than logged, so only other failures reach
            ' CvLog. Every handler in this file uses the same split.
            Throw ex
        Catch ex As Exception
            Call CvLog.RecordMessage(ex,
                                     "Error occurred while setting data grid view info txt.",
                                     "{BBA14746-7769-4787-BB97-F488047D9258}")
        End Try
    End Sub

    ''' <summary>
    ''' Copies three saved options onto their controls, then rebuilds the recent list. All steps
    ''' share one Try, so a failure in an early line skips the rest, including the recent list.
    ''' </summary>
    Private Sub LoadUserSettings()
        Try

            Me.miOptionAutoCreateNew.Checked = My.Settings.AutoCreateNewSectionAfterAdding
            Me.chkRepeatPlaybackSelectedSection.Checked = My.Settings.RepeatPlaybackSelectedSection
            Me.ctrlText.InputDelay = My.Settings.InputDelay
            ' If ctrlText has not been created yet, the line above fails and this call never runs.
            Call LoadRecentOpenedMovieSubtitleEditEntries()
        Catch ex As ThreadAbortException
            Throw ex
        Catch ex As Exception
            Call CvLog.
                RecordMessage(ex, "Error occurred while loading settings.", "{2F1673B4-719A-4a92-896E-3CDD6F884CAB}")
        End Try
    End Sub

    ''' <summary>
    ''' Only assigns values into My.Settings and does not call Save itself. It mirrors
    ''' LoadUserSettings field for field.
    ''' </summary>
    Private Sub SaveUserSettings()
        Try
            My.Settings.AutoCreateNewSectionAfterAdding = Me.miOptionAutoCreateNew.Checked
            My.Settings.RepeatPlaybackSelectedSection = Me.chkRepeatPlaybackSelectedSection.Checked
            My.Settings.InputDelay = Me.ctrlText.InputDelay
            Call SaveRecentOpenedMovieSubtitleEditEntries()
        Catch ex As ThreadAbortException
            Throw ex
        Catch ex As Exception
            Call CvLog.
                RecordMessage(ex, "Error occurred while saving user settings.", "{08AF1DBD-6043-4bcd-A669-F7297EC459BD}")
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the recent-movie menu and cntLstMiOpenedMovies from the two parallel settings
    ''' collections.
    ''' </summary>
    Private Sub LoadRecentOpenedMovieSubtitleEditEntries()
        Try
            ' A settings collection that has never been written can be Nothing, so an empty one is
            ' created before Count is read.
            If My.Settings.OpenedMovies Is Nothing Then
                My.Settings.OpenedMovies = New Collections.Specialized.StringCollection()
            End If
            If My.Settings.OpenedMovieSubtitleFiles Is Nothing Then
                My.Settings.OpenedMovieSubtitleFiles = New Collections.Specialized.StringCollection()
            End If

            ' Entries are paired by index, so unequal lengths make every pairing doubtful and both
            ' lists are dropped. For example, 3 videos and 2 subtitle paths leave both empty and
            ' the menu shows only the placeholder.
            If My.Settings.OpenedMovies.Count <> My.Settings.OpenedMovieSubtitleFiles.Count Then
                Call My.Settings.OpenedMovies.Clear()
                Call My.Settings.OpenedMovieSubtitleFiles.Clear()
            End If
            ' Removes any items already loaded, so calling this again does not duplicate them.
            Call ClearRecentOpenedMovieSubtitleEditEntries()
            ' Reads in saved order. Each item is inserted at menu index 0 but appended to the
            ' ArrayList, so settings [A,B,C] give menu C,B,A and list A,B,C. A later save writes
            ' A,B,C again, keeping the order on every round trip.
            For intIdx As Integer = 0 To My.Settings.OpenedMovies.Count - 1
                Dim miNewOpenedMovieEntry As ToolStripMenuItem = Nothing
                Dim netCvSubtitleEditEntry As CvMovieSubtitleEditEntry = Nothing
                ' Each entry has its own Try, so one bad pair is logged and skipped while the rest
                ' still load.
                Try
                    netCvSubtitleEditEntry = New CvMovieSubtitleEditEntry()
                    netCvSubtitleEditEntry.SourceVideoPath = My.Settings.OpenedMovies(intIdx)
                    netCvSubtitleEditEntry.SourceSubtitleFilePath = My.Settings.OpenedMovieSubtitleFiles(intIdx)
                    miNewOpenedMovieEntry = New ToolStripMenuItem(netCvSubtitleEditEntry.SourceVideoPath, Nothing, AddressOf Me.OnRecentOpenedVideoMenuItemClick)
                    ' The click handler and the save routine both recover the paths from this Tag.
                    miNewOpenedMovieEntry.Tag = netCvSubtitleEditEntry
                    Call Me.miFileRecentOpenedMovieFiles.DropDownItems.Insert(0, miNewOpenedMovieEntry)
                    Call Me.cntLstMiOpenedMovies.Add(miNewOpenedMovieEntry)
                Catch ex As ThreadAbortException
                    Throw ex
                Catch ex As Exception
                    Call CvLog.
                         RecordMessage(ex,
                                       "Error occurred while adding opened movie to the list.",
                                       "{B304501A-8146-4080-81F3-704529491642}")
                End Try
            Next
            ' ClearRecentOpenedMovieSubtitleEditEntries made the placeholder visible. It is hidden
            ' only when at least one entry survived the loop.
            If Me.cntLstMiOpenedMovies.Count > 0 Then
                Me.miFileNoMovieRecentOpened.Visible = False
            End If
        Catch ex As ThreadAbortException
            Throw ex
        Catch ex As Exception
            Call CvLog.
                RecordMessage(ex, "Error occurred while loading recent opened movies.", "{35B8AC77-B1DD-44fb-9519-55AF09C6058F}")
        End Try
    End Sub

    ''' <summary>
    ''' Writes cntLstMiOpenedMovies back into the two settings collections, keeping the list order,
    ''' so the last item saved is the most recent.
    ''' </summary>
    Private Sub SaveRecentOpenedMovieSubtitleEditEntries()
        Try
            ' Both collections are emptied or created before the list is checked for Nothing. With
            ' no list, settings end up empty rather than stale.
            If My.Settings.OpenedMovies Is Nothing Then
                My.Settings.OpenedMovies = New Collections.Specialized.StringCollection()
            Else
                Call My.Settings.OpenedMovies.Clear()
            End If

            If My.Settings.OpenedMovieSubtitleFiles Is Nothing Then
                My.Settings.OpenedMovieSubtitleFiles = New Collections.Specialized.StringCollection()
            Else
                Call My.Settings.OpenedMovieSubtitleFiles.Clear()
            End If
            If Me.cntLstMiOpenedMovies Is Nothing Then Exit Sub
            For intIdx As Integer = 0 To Me.cntLstMiOpenedMovies.Count - 1
                Dim netEditEntry As CvMovieSubtitleEditEntry = Nothing
                Dim miSaveMsEditEntry As ToolStripMenuItem = Nothing
                Try
                    miSaveMsEditEntry = DirectCast(Me.cntLstMiOpenedMovies(intIdx), ToolStripMenuItem)
                    ' Items without an entry Tag are skipped. Each kept entry adds to both
                    ' collections one after the other, which keeps their lengths equal for the
                    ' loader's count check.
                    If miSaveMsEditEntry.Tag IsNot Nothing AndAlso
                        TypeOf miSaveMsEditEntry.Tag Is CvMovieSubtitleEditEntry Then
                        netEditEntry = CType(miSaveMsEditEntry.Tag, CvMovieSubtitleEditEntry)
                        My.Settings.OpenedMovies.Add(netEditEntry.SourceVideoPath)
                        My.Settings.OpenedMovieSubtitleFiles.Add(netEditEntry.SourceSubtitleFilePath)
                    End If
                Catch ex As ThreadAbortException
                    Throw ex
                Catch ex As Exception
                    Call CvLog.
                         RecordMessage(ex,
                                       "Error occurred while saving opened movie subtitle edit entry.",
                                       "{DEC9388A-52BC-4d04-8641-DA7FE19944E1}")
                End Try
            Next
        Catch ex As ThreadAbortException
            Throw ex
        Catch ex As Exception
            Call CvLog.RecordMessage(ex,
                                     "Error occurred while saving recent opened movie subtitle edit entries.",
                                     "{B8E18E72-B816-442d-9AE0-FC65F81D7208}")
        End Try
    End Sub

    ''' <summary>
    ''' Disposing a ToolStripItem removes it from the dropdown that owns it, so this empties the
    ''' menu as well as the list.
    ''' </summary>
    Private Sub ClearRecentOpenedMovieSubtitleEditEntries()
        Try
            ' The loop disposes items but does not change the ArrayList, so enumerating it stays
            ' valid. The list is cleared only after the loop.
            For Each tsi As ToolStripMenuItem In Me.cntLstMiOpenedMovies
                tsi.Dispose()
            Next
            Me.cntLstMiOpenedMovies.Clear()
            Me.miFileNoMovieRecentOpened.Visible = True
        Catch ex As ThreadAbortException
            Throw ex
        Catch ex As Exception
            Call CvLog.
                RecordMessage(ex, "Error occurred while clearing recent opened movies.", "{C8742CE3-790B-4459-959F-79EDE8C92D48}")
        End Try
    End Sub

    ''' <summary>
    ''' Adds the file being edited as the newest recent entry, unless it came from the library. A
    ''' path already present is moved to the front rather than listed twice.
    ''' </summary>
    Private Sub AddCurrentEditEntryToRecentOpenedEditEntryList()
        Dim intRecentEditEntryIndex As Integer = 0
        Dim netNewOpenedMovieSubtitleEntry As CvMovieSubtitleEditEntry = Nothing
        Dim miNewOpenedMovieEntry As ToolStripMenuItem = Nothing
        Try
            If Not Me.ctrlFile.RecordFromLibrary Then
                ' Matching is by video path without regard to case, so a path that differs only in
                ' letter case counts as the same movie.
                intRecentEditEntryIndex = Me.GetRecentOpenedMsEditEntryIndex(Me.ctrlFile.SourceVideoPath)
                If intRecentEditEntryIndex >= 0 Then
                    Call Me.RemoveOpenedMsEditEntryFromRecentOpenedMsEditEntryList(intRecentEditEntryIndex)
                End If
                ' Index 0 is the oldest entry, because new entries are appended. The loop evicts
                ' until there is room for one more. With a limit of 5 and 5 entries, one is
                ' removed and the new one makes 5. If the video was found above, the count is
                ' already 4 and nothing is evicted. A loop rather than a single If also trims a
                ' loaded list longer than the limit, since loading applies no cap.
                Do While (Me.cntLstMiOpenedMovies.Count >= CvConstants.DEFAULT_MAX_NUM_RECENT_OPENED_MOVIES)
                    Call Me.RemoveOpenedMsEditEntryFromRecentOpenedMsEditEntryList(0)
                Loop
                netNewOpenedMovieSubtitleEntry = New CvMovieSubtitleEditEntry()
                netNewOpenedMovieSubtitleEntry.SourceVideoPath = Me.ctrlFile.SourceVideoPath
                netNewOpenedMovieSubtitleEntry.SourceSubtitleFilePath = Me.ctrlFile.SourceSubtitleFilePath
                miNewOpenedMovieEntry = New ToolStripMenuItem(netNewOpenedMovieSubtitleEntry.SourceVideoPath, Nothing, AddressOf Me.OnRecentOpenedVideoMenuItemClick)
                miNewOpenedMovieEntry.Tag = netNewOpenedMovieSubtitleEntry
                ' Inserting at menu index 0 while appending to the list keeps the top menu item
                ' and the last list element as the same entry.
                Call Me.miFileRecentOpenedMovieFiles.DropDownItems.Insert(0, miNewOpenedMovieEntry)
                Me.miFileNoMovieRecentOpened.Visible = False
                Call Me.cntLstMiOpenedMovies.Add(miNewOpenedMovieEntry)
            End If
        Catch ex As ThreadAbortException
            Throw ex
        Catch ex As Exception
            Call CvLog.
                RecordMessage(ex, "Error occurred while adding an opened movie.", "{1BBE800F-4CAE-4380-84CF-DED28FD3A833}")
        End Try
    End Sub

    ''' <summary>
    ''' Disposes the menu item at the given list index and removes it from the list. An out-of-range
    ''' index changes nothing, but the placeholder check still runs.
    ''' </summary>
    Private Sub RemoveOpenedMsEditEntryFromRecentOpenedMsEditEntryList(intOpenedMovieIndex As Integer)
        Try
            If (intOpenedMovieIndex >= 0 And intOpenedMovieIndex < Me.cntLstMiOpenedMovies.Count) Then
                DirectCast(Me.cntLstMiOpenedMovies(intOpenedMovieIndex), ToolStripMenuItem).Dispose()
                Call Me.cntLstMiOpenedMovies.RemoveAt(intOpenedMovieIndex)
            End If
            ' Shows the placeholder again once the last entry is gone.
            If Me.cntLstMiOpenedMovies.Count = 0 Then
                Me.miFileNoMovieRecentOpened.Visible = True
            End If
        Catch ex As ThreadAbortException
            Throw ex
        Catch ex As Exception
            Call CvLog.RecordMessage(ex,
                                     "Error occurred while removing the earliest movie from recent opened " &
                                     "movie list.",
                                     "{2DCECF40-2DBE-41ba-971F-DC35602F6464}")
        End Try
    End Sub

    ''' <summary>
    ''' Treats the last list element as the file being edited, because
    ''' AddCurrentEditEntryToRecentOpenedEditEntryList appends it there. Its subtitle path is
    ''' refreshed so the next save stores the current one.
    ''' </summary>
    Private Sub UpdateCurrentMovieSubtitleEditEntry()
        Dim miCurrentOpenedMovieEntry As ToolStripMenuItem = Nothing
        Try
            If (Me.ctrlFile IsNot Nothing) AndAlso (Not Me.ctrlFile.RecordFromLibrary) Then
                If Me.cntLstMiOpenedMovies.Count > 0 Then
                    miCurrentOpenedMovieEntry = DirectCast(Me.cntLstMiOpenedMovies(Me.cntLstMiOpenedMovies.Count - 1),
                                                           ToolStripMenuItem)
                    If miCurrentOpenedMovieEntry.Tag IsNot Nothing AndAlso
                        TypeOf miCurrentOpenedMovieEntry.Tag Is CvMovieSubtitleEditEntry Then
                        ' This changes the entry object held in the Tag in place, so the menu item
                        ' and the next save both see the new path without the item being rebuilt.
                        DirectCast(miCurrentOpenedMovieEntry.Tag,
                                   CvMovieSubtitleEditEntry).SourceSubtitleFilePath = Me.ctrlFile.SourceSubtitleFilePath
                    End If
                End If
            End If
        Catch ex As ThreadAbortException
            Throw ex
        Catch ex As Exception
            Call CvLog.RecordMessage(ex,
                                     "Error occurred while updating current opened movie info.",
                                     "{53FC3946-2F32-4119-A73D-9CEFBDF08F97}")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the list index of the first entry whose video path matches without regard to case.
    ''' It returns -1 when nothing matches or when the outer handler catches a failure.
    ''' </summary>
    Private Function GetRecentOpenedMsEditEntryIndex(ByVal lpSrcVideoPath As String) As Integer
        Dim intReturnIndex As Integer = -1
        Try
            For intIdx As Integer = 0 To Me.cntLstMiOpenedMovies.Count - 1
                Dim miCurrentOpenedMovieEntry As ToolStripMenuItem = Nothing
                Dim netCurrentOpenedMovieEntry As CvMovieSubtitleEditEntry = Nothing
                Try
                    miCurrentOpenedMovieEntry = DirectCast(Me.cntLstMiOpenedMovies(intIdx), ToolStripMenuItem)
                    If miCurrentOpenedMovieEntry.Tag IsNot Nothing AndAlso
                        TypeOf miCurrentOpenedMovieEntry.Tag Is CvMovieSubtitleEditEntry Then
                        netCurrentOpenedMovieEntry = CType(miCurrentOpenedMovieEntry.Tag, CvMovieSubtitleEditEntry)
                        If String.Compare(lpSrcVideoPath, netCurrentOpenedMovieEntry.SourceVideoPath, True) = 0 Then
                            intReturnIndex = intIdx
                        End If
                    End If
                    ' Stops at the first match, so with duplicate paths the oldest one is
                    ' returned.
                    If intReturnIndex >= 0 Then
                        Exit For
                    End If
                Catch ex As ThreadAbortException
                    Throw ex
                Catch ex As Exception
                    Call CvLog.RecordMessage(ex,
                                             "Error occurred while getting recent opened edit entry index.",
                                             "{F263632A-D53C-4226-B5E7-E7CE0FA10BEC}")
                End Try
            Next
            Return intReturnIndex
        Catch ex As ThreadAbortException
            Throw ex
        Catch ex As Exception
            Call CvLog.RecordMessage(ex,
                                     "Error occurred while getting recent opened edit entry index." &
                                     ControlChars.CrLf &
                                     "Video Path: " &
                                     lpSrcVideoPath,
                                     "{F816AE6A-8B0A-4373-9E5A-363D7693BFEA}")
            Return (-1)
        End Try
    End Function

    ''' <summary>
    ''' Resets the form's flags and counters and creates the controllers and collections that later
    ''' methods expect to exist. A failure part way through leaves the remaining fields unset.
    ''' </summary>
    Private Sub InitializeParameters()
        Try
            Me.BindWithSplashScreen()
            Me.blSuspendUiUpdate = False
            Me.blSuspendDataGridUpdate = False
            Me.blUpdatingDataSet = False
            Me.blDisableTimeLabelClick = True
            Me.blAutoExportToLibrary = True
            Me.blFirstTabPress = False
            Me.intProcCount = 0
            Me.intNumProcOnLoad = 8
            ' Records the group box height and grid width as they are at this point in startup.
            Me.intOrgGrbPlayerAndDataHeight = Me.grbPlayerAndData.Height
            Me.intOrgDataGridWidth = Me.dgvSubtitleItem.Width
            Me.intNxtNewStartTime = -1
            Me.cntPlayer = Nothing
            Me.ctrlText = New CvTextControl()
            ' The mutex name is the form's type name and it starts unowned, so every instance of
            ' this form type on the machine opens the same named mutex.
            Me.mutMainProcess = New Mutex(False, Me.GetType().Name)
            Me.intProcProgress = 0
            Me.cntStrState = String.Empty
            Me.cntTrkRegHandle = Nothing
            ' Starts unsignaled. Each Set releases one waiter and the event then resets itself.
            Me.cntTrkSigHandle = New Threading.AutoResetEvent(False)
            Me.cntTrkState = New CvEventArgs()
            Me.cntDgvRegHandle = Nothing
            Me.cntDgvSigHandle = New Threading.AutoResetEvent(False)
            Me.cntDgvState = New CvEventArgs()
            Me.ctrlSubtitlePreview = New SubtitlePreviewController()
            Me.ctrlPlayback = New PlaybackController()
            Me.State = "Copying files from ElvaRia Library..."
            Me.ctrlFile = New FileController()
            ' The file controller is given the form's own dsSubtitle instance rather than a
            ' separate data set.
            Me.ctrlFile.SubtitleData = Me.dsSubtitle
            ' Created here because loading, saving and clearing the recent list all use this list
            ' directly.
            Me.cntLstMiOpenedMovies = New ArrayList()
            Call UpdateVideoDetails()
            Call Me.InitializePlaybackSpeedControls()
            Me.lblStatusBarActivityIndicator.Text = String.Empty
        Catch ex As ThreadAbortException
            Throw ex
        Catch ex As Exception
            Call CvLog.RecordMessage(ex,
                                     "Error occurred while initializing parameters.",
                                     "{6A70B2BC-2598-49c3-B665-20FCC546D32A}")
        End Try
    End Sub

    ''' <summary>
    ''' Warns with a critical message box when the OS check returns text, but startup continues
    ''' either way.
    ''' </summary>
    Private Sub VerifyEnvironment()
        Dim strMessage As String = String.Empty
        Try
            'verify OS requirement
            Me.State = "Checking operating system requirements..."
            strMessage = Check247ManagerOperatingSystemRequirements()
            If ((strMessage IsNot Nothing) AndAlso (strMessage.Length > 0)) Then
                MsgBox("Program may not run properly in the current OS." &
                       ControlChars.NewLine &
                       ControlChars.NewLine &
                       "Details: " &
                       strMessage,
                       MsgBoxStyle.Critical,
                       My.Application.Info.Title)
            End If
        Catch ex As ThreadAbortException
            Throw ex
        Catch ex As Exception
            Call CvLog.RecordMessage(ex,
                                     "Error occurred while verifying the current environment.",
                                     "{8E77FBE1-D558-4fb2-85B5-51731BEF24F0}")
        End Try
    End Sub

    ''' <summary>
    ''' ensure operating system is Windows XP with SP2 installed +
    ''' </summary>
    Private Function Check247ManagerOperatingSystemRequirements() As String
        ' Returns an empty string when the OS is accepted, or else a reason fragment that begins
        ' with a space. Branches are tested in order and the first match decides. A version that
        ' matches no branch, or the branch with no message, returns empty and is accepted.
        Dim strMsg = String.Empty
        Dim netOsChecker = New CaptureAndConvert.Utilities.OperatingSystemDetector
        ' The detector's flags and service pack number are read only after this query has filled
        ' them in.
        Call netOsChecker.QueryForProperties()
        If netOsChecker.IsUnknownWindowsVersion Then
            strMsg = " does not support current Windows version."
        ElseIf netOsChecker.IsWindowsServer2008 Then
            ' Windows Server 2008 is not supported.
            strMsg = " does not support Windows Server 2008."
        ElseIf netOsChecker.IsWindowsVista Then
            ' Vista requires SP1
            If netOsChecker.ServicePackMajorNumber < 1 Then
                strMsg = " does not support Windows Vista without Service Pack 1 being installed."
            End If
        ElseIf netOsChecker.IsWindowsXP Then
            ' XP requires SP2
            If netOsChecker.ServicePackMajorNumber < 2 Then
                strMsg = " does not support Windows XP without Service Pack 2 being installed."
            End If
        ElseIf netOsChecker.IsWindowsServer2003 Then
            ' Windows Server 2003 is supported.
        ElseIf netOsChecker.IsWindows2000 Then
            ' Windows 2000 is not supported.
            strMsg = " does not support Windows 2000."
        End If
        ' A supported version with too old a service pack gets a message. The same version with a
        ' newer service pack leaves strMsg empty.
        Return strMsg
    End Function

    ''' <summary>
    ''' Checks the library data folder and database file one after the other, each with its own
    ''' warning, so both can appear.
    ''' </summary>
    Private Sub CheckLibraryPath()
        Dim strLibraryServerDataPath As String = String.Empty
        Dim strLibraryDatabasePath As String = String.Empty
        Dim netCvNetEx As CvNetEx = Nothing
        Try
            netCvNetEx = New CvNetEx()
            strLibraryServerDataPath = netCvNetEx.GetLibraryServerDataPath()
            ' Directory.Exists returns False instead of throwing for an empty, malformed or
            ' inaccessible path, so those cases also show the warning.
            If IO.Directory.Exists(strLibraryServerDataPath) = False Then
                MsgBox("Cannot find library binary data path." &
                       ControlChars.NewLine &
                       ControlChars.NewLine &
                       strLibraryServerDataPath &
                       ControlChars.NewLine &
                       ControlChars.NewLine &
                       "Program may not run properly.",
                       MsgBoxStyle.Critical,
                       My.Application.Info.Title)
            End If
            strLibraryDatabasePath = netCvNetEx.GetLibraryServerDatabasePath()
            If IO.File.Exists(strLibraryDatabasePath) = False Then
                MsgBox("Cannot find library database file." &
                       ControlChars.NewLine &
                       ControlChars.NewLine &
                       strLibraryDatabasePath &
                       ControlChars.NewLine &
                       ControlChars.NewLine &
                       "Program may not run properly.",
                       MsgBoxStyle.Critical,
                       My.Application.Info.Title)
            End If
        Catch ex As ThreadAbortException
            Throw ex
        Catch ex As Exception
            Call CvLog.RecordMessage(ex,
                                     "Error occurred while checking the current library path.",
                                     "{B09226A1-23DB-41d3-8947-2D66A1861EBC}")
        Finally
            ' The Finally block disposes CvNetEx even when a lookup throws.
            If (netCvNetEx IsNot Nothing) Then
                Call netCvNetEx.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Joins the non-blank lines of the text box, each trimmed, with CrLf. For example, "  Hi ",
    ''' "", " there" gives "Hi" CrLf "there". The final Trim removes the CrLf left after the last
    ''' line.
    ''' </summary>
    Private Function GetTrimmedSubtitleContentFromTextBox() As String
        Dim strReturnValue As String = String.Empty
        Try
            For Each strLine As String In txtSubtitleText.Lines
                strLine = strLine.Trim()
                If strLine.Length > 0 Then
                    strReturnValue &= strLine.Trim() & ControlChars.CrLf
                End If
            Next
            strReturnValue = strReturnValue.Trim()
            strReturnValue = strReturnValue.TrimEnd(ControlChars.Tab)
            Return strReturnValue
        Catch ex As ThreadAbortException
            Throw ex
        Catch ex As Exception
            Call CvLog.RecordMessage(ex,
                                     "Error occurred while getting trimmed subtitle text",
                                     "{B3D1C248-3582-423c-9F8C-AAB1F13D69A1}")
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Turns a Keys value into text such as "Ctrl + Shift + R", always in the order Ctrl, Alt,
    ''' Shift, then the key.
    ''' </summary>
    Private Function GetShortcutKeyString(ByVal lpKeys As Keys) As String
        Dim chrDeli() As Char = {" "c, "+"c}
        Dim strReturnValue As String = String.Empty
        Try
            ' Each modifier bit is cleared once it is named, so what remains after the three
            ' checks is the plain key code.
            If ((CInt(lpKeys) And Keys.Control) > 0) Then
                strReturnValue &= "Ctrl + "
                lpKeys = (lpKeys And (Not Keys.Control))
            End If
            If ((CInt(lpKeys) And Keys.Alt) > 0) Then
                strReturnValue &= "Alt + "
                lpKeys = (lpKeys And (Not Keys.Alt))
            End If
            If ((CInt(lpKeys) And Keys.Shift) > 0) Then
                strReturnValue &= "Shift + "
                lpKeys = (lpKeys And (Not Keys.Shift))
            End If
            If (CInt(lpKeys) > 0) Then
                ' Enum.GetName returns Nothing when the remaining value is not exactly one named
                ' member, and appending Nothing adds no text.
                strReturnValue &= System.Enum.GetName(GetType(Keys), lpKeys)
            End If
            ' Trimming spaces and plus signs removes the dangling " + " when only modifiers were
            ' given. For example, Keys.Control alone gives "Ctrl".
            strReturnValue = strReturnValue.Trim(chrDeli)
            Return strReturnValue
        Catch ex As ThreadAbortException
            Throw ex
        Catch ex As Exception
            Call CvLog.RecordMessage(ex,
                                     "Error occurred while getting shortcut key string." &
                                     ControlChars.CrLf &
                                     "Shortcut Key: " &
                                     CStr(CInt(lpKeys)),
                                     "{4601B472-6563-4e49-BCE0-AEF20ABECB2E}")
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Reloads the current video and binds it to the track bar again, so the track bar follows the
    ''' reloaded input. The button is disabled during the reload so it cannot be clicked again. The
    ''' track bar value is updated only after the rebinding.
    ''' </summary>
    Private Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        If Not IsNothing(cntPlayer) Then
            btnRefresh.Enabled = False
            cntPlayer.ReloadInputVideo()
            Call BindPlayerToTrackBar()
            btnRefresh.Enabled = True
            Call UpdateTrackBarValue()
        End If
    End Sub

    ''' <summary>
    ''' The base class is disposed in Finally, so it runs even if disposing components throws.
    ''' Components are disposed only on an explicit Dispose, not during finalization.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
End Class
