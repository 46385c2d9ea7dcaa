' Hosts the video player inside the subtitle editor form. It loads a file into a fresh player,
' plays the subtitle row under the binding cursor as a selected section, and wires the player to
' the subtitle preview bar, progress trackbar, grid, time edit boxes and playback controller. Bind
' and Unbind methods come in pairs that attach and detach handlers, thread-pool waits and
' references; the player-dependent bind methods do nothing until LoadVideo has created a player.
' Player callbacks may arrive off the UI thread and are re-posted to it with BeginInvoke before
' they touch the player. Each method logs its own errors and rethrows only ThreadAbortException,
' so other failures never reach the caller.
Imports ElvaRia.Components.FootpedalLibrary
Imports ElvaRiaPackageUtil
Imports DorvoVel.PlayerControl


Partial Friend Class ElvaRiaSubtitleEditForm
	Inherits System.Windows.Forms.Form

	#Region "Private read-write property"


	#End Region

	#Region "Private properties"

	#End Region

	#Region "Player"

	''' <summary>
	''' Replaces any existing player with a new one drawn into pnlPlayer, applies navigation
	''' settings, opens the file and optionally seeks. lpStartSeekPosition is in 100-nanosecond
	''' units; zero or a negative value leaves the player at its opened position. If Open throws,
	''' cntPlayer still refers to the new, unopened player and its handlers are not attached.
	''' </summary>
	Private Sub LoadVideo(ByVal lpSrcFilePath As String, Optional ByVal lpStartSeekPosition As Int64 = 0)
		Try

			If Not System.IO.File.Exists(lpSrcFilePath) Then
				MsgBox(My.Application.Info.Title & " could not find the selected video file." & vbCrLf & vbCrLf & lpSrcFilePath, MsgBoxStyle.Exclamation, My.Application.Info.Title)
				' Caught by the FileNotFoundException handler below, which logs it; the caller
				' never receives it.
				Throw New System.IO.FileNotFoundException(lpSrcFilePath)
			End If

			' Handlers are detached before Dispose so the old instance's events stop reaching this
			' form; the new player gets its own subscriptions below.
			If cntPlayer IsNot Nothing Then
				RemoveHandler cntPlayer.PlayerStateChanged, AddressOf OnPlayerStateChanged
				RemoveHandler cntPlayer.PlaybackControl.PlaySpeed.PlaybackRateChanged, AddressOf OnPlaybackRateChanged
				cntPlayer.Dispose()
			End If

			cntPlayer = New CvPlayer()
			' The player renders into the panel's native window handle, passed as a 32-bit
			' integer.
			cntPlayer.Owner = pnlPlayer.Handle.ToInt32
			cntPlayer.SourceMovie = lpSrcFilePath

			' A new player is built on every load, so the navigation speed, scale and accuracy
			' from user settings must be applied again each time.
			Dim ns As New CvPlaybackControl.NavigationSpeed
			ns.NavigationSpeed = My.Settings.PlaybackNavigationSpeed
			ns.NavigationSpeedScale = My.Settings.PlaybackNavigationSpeedScale
			ns.NavigationAccuracy = My.Settings.PlaybackNavigationAccuracy
			cntPlayer.PlaybackControl.NaviSpeed = ns

			cntPlayer.Open()

			' The seek happens only after Open, once the source is loaded.
			If lpStartSeekPosition > 0 Then
				cntPlayer.CurrentPositionIn100NanoSec = lpStartSeekPosition
			End If

			' Handlers are attached only after Open and the initial seek succeed, so events raised
			' during them are not handled here.
			AddHandler cntPlayer.PlayerStateChanged, AddressOf OnPlayerStateChanged
			AddHandler cntPlayer.PlaybackControl.PlaySpeed.PlaybackRateChanged, AddressOf OnPlaybackRateChanged

			Me.BringToFront()

		Catch ex As System.Threading.ThreadAbortException
			Throw ex

		Catch ex As System.IO.FileNotFoundException
			' The user was already shown the missing-file message above, so this case is only
			' logged.
			CvLog.RecordMessage(ex, "Error occurred while opening the video file.", "{3A988726-342B-4aca-AC07-D9B4799650CE}")

		Catch ex As Exception
			' Any other failure while creating or opening the player is reported to the user as an
			' unsupported video format.
			MsgBox(My.Application.Info.Title & " detected that the selected video file is not of a video format supported by " & My.Application.Info.Title & ".", MsgBoxStyle.Information, My.Application.Info.Title)
			CvLog.RecordMessage(ex, "Error occurred while opening the video file.", "{3A988726-342B-4aca-AC07-D9B4799650CE}")
		End Try
	End Sub

	''' <summary>
	''' Plays the subtitle row at the currency manager's position as a selected section.
	''' ctrlPlayback receives the start and the length (EndTime minus StartTime) in the same 100-ns
	''' units as the player. For example, StartTime 50,000,000 and EndTime 80,000,000 give a length
	''' of 30,000,000, which is three seconds.
	''' </summary>
	Private Sub StartPlayingCurrentSection()
		Dim aRow As DorvoVel.CvSubtitleSet.CvSubtitleItemRow = Nothing
		Dim aMgr As CurrencyManager = Nothing
		Try
			aMgr = CType(Me.BindingContext.Item(dsSubtitle, dsSubtitle.CvSubtitleItem.TableName), CurrencyManager)

			' The position is -1 when the table is empty or nothing is current, so this guard
			' makes the call a no-op in those cases.
			If (aMgr.Position >= 0 And aMgr.Position < dsSubtitle.CvSubtitleItem.Rows.Count) Then
				aRow = CType(dsSubtitle.CvSubtitleItem.Rows(aMgr.Position), DorvoVel.CvSubtitleSet.CvSubtitleItemRow)

				ctrlPlayback.RepeatSelectedSection = chkRepeatPlaybackSelectedSection.Checked
				ctrlPlayback.SelectedSectionStart = aRow.StartTime
				ctrlPlayback.SelectedSectionLength = aRow.EndTime - aRow.StartTime
				ctrlPlayback.StartMonitoring()

				cntPlayer.CurrentPositionIn100NanoSec = aRow.StartTime
				' A player that is already playing just jumps to the section start; Play is called
				' only from other states.
				If cntPlayer.State <> CvPlayer.PlayerState.Playing Then
					cntPlayer.Play()
				End If

				' The repeat checkbox and stop button show only while a section is active;
				' StopPlayingSelectedSection hides them again.
				chkRepeatPlaybackSelectedSection.Visible = True
				btnStopPlayingSelectedSection.Visible = True
			End If

		Catch ex As System.Threading.ThreadAbortException
			Throw ex

		Catch ex As Exception
			CvLog.RecordMessage(ex, "Error occurred while starting playing selected section.", "{D008724D-3E50-41a3-8C65-1B326AA402C9}")
		End Try
	End Sub

	''' <summary>
	''' Advances the cursor one row, syncs the selection, then plays that row. On the last row
	''' nothing changes: with 10 rows and position 9, loPos is 10, which fails the guard.
	''' </summary>
	Private Sub StartPlayingNextSection()
		Dim loPos As Int32 = 0
		Dim aMgr As CurrencyManager = Nothing
		Try
			aMgr = CType(Me.BindingContext.Item(dsSubtitle, dsSubtitle.CvSubtitleItem.TableName), CurrencyManager)

			loPos = aMgr.Position + 1
			If (loPos >= 0 And loPos < dsSubtitle.CvSubtitleItem.Rows.Count) Then
				aMgr.Position = loPos
				' The selection is updated before StartPlayingCurrentSection, which reads the row
				' at the new position.
				UpdateCurrentSelection()
				StartPlayingCurrentSection()
			End If

		Catch ex As System.Threading.ThreadAbortException
			Throw ex

		Catch ex As Exception
			CvLog.RecordMessage(ex, "Error occurred while starting playing next selected section.", "{7EF4D0AB-BCAA-430c-87AF-943A37934D75}")
		End Try
	End Sub

	''' <summary>
	''' Mirrors StartPlayingNextSection going backwards. At position 0, loPos is -1 and fails the
	''' guard, so the first row stays current.
	''' </summary>
	Private Sub StartPlayingPreviousSection()
		Dim loPos As Int32 = 0
		Dim aMgr As CurrencyManager = Nothing
		Try
			aMgr = CType(Me.BindingContext.Item(dsSubtitle, dsSubtitle.CvSubtitleItem.TableName), CurrencyManager)

			loPos = aMgr.Position - 1
			If (loPos >= 0 And loPos < dsSubtitle.CvSubtitleItem.Rows.Count) Then
				aMgr.Position = loPos
				UpdateCurrentSelection()
				StartPlayingCurrentSection()
			End If

		Catch ex As System.Threading.ThreadAbortException
			Throw ex

		Catch ex As Exception
			CvLog.RecordMessage(ex, "Error occurred while starting playing previous selected section.", "{C1129E59-A027-4021-A300-66F9EA2CF968}")
		End Try
	End Sub

	''' <summary>
	''' Start -1 with length 0 is the "no section" marker tested by UpdateSelectedPlayingbackSection
	''' and SetPlayerInfoText. The player itself is not paused or stopped here.
	''' </summary>
	Private Sub StopPlayingSelectedSection()
		Try
			ctrlPlayback.SelectedSectionStart = -1
			ctrlPlayback.SelectedSectionLength = 0
			chkRepeatPlaybackSelectedSection.Visible = False
			btnStopPlayingSelectedSection.Visible = False

		Catch ex As System.Threading.ThreadAbortException
			Throw ex

		Catch ex As Exception
			CvLog.RecordMessage(ex, "Error occurred while stopping playing selected section.", "{8410AF98-8B62-4417-8403-93DEF486FAC9}")
		End Try
	End Sub

	#End Region

	#Region "Player callbacks"
	''' <summary>
	''' Seeks the player to a requested position, possibly called from a non-UI thread. In that case
	''' it re-posts itself with the same arguments and returns. BeginInvoke does not wait, so the
	''' seek runs later on the UI thread.
	''' </summary>
	Private Sub UpdatePlayerCurrentPosition(ByVal sender As Object, ByVal value As Object)
		Try
			If Me.InvokeRequired Then
				Dim args() As Object = New Object() {sender, value}
				BeginInvoke(New ProcedureWithParaDelegate(AddressOf UpdatePlayerCurrentPosition), args)
			Else
				Dim buf As Int64 = 0
				Try
					' Non-numeric values, including Nothing, are ignored and leave the position
					' unchanged.
					If IsNumeric(value) Then
						buf = CLng(value)

						' This tests the requested position. A request before
						' SourceVideoStartSeekingPostion is replaced by that position.
						If buf < ctrlFile.SourceVideoStartSeekingPostion Then
							' For example, with SourceVideoStartSeekingPostion at 20,000,000 a
							' request for 5,000,000 seeks to 20,000,000.
							buf = ctrlFile.SourceVideoStartSeekingPostion
						End If

						cntPlayer.CurrentPositionIn100NanoSec = buf
					End If

				Catch ex As System.Threading.ThreadAbortException
					Throw ex

				Catch ex As Exception
					CvLog.RecordMessage(ex, "Error occurred while updating cntPlayer's current position.", "{DA66E181-33E3-401d-ADD1-410EFAA93EB7}")
				End Try
			End If

		Catch ex As System.Threading.ThreadAbortException
			Throw ex

		Catch ex As Exception
			CvLog.RecordMessage(ex, "Error occurred while updating cntPlayer's current position.", "{1B598A7C-1165-4442-BEB6-643DCA1CE55A}")
		End Try
	End Sub

	''' <summary>
	''' Applies a requested player state, given as the integer value of a PlayerState member. It
	''' follows the same re-post-to-UI-thread pattern as UpdatePlayerCurrentPosition. It acts only
	''' when the request differs from the current state. States other than Playing, Paused and
	''' Stopped are ignored.
	''' </summary>
	Private Sub UpdatePlayerPlaybackState(ByVal sender As Object, ByVal value As Object)
		Try
			If Me.InvokeRequired Then
				Dim args() As Object = New Object() {sender, value}
				BeginInvoke(New ProcedureWithParaDelegate(AddressOf UpdatePlayerPlaybackState), args)
			Else
				Dim newState As CvPlayer.PlayerState = CvPlayer.PlayerState.Unknown

				Try
					' A value CInt cannot convert throws here and is logged by the inner handler.
					newState = CType(CInt(value), CvPlayer.PlayerState)

					If cntPlayer.State <> newState Then
						Select Case newState
							Case CvPlayer.PlayerState.Playing
								cntPlayer.Play()
							Case CvPlayer.PlayerState.Paused
								' Pause is applied only from Playing, so a stopped player is not
								' moved into the paused state.
								If cntPlayer.State = CvPlayer.PlayerState.Playing Then
									cntPlayer.Pause()
								End If
							Case CvPlayer.PlayerState.Stopped
								cntPlayer.Stop()
						End Select
					End If

				Catch ex As System.Threading.ThreadAbortException
					Throw ex

				Catch ex As Exception
					CvLog.RecordMessage(ex, "Error occurred while updating cntPlayer's playback state.", "{7EDB4AD2-2EB6-405f-BC35-86A823CD45AE}")
				End Try
			End If

		Catch ex As System.Threading.ThreadAbortException
			Throw ex

		Catch ex As Exception
			CvLog.RecordMessage(ex, "Error occurred while updating cntPlayer's playback state.", "{86FEF12E-00B3-468b-AA6E-5415463711C6}")
		End Try
	End Sub

	''' <summary>
	''' Refreshes the section bounds from the row held in txtSubtitleText.Tag, but only while a
	''' section is active. That way edited start or end times keep the running section in step
	''' without starting one when none is active.
	''' </summary>
	Private Sub UpdateSelectedPlayingbackSection()
		Dim aRow As DorvoVel.CvSubtitleSet.CvSubtitleItemRow = Nothing
		Try

			If Not ctrlPlayback Is Nothing AndAlso
			   (ctrlPlayback.SelectedSectionStart >= 0 And ctrlPlayback.SelectedSectionLength > 0) AndAlso
			   Not txtSubtitleText.Tag Is Nothing AndAlso TypeOf txtSubtitleText.Tag Is DorvoVel.CvSubtitleSet.CvSubtitleItemRow Then

				aRow = CType(txtSubtitleText.Tag, DorvoVel.CvSubtitleSet.CvSubtitleItemRow)

				ctrlPlayback.SelectedSectionStart = aRow.StartTime
				ctrlPlayback.SelectedSectionLength = aRow.EndTime - aRow.StartTime
			End If

		Catch ex As System.Threading.ThreadAbortException
			Throw ex

		Catch ex As Exception
			CvLog.RecordMessage(ex, "Error occurred while updating selected playing back section.", "{420150CB-CC34-40be-8AF2-DF7B1444DB81}")
		End Try
	End Sub

	#End Region

	#Region "Private method - binding"

	''' <summary>
	''' Shows "Pause" on the button only while playing; Paused and Stopped show "Play", and any
	''' other state leaves the text as it is.
	''' </summary>
	Private Sub UpdatePlaybackUi()
		Try
			If Not cntPlayer Is Nothing Then
				If cntPlayer.State = CvPlayer.PlayerState.Paused Then
					Me.UpdateControlText(btnPlayOrPause, "Play")

				ElseIf cntPlayer.State = CvPlayer.PlayerState.Playing Then
					Me.UpdateControlText(btnPlayOrPause, "Pause")

				ElseIf cntPlayer.State = CvPlayer.PlayerState.Stopped Then
					Me.UpdateControlText(btnPlayOrPause, "Play")

				End If
			End If
		Catch ex As System.Threading.ThreadAbortException
			Throw ex

		Catch ex As Exception
			CvLog.RecordMessage(ex, "Error occurred while ", "")
		End Try
	End Sub

	Private Sub BindPlayerToSubtitleBar()
		Try
			If Not cntPlayer Is Nothing Then
				' This is a repeating thread-pool wait on the preview's signal handle. The
				' callback runs whenever the handle is signalled, or every 30 minutes (1,800,000
				' ms) without a signal. Passing False keeps it registered after each run.
				ctrlSubtitlePreview.RegisteredWaitHandle = System.Threading.ThreadPool.RegisterWaitForSingleObject(ctrlSubtitlePreview.SignalHandle, AddressOf WaitForSubtitleBarCallbackOrTimeout, ctrlSubtitlePreview.State, 30 * 60 * 1000, False)
				ctrlSubtitlePreview.MainPlayer = cntPlayer
				ctrlSubtitlePreview.Data = dsSubtitle
				ctrlSubtitlePreview.StartMonitoring()
			End If
		Catch ex As System.Threading.ThreadAbortException
			Throw ex

		Catch ex As Exception
			CvLog.RecordMessage(ex, "Error occurred while binding cntPlayer to subtitle bar.", "{B5B0BF8A-F94A-422c-A4E3-8901695B23AC}")
		End Try
	End Sub

	''' <summary>
	''' Reverses the hand-off made by BindPlayerToSubtitleBar, stopping monitoring before the data
	''' and player references are cleared.
	''' </summary>
	Private Sub UnbindPlayerFromSubtitleBar()
		Try
			If Not ctrlSubtitlePreview Is Nothing Then
				ctrlSubtitlePreview.StopMonitoring()
				ctrlSubtitlePreview.Data = Nothing
				ctrlSubtitlePreview.MainPlayer = Nothing
			End If

		Catch ex As System.Threading.ThreadAbortException
			Throw ex

		Catch ex As Exception
			CvLog.RecordMessage(ex, "Error occurred while unbinding cntPlayer from subtitle bar.", "{5DB3E518-8BAD-4289-8F88-B92D2CA105EE}")
		End Try
	End Sub

	Private Sub BindPlayerToTrackBar()
		Try
			If Not cntPlayer Is Nothing Then
				' The trackbar works in milliseconds: dividing by 10,000,000 gives seconds and
				' multiplying by 1000 gives milliseconds. A two-minute video of 1,200,000,000
				' units gives a Maximum of 120,000, a SmallChange of 1,200 (1%) and a LargeChange
				' of 12,000 (10%). Durations over Int32.MaxValue milliseconds overflow CInt and
				' are logged.
				trkProgress.Maximum = CInt(cntPlayer.DurationIn100NanoSec / 10000000 * 1000)
				trkProgress.SmallChange = CInt(trkProgress.Maximum / 100)
				trkProgress.LargeChange = CInt(trkProgress.Maximum / 10)
				' This repeating wait calls back each TRACKBAR_UPDATE_FREQUENCY milliseconds, or
				' sooner when cntTrkSigHandle is signalled.
				cntTrkRegHandle = System.Threading.ThreadPool.RegisterWaitForSingleObject(cntTrkSigHandle, AddressOf WaitForTrackBarCallbackOrTimeout, cntTrkState, CvConstants.TRACKBAR_UPDATE_FREQUENCY, False)
			End If
		Catch ex As System.Threading.ThreadAbortException
			Throw ex

		Catch ex As Exception
			CvLog.RecordMessage(ex, "Error occurred while binding cntPlayer to trackbar.", "{68DBE23F-BD07-4bca-84ED-78E7EEBB060B}")
		End Try
	End Sub

	Private Sub UnbindPlayerFromTrackBar()
		Try
			If Not cntTrkRegHandle Is Nothing Then
				' Passing Nothing stops future callbacks without signalling any wait object; the
				' next bind replaces the stored handle.
				cntTrkRegHandle.Unregister(Nothing)
			End If

		Catch ex As System.Threading.ThreadAbortException
			Throw ex

		Catch ex As Exception
			CvLog.RecordMessage(ex, "Error occurred while unbinding cntPlayer from trackbar.", "{CF49FEAB-F9B9-46dc-A5DA-819838D3D19F}")
		End Try
	End Sub

	Private Sub BindPlayerToDataGridView()
		Try
			If Not cntPlayer Is Nothing Then
				' This uses the same repeating-wait pattern as the trackbar, with its own signal,
				' state object and DATAGRIDVIEW_UPDATE_FREQUENCY period.
				cntDgvRegHandle = System.Threading.ThreadPool.RegisterWaitForSingleObject(cntDgvSigHandle, AddressOf WaitForDataGridViewCallbackOrTimeout, cntDgvState, CvConstants.DATAGRIDVIEW_UPDATE_FREQUENCY, False)
			End If

		Catch ex As System.Threading.ThreadAbortException
			Throw ex

		Catch ex As Exception
			CvLog.RecordMessage(ex, "Error occurred while binding cntPlayer to datagrid view.", "{3FA87D4F-67C7-4b82-8602-C231639F7915}")
		End Try
	End Sub

	Private Sub UnbindPlayerFromDataGridView()
		Try
			If Not cntDgvRegHandle Is Nothing Then
				cntDgvRegHandle.Unregister(Nothing)
			End If

		Catch ex As System.Threading.ThreadAbortException
			Throw ex

		Catch ex As Exception
			CvLog.RecordMessage(ex, "Error occurred while unbinding cntPlayer from datagrid view.", "{2D9CCEC0-1229-424c-8504-421ED17FB1DC}")
		End Try
	End Sub

	''' <summary>
	''' AddHandler does not remove duplicates, so binding twice without unbinding makes each time
	''' handler run twice; each Unbind call removes one subscription per event.
	''' </summary>
	Private Sub BindPlayerToEditingTextBox()
		Try
			AddHandler txtCurrentTimeEdit.TimeUpdated, AddressOf OnCurrentTimeChanged
			AddHandler txtStartTimeEdit.TimeUpdated, AddressOf OnStartTimeChanged
			AddHandler txtStartTimeEdit.TimeEditingComplete, AddressOf OnStartTimeEditingComplete
			AddHandler txtEndTimeEdit.TimeUpdated, AddressOf OnEndTimeChanged
			AddHandler txtEndTimeEdit.TimeEditingComplete, AddressOf OnEndTimeEditingComplete
		Catch ex As System.Threading.ThreadAbortException
			Throw ex

		Catch ex As Exception
			CvLog.RecordMessage(ex, "Error occurred while binding cntPlayer to editing text box.", "{C60A867A-40EA-43dc-99AF-4F72A3756E63}")
		End Try
	End Sub

	Private Sub UnbindPlayerFromEditingTextBox()
		Try
			RemoveHandler txtCurrentTimeEdit.TimeUpdated, AddressOf OnCurrentTimeChanged
			RemoveHandler txtStartTimeEdit.TimeUpdated, AddressOf OnStartTimeChanged
			RemoveHandler txtStartTimeEdit.TimeEditingComplete, AddressOf OnStartTimeEditingComplete
			RemoveHandler txtEndTimeEdit.TimeUpdated, AddressOf OnEndTimeChanged
			RemoveHandler txtEndTimeEdit.TimeEditingComplete, AddressOf OnEndTimeEditingComplete
		Catch ex As System.Threading.ThreadAbortException
			Throw ex

		Catch ex As Exception
			CvLog.RecordMessage(ex, "Error occurred while unbinding cntPlayer from editing text box.", "{612F95EB-0588-47aa-8D70-3A2C30EDC68B}")
		End Try
	End Sub

	''' <summary>
	''' Gives the controller the player and subscribes to its requests, but does not start
	''' monitoring; StartPlayingCurrentSection does that. cntPlayer may still be Nothing here if no
	''' video has loaded.
	''' </summary>
	Private Sub BindPlayerToPlaybackController()
		Try
			If Not ctrlPlayback Is Nothing Then
				ctrlPlayback.MainPlayer = cntPlayer
				ctrlPlayback.AutoRestartMonitor = True
				AddHandler ctrlPlayback.RequestPlayerCurrentPositionUpdate, AddressOf OnRequestPlayerCurrentPositionUpdate
				AddHandler ctrlPlayback.RequestPlayerStateUpdate, AddressOf OnRequestPlayerStateUpdate
				AddHandler ctrlPlayback.FinishSectionPlayback, AddressOf OnPlaybackControlFinishSectionPlayback
			End If

		Catch ex As System.Threading.ThreadAbortException
			Throw ex

		Catch ex As Exception
			CvLog.RecordMessage(ex, "Error occurred while binding cntPlayer to playback controller.", "{7FD32A60-8DA3-4b7f-B56B-F7AB2BCB47EE}")
		End Try
	End Sub

	Private Sub UnbindPlayerFromPlaybackController()
		Try
			If Not ctrlPlayback Is Nothing Then
				' Monitoring stops before the handlers are removed and the player reference is
				' cleared.
				ctrlPlayback.StopMonitoring()
				RemoveHandler ctrlPlayback.RequestPlayerCurrentPositionUpdate, AddressOf OnRequestPlayerCurrentPositionUpdate
				RemoveHandler ctrlPlayback.RequestPlayerStateUpdate, AddressOf OnRequestPlayerStateUpdate
				RemoveHandler ctrlPlayback.FinishSectionPlayback, AddressOf OnPlaybackControlFinishSectionPlayback
				ctrlPlayback.AutoRestartMonitor = False
				ctrlPlayback.MainPlayer = Nothing
			End If

		Catch ex As System.Threading.ThreadAbortException
			Throw ex

		Catch ex As Exception
			CvLog.RecordMessage(ex, "Error occurred while unbinding cntPlayer from playback controller.", "{974292F0-4B66-44ab-8ED4-EFA99A9085AA}")
		End Try
	End Sub

	#End Region

	#Region "Private method - info text"
	Private Sub SetFileMenuInfoText()
		Try
			If InvokeRequired Then
				BeginInvoke(New ProcedureDelegate(AddressOf SetFileMenuInfoText))
			Else
				' This is a single line made of the label, two tabs and the display form of the
				' save menu item's shortcut keys.
				pnlInfo.InformationText = _
					String.Format("{0}: " & vbTab & vbTab & "{1}" & vbCrLf _
						, "Save subtitle data" _
						, GetShortcutKeyString(miFileSave.ShortcutKeys))
			End If

		Catch ex As System.Threading.ThreadAbortException
			Throw ex

		Catch ex As Exception
			CvLog.RecordMessage(ex, "Error occurred while setting file menu info txt.", "{EF031F63-A57C-4790-AEE6-E2E17189D8BA}")
		End Try
	End Sub

	''' <summary>
	''' Chooses the edit hint from the mode and state. In Add mode with a negative
	''' intNxtNewStartTime, it shows the start-transcribing prompt. Otherwise blFirstTabPress picks
	''' the text: False gives the Tab-key hint and True gives the playback-rate hint.
	''' </summary>
	Private Sub SetSubtitleEditInfoText()
		Try
			If InvokeRequired Then
				BeginInvoke(New ProcedureDelegate(AddressOf SetSubtitleEditInfoText))
			Else
				If CurrentEditMode = EditMode.Add Then
					If intNxtNewStartTime < 0 Then
						pnlInfo.InformationText = "Begin transcribing the audio as you hear it."
					Else
						If Not blFirstTabPress Then
							pnlInfo.InformationText = "Press the Tab key each time you wish to move to a new subtitle line"

						Else
							pnlInfo.InformationText = "If you're having trouble keeping up, adjust the Playback Rate above"
						End If
					End If
				Else
					If Not blFirstTabPress Then
						pnlInfo.InformationText = "Press Tab to save changes and go to next subtitle"

					Else
						pnlInfo.InformationText = _
							String.Format(
								"If you're having trouble keeping up, adjust the Playback Rate above" _
							)
					End If
				End If
			End If

		Catch ex As System.Threading.ThreadAbortException
			Throw ex

		Catch ex As Exception
			CvLog.RecordMessage(ex, "Error occurred while setting edit menu info txt.", "{B19D1A95-B898-4fc6-A53C-A868C171FB65}")
		End Try
	End Sub

	''' <summary>
	''' Shows the play/pause shortcut hint, re-posting itself to the UI thread when called from
	''' another thread.
	''' </summary>
	Private Sub SetPlayerInfoText()
		Try
			If InvokeRequired Then
				BeginInvoke(New ProcedureDelegate(AddressOf SetPlayerInfoText))
			Else
				If ctrlPlayback.SelectedSectionStart < 0 Or ctrlPlayback.SelectedSectionLength <= 0 Then
					pnlInfo.InformationText = "Play/Pause toggle: Ctrl + P or Pause"
				Else
					pnlInfo.InformationText = "Play/Pause toggle: Ctrl + P or Pause"
				End If
			End If

		Catch ex As System.Threading.ThreadAbortException
			Throw ex

		Catch ex As Exception
			CvLog.RecordMessage(ex, "Error occurred while setting cntPlayer info txt.", "{4F398CC2-6454-4b87-BEC9-F7714232EB23}")
		End Try
	End Sub

	#End Region

End Class
