' Runs the subtitle editor window's life cycle and its top-level input. The constructor starts
' logging and may cut the File menu down to one Save and Exit item. Load builds the UI and player
' in steps, and each State assignment advances a progress percentage. Closing asks to save, stores
' settings, then releases the player, wait handles, child controls, log and mutex. Key shortcuts
' run while holding mutMainProcess, and each File command first offers to save changed subtitles
' and stops if the user cancels. Opening a video always disposes the old player before ctrlFile
' gets the new path and a new player is built.
Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports ElvaRia.Common
Imports ElvaRia.Common.ElvaRiaMetaData
Imports ElvaRia.Common.Configuration
Imports ElvaRia.Common.Environments
Imports ElvaRia.Common.Script
Imports ElvaRia.Common.Threading
Imports ElvaRiaPackageUtil

Partial Friend Class ElvaRiaSubtitleEditForm
    Inherits System.Windows.Forms.Form

#Region "Controls for the main form window"

    ''' <summary>
    ''' Panel whose InformationText shows guidance to the user; Load sets the first hint.
    ''' </summary>
    Private WithEvents pnlInfo As InformationPanel
    ''' <summary>
    ''' Title above the player; Load fills it with the video name taken from pnlVideoDetails.
    ''' </summary>
    Private WithEvents lblPlayerPanelTitle As ElvaRia.CvControls.GradientLabel

#End Region

#Region "Private Constants"

    'Constants of the filters for file selecting dialog

#End Region

#Region "Private Variables"

    'Flags and counter to indicate status

    'Value indicating the current state of the editor

    'Global mutex for main processes

    'Object which stores the progress of the initialisation
    Private intProcProgress As Integer = 0

    'Variables used for handling player position change

#End Region

#Region "Private Properties"

    ''' <summary>
    ''' The setter stores the new mode before refreshing the edit-mode UI and the info text, so both
    ''' refreshes read the new value. A failure while refreshing is logged, not thrown, and the
    ''' stored mode stays changed.
    ''' </summary>
    Private Property CurrentEditMode() As EditMode
        Get
            Return intCntEditMode
        End Get
        Set(ByVal value As EditMode)
            Dim strExceptionPostFix As String = String.Empty

            Try
                intCntEditMode = value

                UpdateEditModeUi()

                SetSubtitleEditInfoText()
            Catch objExcpt As ThreadAbortException
                ' A thread abort is rethrown so the general handler below does not absorb it;
                ' every handler in this file follows the same pattern.
                Throw objExcpt
            Catch objExcpt As Exception
                CvLog.RecordMessage(objExcpt, "Error occurred while updating the current edit mode display.", "{D323FE98-7E27-4e83-85DA-29F3E1266D85}")
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Each assignment counts as one finished load step. It normalises the text, bumps
    ''' intProcCount, recomputes ProcessProgress as a percentage of intNumProcOnLoad and raises
    ''' StateChanged. For example, with intNumProcOnLoad = 8 the third assignment gives CInt(3 / 8 *
    ''' 100) = CInt(37.5) = 38, because CInt rounds halves to the even number.
    ''' </summary>
    Friend Property State() As String
        Get
            ' The getter replaces a Nothing backing value with an empty string, so callers never
            ' receive Nothing.
            If Me.cntStrState Is Nothing Then Me.cntStrState = String.Empty

            Return Me.cntStrState
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                Me.cntStrState = String.Empty
            Else
                Me.cntStrState = value.Trim()
            End If

            Me.intProcCount += 1
            ' The division is done in floating point, so the percentage is rounded rather than
            ' truncated. Nothing here caps it at 100 if State is set more times than
            ' intNumProcOnLoad.
            Me.ProcessProgress = CInt(Me.intProcCount / Me.intNumProcOnLoad * 100.0)

            RaiseEvent StateChanged(Me, New CvEventArgs())
        End Set
    End Property

    ''' <summary>
    ''' The setter raises ProcessProgressChanged on every assignment, even when the value is
    ''' unchanged; during load it is driven through State.
    ''' </summary>
    Friend Property ProcessProgress() As Integer
        Get
            Return Me.intProcProgress
        End Get
        Set(ByVal value As Integer)
            Me.intProcProgress = value

            RaiseEvent ProcessProgressChanged(Me, New CvEventArgs())
        End Set
    End Property

#End Region

#Region "Private Events"

#End Region

#Region "Constructors"

    Public Sub New()
        InitializeComponent()

        ' The log is cleared and restarted before InitializeParameters runs, so anything recorded
        ' from then on lands in the fresh log.
        CvLog.CleanUpLog()
        CvLog.StartLogging()

        InitializeParameters()

        ' When ctrlFile reports a positive start-seeking position, every File menu entry is
        ' replaced by a single Save and Exit item. The other File menu handlers below are then no
        ' longer shown in that menu.
        If ctrlFile.SourceVideoStartSeekingPostion > 0 Then
            Me.miFileSaveAndExitOption = New ToolStripMenuItem()
            Me.miFileSaveAndExitOption.Name = "miFileSaveAndExit"
            Me.miFileSaveAndExitOption.Size = New System.Drawing.Size(206, 22)
            Me.miFileSaveAndExitOption.Text = "Save and Exit..."

            Me.miFile.DropDownItems.Clear()
            Me.miFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.miFileSaveAndExitOption})
        End If
    End Sub

#End Region

#Region "Form Events"

    ''' <summary>
    ''' Repaints the video renderer when the form regains focus. The same repaint also runs on move,
    ''' paint, menu invalidation and after each handled key press, keeping the video image in step
    ''' with the window.
    ''' </summary>
    Private Sub ElvaRiaSubtitleEditForm_Activated(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Activated
        Try
            If cntPlayer IsNot Nothing Then
                cntPlayer.RepaintRenderer()
            End If
        Catch objExcpt As ThreadAbortException
            Throw objExcpt
        Catch objExcpt As Exception
            CvLog.RecordMessage(objExcpt, "Error occurred while handling form activated event.", "{297763D8-8547-4cc9-8FE0-A6D2CCF0A9CE}")
        End Try
    End Sub

    ''' <summary>
    ''' Load keeps the main UI disabled while it verifies the environment and builds the player.
    ''' Each State assignment here both updates the status text and advances ProcessProgress.
    ''' </summary>
    Private Sub ElvaRiaSubtitleEditForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Try
            UpdateMainUiElements(False)
            VerifyEnvironment()

            State = "Initialising user interface..."
            HindEditingTextBox()

            InitializePlayer()

            ' Without a player the form closes at once, and the remaining setup, including
            ' restoring data and settings, is skipped.
            If cntPlayer Is Nothing Then
                Me.Close()

                Exit Sub
            End If

            ' Auto-saved data is restored before user settings are loaded.
            RestoreAutoSavedData()
            LoadUserSettings()

            ' The counter jumps to one short of the total, so the following "Done" assignment
            ' lands exactly on intNumProcOnLoad. With 8 steps the counter becomes 7, State raises
            ' it to 8, and progress reads 100 however many steps were counted before.
            Me.intProcCount = Me.intNumProcOnLoad - 1

            State = "Done"

            Me.lblPlayerPanelTitle.Text = Me.pnlVideoDetails.VideoName

            ' Gives the Play button the focus, matching the hint set on the next line.
            Me.btnPlayOrPause.Select()

            Me.pnlInfo.InformationText = "Click the Play button to start creating subtitles for this video"
        Catch objExcpt As ThreadAbortException
            Throw objExcpt
        Catch objExcpt As Exception
            CvLog.RecordMessage(objExcpt, "Error occurred while loading the subtitle editor main form.", "{CB4EA607-C9AC-40e4-B588-A58DF5CF4EC3}")
        End Try
    End Sub

    Private Sub ElvaRiaSubtitleEditForm_LocationChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.LocationChanged
        Try
            If cntPlayer IsNot Nothing Then
                cntPlayer.RepaintRenderer()
            End If
        Catch objExcpt As ThreadAbortException
            Throw objExcpt
        Catch objExcpt As Exception
            CvLog.RecordMessage(objExcpt, "Error occurred while main form location changed event.", "{638592E1-701A-409f-AD03-8E7A6C8D2905}")
        End Try
    End Sub

    ''' <summary>
    ''' Playback is stopped before any dialog appears. Yes saves through SaveCurrentSubtitleData,
    ''' which can itself report cancellation in blCancelledByUser. No closes without saving. Cancel,
    ''' the default button, or any other result keeps the form open.
    ''' </summary>
    Private Sub ElvaRiaSubtitleEditForm_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        Dim blCancelledByUser As Boolean = False
        Dim result As DialogResult = DialogResult.None
        Dim saveDialog As SaveFileDialog = Nothing

        Try
            If cntPlayer IsNot Nothing AndAlso cntPlayer.State = PlayerControl.CvPlayer.PlayerState.Playing Then
                cntPlayer.Stop()
            End If

            If ctrlFile.SubtitleDataChanged Then
                result = MessageBox.Show("The subtitles for this video have been changed. Do you want to save these changes?", My.Application.Info.Title, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button3)

                If result = DialogResult.Yes Then
                    SaveCurrentSubtitleData(blCancelledByUser)
                ElseIf result <> DialogResult.No Then
                    blCancelledByUser = True
                End If
            ElseIf blAutoExportToLibrary Then

            End If

            ' User settings are written only when the close goes ahead.
            If Not blCancelledByUser Then SaveUserSettings()

            ' If an error is logged before this line, e.Cancel keeps its incoming value and the
            ' close proceeds.
            e.Cancel = blCancelledByUser
        Catch objExcpt As ThreadAbortException
            Throw objExcpt
        Catch objExcpt As Exception
            CvLog.RecordMessage(objExcpt, "Error occurred while handling form closing event.", "{C4D52671-1CC9-4ccc-A52A-CE653B914125}")
        Finally
            If saveDialog IsNot Nothing Then saveDialog.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Teardown runs in this order: read the last subtitle's end time, dispose the player, release
    ''' the grid and track wait handles, dispose child controls and ctrlFile, log the end point, and
    ''' stop logging. The mutex is closed last.
    ''' </summary>
    Private Sub ElvaRiaSubtitleEditForm_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles MyBase.FormClosed
        Dim lngEndPoint As Long = 0

        Try
            If Me.dgvSubtitleItem.RowCount > 0 Then
                ' The end time comes from the data-set row whose index matches the grid's last
                ' row.
                lngEndPoint = CType(dsSubtitle.CvSubtitleItem.Rows(Me.dgvSubtitleItem.RowCount - 1), CvSubtitleSet.CvSubtitleItemRow).EndTime
            End If

            DisposePlayer()

            ' Each registration is removed before its signal handle is closed, so the thread pool
            ' no longer waits on a handle that is being closed.
            If cntDgvRegHandle IsNot Nothing Then cntDgvRegHandle.Unregister(Nothing)
            If cntDgvSigHandle IsNot Nothing Then cntDgvSigHandle.Close()

            If cntTrkRegHandle IsNot Nothing Then cntTrkRegHandle.Unregister(Nothing)
            If cntTrkSigHandle IsNot Nothing Then cntTrkSigHandle.Close()

            If ctrlPlayback IsNot Nothing Then ctrlPlayback.Dispose()
            If ctrlSubtitlePreview IsNot Nothing Then ctrlSubtitlePreview.Dispose()

            If ctrlFile IsNot Nothing Then ctrlFile.Dispose()

            ' The end point is treated as 100 ns ticks. For example, 600000000 is logged as
            ' "600000000, [00:01:00]".
            CvLog.RecordMessage(Nothing, String.Format("endPoint: {0}, [{1}]", lngEndPoint.ToString(), New TimeSpan(lngEndPoint).ToString()), "{9B9A8A31-9B1D-47BD-AFDC-9AB38FB6C79F}")

            CvLog.StopLogging()

            ' The mutex is closed only after logging stops, so nothing above runs after it is
            ' gone.
            If mutMainProcess IsNot Nothing Then mutMainProcess.Close()
        Catch objExcpt As Exception
            CvLog.RecordMessage(objExcpt, "Error occurred while main form closed.", "{9E6AD254-CC41-4ebe-94EA-CFDE0C96DBA9}")
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the other handlers, this one logs every exception, including thread aborts.
    ''' </summary>
    Private Sub ElvaRiaSubtitleEditForm_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles Me.Paint
        Try
            If cntPlayer IsNot Nothing Then
                cntPlayer.RepaintRenderer()
            End If
        Catch objExcpt As Exception
            CvLog.RecordMessage(objExcpt, "Error occurred while painting the main form.", "{B17D76F3-7A53-45f6-9639-65E2D20A072A}")
        End Try
    End Sub

    ''' <summary>
    ''' Key presses are ignored while blSuspendUiUpdate is set. Otherwise the handler waits on
    ''' mutMainProcess, runs at most one shortcut, and then always releases the mutex and repaints.
    ''' </summary>
    Private Sub DorvoVel_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        Try
            If blSuspendUiUpdate Then Return

            If Not mutMainProcess.WaitOne Then Exit Sub

            Try
                ' The modifier tests use non-short-circuit And on Booleans, which gives the same
                ' truth value as AndAlso here. With no selected section (start below zero or
                ' length zero), Ctrl+Shift+P switches to Edit mode and plays the current section;
                ' otherwise it stops the selected section.
                If e.Control And e.Shift And e.KeyCode = Keys.P Then
                    If ctrlPlayback.SelectedSectionStart < 0 Or ctrlPlayback.SelectedSectionLength = 0 Then
                        CurrentEditMode = EditMode.Edit
                        StartPlayingCurrentSection()
                    Else
                        StopPlayingSelectedSection()

                        If cntPlayer.State <> PlayerControl.CvPlayer.PlayerState.Playing Then
                            cntPlayer.Stop()
                        End If
                    End If
                ElseIf Not (e.Control And e.Shift And e.KeyCode = Keys.R) AndAlso Not (e.Control And e.Shift And e.KeyCode = Keys.Add) AndAlso Not (e.Control And e.Shift And e.KeyCode = Keys.Subtract) Then
                    ' The Pause key or Ctrl+P toggles playback: a paused or stopped player plays,
                    ' and any other state pauses. Ctrl+Shift+P never reaches this branch because
                    ' the first branch takes it.
                    If e.KeyCode = Keys.Pause Or (e.Control And e.KeyCode = Keys.P) Then

                        If cntPlayer IsNot Nothing Then
                            If cntPlayer.State = PlayerControl.CvPlayer.PlayerState.Paused Or cntPlayer.State = PlayerControl.CvPlayer.PlayerState.Stopped Then
                                cntPlayer.Play()
                            Else
                                cntPlayer.Pause()
                            End If
                        End If
                    ElseIf e.Control And (Not e.Shift) And (Not e.Alt) And (e.KeyCode = Keys.Right Or e.KeyCode = Keys.OemPeriod Or e.KeyCode = Keys.C) Then

                        ' Right arrow, period and C step forward, while Left arrow, comma and X
                        ' step back by the same amounts in the branches below. Holding Alt with
                        ' any of them does nothing here.
                        If cntPlayer IsNot Nothing Then
                            ' Ctrl steps one NaviSpeed.NavigationSpeed in 100 ns units, and Ctrl+Shift steps
                            ' that amount times NavigationSpeedScale. For example, NavigationSpeed = 10000000
                            ' with a scale of 5 moves 1 s or 5 s.
                            cntPlayer.CurrentPositionIn100NanoSec += cntPlayer.PlaybackControl.NaviSpeed.NavigationSpeed
                        End If
                    ElseIf e.Control And e.Shift And (Not e.Alt) And (e.KeyCode = Keys.Right Or e.KeyCode = Keys.OemPeriod Or e.KeyCode = Keys.C) Then

                        If cntPlayer IsNot Nothing Then
                            cntPlayer.CurrentPositionIn100NanoSec += cntPlayer.PlaybackControl.NaviSpeed.NavigationSpeed * cntPlayer.PlaybackControl.NaviSpeed.NavigationSpeedScale
                        End If
                    ElseIf e.Control And (Not e.Shift) And (Not e.Alt) And (e.KeyCode = Keys.Left Or e.KeyCode = Keys.Oemcomma Or e.KeyCode = Keys.X) Then

                        ' Nothing here keeps the new position above zero; the result goes straight
                        ' to CurrentPositionIn100NanoSec.
                        If cntPlayer IsNot Nothing Then
                            cntPlayer.CurrentPositionIn100NanoSec -= cntPlayer.PlaybackControl.NaviSpeed.NavigationSpeed
                        End If
                    ElseIf e.Control And e.Shift And (Not e.Alt) And (e.KeyCode = Keys.Left Or e.KeyCode = Keys.Oemcomma Or e.KeyCode = Keys.X) Then

                        If cntPlayer IsNot Nothing Then
                            cntPlayer.CurrentPositionIn100NanoSec -= cntPlayer.PlaybackControl.NaviSpeed.NavigationSpeed * cntPlayer.PlaybackControl.NaviSpeed.NavigationSpeedScale
                        End If
                    ElseIf (Not e.Control) And (Not e.Shift) And (Not e.Alt) And e.KeyCode = Keys.Delete Then
                        ' Delete with no modifiers removes the selected subtitle items wherever
                        ' the focus is.
                        OnRemoveSelectedSubtitleItems()
                    ElseIf (Not e.Control) And (Not e.Shift) And (Not e.Alt) And e.KeyCode = Keys.Escape Then

                        ' Escape clears the selection only while the subtitle grid has focus, so
                        ' Escape pressed in other controls keeps the selection.
                        If Me.dgvSubtitleItem.Focused Then OnDeselectSubtitleItems()
                    End If
                End If
            Catch objExcpt As ThreadAbortException
                Throw objExcpt
            Catch objExcpt As Exception
                CvLog.RecordMessage(objExcpt, "Error occurred while handling the key down event.", "{05BE84AF-8B69-4c23-BB61-79B38E980785}")
            Finally
                ' The release is in Finally so a failed shortcut does not leave the mutex held and
                ' block later key presses.
                mutMainProcess.ReleaseMutex()

                If cntPlayer IsNot Nothing Then
                    cntPlayer.RepaintRenderer()
                End If
            End Try
        Catch objExcpt As ThreadAbortException
            Throw objExcpt
        Catch objExcpt As Exception
            CvLog.RecordMessage(objExcpt, "Error occurred while handling the key down event.", "{25553114-9F38-42f6-8C3C-05923A3AAC5C}")
        End Try
    End Sub

    ''' <summary>
    ''' Opening the menu bar stops playback, so menu commands start from a stopped player.
    ''' </summary>
    Private Sub msEditor_MenuActivate(ByVal sender As Object, ByVal e As EventArgs) Handles msEditor.MenuActivate
        If cntPlayer IsNot Nothing AndAlso cntPlayer.State = PlayerControl.CvPlayer.PlayerState.Playing Then
            cntPlayer.Stop()
        End If
    End Sub

    ''' <summary>
    ''' Menu redraws can cover the video area, so the renderer is repainted after the menu is
    ''' invalidated.
    ''' </summary>
    Private Sub msEditor_Invalidated(ByVal sender As Object, ByVal e As InvalidateEventArgs) Handles msEditor.Invalidated
        Try
            If cntPlayer IsNot Nothing Then
                cntPlayer.RepaintRenderer()
            End If
        Catch objExcpt As ThreadAbortException
            Throw objExcpt
        Catch objExcpt As Exception
            CvLog.RecordMessage(objExcpt, "Error occurred while menu invalidated.", "{BA9708A1-5700-4e84-AEE8-B52024EB538C}")
        End Try
    End Sub

    ''' <summary>
    ''' The save prompt appears only when a video is already open and its subtitles changed. On OK
    ''' the old player is disposed before the path changes, and a new player is built from the new
    ''' path and added to the recent list. Video details are refreshed even when the dialog is
    ''' cancelled.
    ''' </summary>
    Private Sub miFileOpenMovieFile_Click(ByVal sender As Object, ByVal e As EventArgs) Handles miFileOpenMovieFile.Click
        Dim blCancelledByUser As Boolean = False
        Dim result As DialogResult = DialogResult.None
        Dim openDialog As OpenFileDialog = Nothing

        Try
            If ctrlFile.SourceVideoPath.Length <> 0 AndAlso ctrlFile.SubtitleDataChanged Then
                result = MessageBox.Show("Current subtitle content is changed. Do you want to save the changes?", My.Application.Info.Title, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button3)

                If result = DialogResult.Yes Then
                    SaveCurrentSubtitleData(blCancelledByUser)
                ElseIf result <> DialogResult.No Then
                    blCancelledByUser = True
                End If
            End If

            If blCancelledByUser Then Exit Sub

            openDialog = New OpenFileDialog()
            openDialog.Filter = FILE_DIALOG_FILTER_VIDEO_FILE
            openDialog.Title = "Open Video File"
            result = openDialog.ShowDialog(Me)

            If result = DialogResult.OK Then
                DisposePlayer()

                ctrlFile.SourceVideoPath = openDialog.FileName

                InitializePlayer()

                AddCurrentEditEntryToRecentOpenedEditEntryList()
            End If

            UpdateVideoDetails()
        Catch objExcpt As ThreadAbortException
            Throw objExcpt
        Catch objExcpt As Exception
            CvLog.RecordMessage(objExcpt, "Error occurred while opening a vidoe file.", "{D6E26F1E-01B2-4abf-8FD8-7CAEE73D4CAF}")
        Finally
            If openDialog IsNot Nothing Then openDialog.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Expects a menu item whose Tag is a CvMovieSubtitleEditEntry. A missing or other Tag, or an
    ''' empty video path, shows an error. A video path that does not exist shows a warning, and in
    ''' each of these cases the current video stays open.
    ''' </summary>
    Private Sub OnRecentOpenedVideoMenuItemClick(ByVal sender As Object, ByVal e As EventArgs)
        Dim blCancelledByUser As Boolean = False
        Dim result As DialogResult = DialogResult.None
        Dim objMenuItem As ToolStripMenuItem = Nothing
        Dim entryMovieSubtitle As CvMovieSubtitleEditEntry = Nothing

        Try
            If ctrlFile.SourceVideoPath.Length <> 0 AndAlso ctrlFile.SubtitleDataChanged Then
                result = MessageBox.Show("Current subtitle content is changed. Do you want to save the changes?", My.Application.Info.Title, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button3)

                If result = DialogResult.Yes Then
                    SaveCurrentSubtitleData(blCancelledByUser)
                ElseIf result <> DialogResult.No Then
                    blCancelledByUser = True
                End If
            End If

            If blCancelledByUser Then Exit Sub

            If sender IsNot Nothing AndAlso TypeOf (sender) Is ToolStripMenuItem Then
                objMenuItem = CType(sender, ToolStripMenuItem)

                If objMenuItem.Tag Is Nothing Then
                    MessageBox.Show(My.Application.Info.Title & " cannot find the file.", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Error)

                ElseIf TypeOf (objMenuItem.Tag) Is CvMovieSubtitleEditEntry Then
                    entryMovieSubtitle = CType(objMenuItem.Tag, CvMovieSubtitleEditEntry)

                    If entryMovieSubtitle.SourceVideoPath.Length = 0 Then
                        MessageBox.Show(My.Application.Info.Title & " cannot locate the file: " & vbNewLine & vbNewLine & entryMovieSubtitle.SourceVideoPath, My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Error)

                    ElseIf Not IO.File.Exists(entryMovieSubtitle.SourceVideoPath) Then
                        MessageBox.Show(My.Application.Info.Title & " cannot find the file." & vbNewLine & vbNewLine & entryMovieSubtitle.SourceVideoPath, My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Warning)

                    Else

                        ' A missing subtitle file only warns: the video still opens, and that
                        ' subtitle path is still handed to ctrlFile.
                        If entryMovieSubtitle.SourceSubtitleFilePath.Length <> 0 AndAlso Not IO.File.Exists(entryMovieSubtitle.SourceSubtitleFilePath) Then
                            MessageBox.Show(My.Application.Info.Title & " cannot find the subtitle data file." & vbNewLine & vbNewLine & entryMovieSubtitle.SourceSubtitleFilePath, My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        End If

                        ' The player is disposed before both paths change, and it is rebuilt only
                        ' after both are set, so the new player sees the entry's video and
                        ' subtitle paths together.
                        DisposePlayer()

                        ctrlFile.SourceVideoPath = entryMovieSubtitle.SourceVideoPath
                        ctrlFile.SourceSubtitleFilePath = entryMovieSubtitle.SourceSubtitleFilePath

                        InitializePlayer()

                        AddCurrentEditEntryToRecentOpenedEditEntryList()
                    End If

                Else
                    MessageBox.Show(My.Application.Info.Title & " cannot find the file.", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Error)

                End If
            End If
        Catch objExcpt As ThreadAbortException
            Throw objExcpt
        Catch objExcpt As Exception
            CvLog.RecordMessage(objExcpt, "Error occurred while openning recently opened video.", "{AEB23B66-F4CB-4b0c-8481-9E90B84F97B3}")
        End Try
    End Sub

    ''' <summary>
    ''' Clears the recent entries; a failure is logged and the menu stays usable.
    ''' </summary>
    Private Sub miFileClearRecentOpenedMovies_Click(ByVal sender As Object, ByVal e As EventArgs) Handles miFileClearRecentOpenedMovies.Click
        Try
            ClearRecentOpenedMovieSubtitleEditEntries()
        Catch objExcpt As ThreadAbortException
            Throw objExcpt
        Catch objExcpt As Exception
            CvLog.RecordMessage(objExcpt, "Error occurred while clearing recent opened movie items.", "{D53B2DC9-96EE-4e0e-8B3D-BD972265C7F1}")
        End Try
    End Sub

    ''' <summary>
    ''' After the save prompt, the subtitle data in ctrlFile and the editor are cleared, Add mode is
    ''' set, and the edit entry and details are refreshed. The player is left as it is.
    ''' </summary>
    Private Sub miFileNewSubtitleFile_Click(ByVal sender As Object, ByVal e As EventArgs) Handles miFileNewSubtitleFile.Click
        Dim blCancelledByUser As Boolean = False
        Dim result As DialogResult = DialogResult.None
        Dim saveDialog As SaveFileDialog = Nothing

        Try
            If ctrlFile.SubtitleDataChanged Then
                result = MessageBox.Show("The subtitles for this video have been changed. Do you want to save these changes?", My.Application.Info.Title, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button3)

                If result = DialogResult.Yes Then
                    SaveCurrentSubtitleData(blCancelledByUser)
                ElseIf result <> DialogResult.No Then
                    blCancelledByUser = True
                End If
            End If

            If blCancelledByUser Then Exit Sub

            ctrlFile.ClearSubtitleData()

            ClearEditorContent()

            CurrentEditMode = EditMode.Add

            UpdateCurrentMovieSubtitleEditEntry()

            UpdateVideoDetails()
        Catch objExcpt As ThreadAbortException
            Throw objExcpt
        Catch objExcpt As Exception
            CvLog.RecordMessage(objExcpt, "Error occurred while handling menu New File event.", "{25792925-A807-421d-A238-189F7B68A7CF}")
        Finally
            If saveDialog IsNot Nothing Then saveDialog.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' The save prompt here does not check whether a video is open, unlike the video-opening
    ''' handlers.
    ''' </summary>
    Private Sub miFileOpenSubtitleFile_Click(ByVal sender As Object, ByVal e As EventArgs) Handles miFileOpenSubtitleFile.Click
        Dim blCancelledByUser As Boolean = False
        Dim result As DialogResult = DialogResult.None
        Dim openDialog As OpenFileDialog = Nothing
        Dim intNumEditEntry As Integer = 0

        Try
            If ctrlFile.SubtitleDataChanged Then
                result = MessageBox.Show("Current subtitle data is changed. Do you want to save the changes?", My.Application.Info.Title, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button3)

                If result = DialogResult.Yes Then
                    SaveCurrentSubtitleData(blCancelledByUser)
                ElseIf result <> DialogResult.No Then
                    blCancelledByUser = True
                End If
            End If

            If blCancelledByUser Then Exit Sub

            openDialog = New OpenFileDialog()
            openDialog.Filter = FILE_DIALOG_FILTER_SUBTITLE_FILE
            openDialog.Title = "Open subtitle data file"

            result = openDialog.ShowDialog(Me)

            If result = DialogResult.OK Then
                ' The row count is recorded before the new file replaces the data.
                intNumEditEntry = dsSubtitle.CvSubtitleItem.Rows.Count

                ctrlFile.SourceSubtitleFilePath = openDialog.FileName

                ' Grid updates are suspended while ctrlFile loads the file and the mode switches
                ' to Add, then resumed before the entry and details refresh.
                blSuspendDataGridUpdate = True

                ctrlFile.LoadCurrentSubtitleData()

                CurrentEditMode = EditMode.Add

                blSuspendDataGridUpdate = False

                UpdateCurrentMovieSubtitleEditEntry()

                UpdateVideoDetails()
            End If
        Catch objExcpt As ThreadAbortException
            Throw objExcpt
        Catch objExcpt As Exception
            CvLog.RecordMessage(objExcpt, "Error occurred while openning a subtitle file.", "{7E770251-0CD4-4468-B1FA-85C95687288A}")
            ' The flag is cleared here too, so a failed load does not leave grid updates
            ' suspended.
            blSuspendDataGridUpdate = False
        Finally
            If openDialog IsNot Nothing Then openDialog.Dispose()
        End Try
    End Sub

#End Region

End Class
