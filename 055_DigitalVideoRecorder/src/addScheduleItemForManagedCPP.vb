' Lets the user enter a manual recording for one tuner and passes it on as a Record action.
' Instance keeps one form per tuner slot and registers that tuner's ActionQueue and
' CDVRRecordControl events when it first builds the form; the Disposed handler undoes that and
' empties the slot. Callers assign base, and optionally previewPanelMode and channelName, before
' the form loads. Load fills the record-mode list, reads the visible DVB-T services from the
' tuning XML into two parallel lists, and proposes the next half-hour block. OK validates the
' times against the queue and any manual capture, builds a Tuner, and raises AddTunerAction.
Imports System.IO
Imports System.ServiceProcess

Imports ElvaRia.Components.Configuration
Imports CaptureAndConvert
Imports CaptureAndConvert.Graphs
Imports OBLETRA.TunerConfig


''' <summary>
''' The form which allows the user to add a new manual schedule item. It allows the user to
''' specify the type of scheduled item (eg External Input, Digital TV, etc)
''' and which Channel to record (if it is a DVBT digital TV scheduled item).
''' All manual scheduled items should be created using this class.
''' </summary>
Public Class addScheduleItemForManagedCPP
    ''' <summary>
    ''' The sender is the OBLETRA.Utility.TunerScheduleItem, not this form. Handlers must read the
    ''' schedule item and tuner ID from sender.
    ''' </summary>
    Public Event AddTunerAction As EventHandler

    ''' <summary>
    ''' The record control for this tuner. Load, GetDvbtTvChannelParameterList and the log helpers
    ''' all dereference it, so it must be assigned before the form is shown.
    ''' </summary>
    Public Property [base]() As CDVRRecordControl
        Get
            Return _base
        End Get
        Set(ByVal value As CDVRRecordControl)
            _base = value
        End Set
    End Property

    ''' <summary>
    ''' Input the preview panel is showing. Load reads it only to choose which record mode to
    ''' preselect.
    ''' </summary>
    Public Property previewPanelMode() As CaptureAndConvert.TunerInput
        Get
            Return _previewPanelMode
        End Get
        Set(ByVal value As CaptureAndConvert.TunerInput)
            _previewPanelMode = value
        End Set
    End Property

    ''' <summary>
    ''' Channel the preview panel is on. Load reads it only to preselect that channel. An empty
    ''' value together with ExternalComposite selects Composite.
    ''' </summary>
    Public Property channelName() As String
        Get
            Return _channelName
        End Get
        Set(ByVal value As String)
            _channelName = value
        End Set
    End Property

    ''' <summary>
    ''' Tuner slot this form belongs to. It is set once in the constructor and later used to index
    ''' _instance and to unregister events on dispose.
    ''' </summary>
    Private _TunerFriendlyID As Byte

    ''' <summary>
    ''' One entry per tuner, at index tunerFriendlyID - 1. A Nothing entry means no live form exists
    ''' for that tuner.
    ''' </summary>
    Private Shared _instance As IList(Of addScheduleItemForManagedCPP)


    ''' <summary>
    ''' Returns the form for a tuner and creates it on first use, so each tuner has at most one live
    ''' schedule dialog at a time.
    ''' </summary>
    Public Shared Function Instance(ByVal tunerFriendlyID As Byte) As addScheduleItemForManagedCPP
        ' Out-of-range IDs are clamped rather than rejected. For example, 0 becomes 1, and any
        ' value above the maximum becomes the maximum.
        If (tunerFriendlyID > OBLETRA.Utility.CV247Constants.CVDVR_MAX_SUPPORT_TUNERS) Then tunerFriendlyID = OBLETRA.Utility.CV247Constants.CVDVR_MAX_SUPPORT_TUNERS
        If (tunerFriendlyID < 1) Then tunerFriendlyID = 1


        If (IsNothing(_instance)) Then
            ' Six slots are pre-filled with Nothing so that the slot index can be assigned
            ' directly instead of added.
            _instance = New List(Of addScheduleItemForManagedCPP)(6)
            For Count As Integer = 0 To 5
                _instance.Add(Nothing)
            Next
        End If

        ' Event registration happens only when a new form is built. Repeated calls for a live form
        ' therefore do not register the handlers twice.
        If (IsNothing(_instance(tunerFriendlyID - 1))) Then
            _instance(tunerFriendlyID - 1) = New addScheduleItemForManagedCPP(tunerFriendlyID)

            ActionQueue.Instance(tunerFriendlyID).SetScheduleItemManagerEvents(tunerFriendlyID, True)
            CDVRRecordControl.Instance(tunerFriendlyID).SetScheduleItemManagerEvents(tunerFriendlyID, True)
        End If
        Return _instance(tunerFriendlyID - 1)
    End Function

    ''' <summary>
    ''' Protected so that forms are obtained through Instance, which keeps the per-tuner slot and
    ''' the event registration in step.
    ''' </summary>
    Protected Sub New(ByVal m_tunerFriendlyID As Byte)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        TunerFriendlyID = m_tunerFriendlyID
    End Sub
    Private Property TunerFriendlyID() As Byte
        Get
            Return _TunerFriendlyID
        End Get
        Set(ByVal value As Byte)
            _TunerFriendlyID = value
        End Set
    End Property


    ' Private Variables
    Private _channelName As String
    Private _base As CDVRRecordControl
    Private _previewPanelMode As CaptureAndConvert.TunerInput

    'List of DVB-T services(channels) name retrieved via a tune request.
    Private dvbtChannelNames As List(Of String)

    'List of DVB-T tuning parameters retrieved via a tune request used to tune to DVB-T channels.
    Private dvbtTuningParams As List(Of DvbService)

    ''' <summary>
    ''' Fills the DVB-T channel name and tuning parameter lists.
    ''' </summary>
    ''' <param name="digitalTvXmlPath">Name of the XML file containing the DVB-T network and channels info.</param>
    ''' <remarks></remarks>

    Public Sub GetDvbtTvChannelParameterList(ByVal digitalTvXmlPath As String)
        Try
            ' The checks run in order: DVB-T support, both lists created (Load creates them just
            ' before calling here), channel scan done, and XML present. The first one that fails
            ' is logged and thrown to the caller.
            If Not (Me.base.IsTunerSupportDVBTTV) Then
                Throw New ApplicationException("Current graph does not support digital TV recording.")
            End If
            If (IsNothing(dvbtChannelNames)) Then
                Log("dvbtChannelNames list has a NULL reference")
                Throw New ApplicationException("dvbtChannelNames list has a NULL reference!")
            End If

            If (IsNothing(dvbtTuningParams)) Then
                Log("dvbtTuningParams list has a NULL reference!")
                Throw New ApplicationException("dvbtTuningParams list has a NULL reference")
            End If

            If Not (Me.base.IsDTTChannleScanned(Me.base.TunerFriendlyID)) Then
                Log("No digital TV scanning done yet.")
                Throw New ApplicationException("It seems that there is no digital TV scanning has been done yet. Please scan digital TV channels first.")
            End If

            If Not (System.IO.File.Exists(digitalTvXmlPath)) Then
                Log("Could not find DigitalTVChannel.xml file.")
                Throw New ApplicationException("Could not find DigitalTVChannel.xml file. Please scan digital TV channels first")
            End If

            ' Both lists are cleared and then filled together, so index i in dvbtChannelNames
            ' always names the service at index i in dvbtTuningParams.
            dvbtChannelNames.Clear()
            dvbtTuningParams.Clear()
            ' Nothing from the parser leaves both lists empty without raising an error.
            Dim DvbNetworks As List(Of DvbNetwork) = CaptureAndConvert.Utilities.DirectShowUtils.Instance.GetDVBNetworkList(digitalTvXmlPath, False)
            If Not (DvbNetworks Is Nothing) Then
                For Each DvbNetwork As DvbNetwork In DvbNetworks
                    Dim dvbServiceEnum As IEnumerator = DvbNetwork.DvbServices.GetEnumerator() 'Use IEnumerator instead of For Each statement to avoid "Collection was modified..." exception (thrown only in VB.net).
                    While (dvbServiceEnum.MoveNext())
                        Dim DvbService As DvbService = CType(dvbServiceEnum.Current, DvbService)

                        'Can do this because Visible values of retrieved channels in the DigitalTVChannel.xml file have already been
                        'set. (only set to visible if service is running AND not already filtered (ie. not in the PSIFiltered file).
                        ' This effectively emulates the application doing the filtering. 
                        DvbService.DVBNetwork = DvbNetwork ' Required for GetStationTuningInfo.
                        ' With HD enabled, every visible service is kept. Otherwise a visible
                        ' service is kept only if its video is not high definition. For example, a
                        ' visible HD service is listed only when EnableHD is on.
                        If (ElvaRia.Components.Configuration.CConfig.DVR.EnableHD) Then
                            If DvbService.IsVisible = True Then
                                dvbtTuningParams.Add(DvbService)
                                dvbtChannelNames.Add(DvbService.ServiceName)
                            End If
                        ElseIf Not (DvbService.Video.IsHighDefVideo) Then
                            If DvbService.IsVisible = True Then
                                dvbtTuningParams.Add(DvbService)
                                dvbtChannelNames.Add(DvbService.ServiceName)
                            End If
                        End If
                    End While
                Next
            End If
        Catch ex As Exception
            ' The exception is logged here and then rethrown, so Load's own catch records it a
            ' second time.
            Log(ex.ToString)
            Throw ex
        End Try

    End Sub

    Private Sub addScheduleItemForManagedCPP_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Disposed
        ' Runs only if this tuner's slot is still filled. It reverses the registration done in
        ' Instance and clears the slot, so the next Instance call builds a fresh form.
        If Not IsNothing(_instance) AndAlso Not IsNothing(_instance(Me.TunerFriendlyID - 1)) Then
            ActionQueue.Instance(Me.TunerFriendlyID).SetScheduleItemManagerEvents(Me.TunerFriendlyID, False)
            CDVRRecordControl.Instance(Me.TunerFriendlyID).SetScheduleItemManagerEvents(Me.TunerFriendlyID, False)

            _instance(Me.TunerFriendlyID - 1) = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Any exception here is caught and only logged at the end, so the form still opens, possibly
    ''' with an empty or partly filled mode list.
    ''' </summary>
    Private Sub addScheduleItem_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Check which record mode to show the user
            If Not (Me.base.IsTunerSupportExternalInput) AndAlso Not (Me.base.IsTunerSupportDVBTTV) Then
                Throw New ApplicationException("Current tuner doesn't support External Input and Digital TV recording")
            End If

            Me.DialogResult = System.Windows.Forms.DialogResult.None
            ' Composite is added before Freeview, so whenever Composite is supported it sits at
            ' index 0. The selection code below relies on that.
            recordModeComboBox.Items.Clear()

            Dim hasSupportForAtLeastOne As Boolean = False

            ' Check if current tuner supports external input TV
            If (Me.base.IsTunerSupportExternalInput) Then
                recordModeComboBox.Items.Add("Composite")
                hasSupportForAtLeastOne = True
            End If
            ' The path is computed even when DVB-T is not supported, because the error check below
            ' also tests whether the file exists.
            Dim path As String = CaptureAndConvert.Utilities.DirectShowUtils.Instance.GetFreeViewXMLFileInfo(CaptureAndConvert.ApplicationSource.RecordControl, Me.base.TunerFriendlyID).FullName
            LnLog("addScheduleItemForManagedCPP(): tuning file to use: " & path)

            ' Freeview is offered only when all three conditions hold: DVB-T support, a completed
            ' scan, and an existing tuning file. The lists are created here because
            ' GetDvbtTvChannelParameterList throws if they are Nothing.
            If (Me.base.IsTunerSupportDVBTTV And Me.base.IsDTTChannleScanned(Me.base.TunerFriendlyID) = True And File.Exists(path)) Then
                dvbtChannelNames = New List(Of String)
                dvbtTuningParams = New List(Of DvbService)

                recordModeComboBox.Items.Add("Freeview (DVBT)")

                ' DvbChannelNames and dvbtTuningParams gets updated in the below method.
                GetDvbtTvChannelParameterList(path)
                hasSupportForAtLeastOne = True
            End If

            ' This case is reached when no mode could be offered and DVB-T is supported but either
            ' unscanned or missing its file. Load's catch turns the exception into a log entry
            ' only.
            If (hasSupportForAtLeastOne = False _
            AndAlso (Me.base.IsTunerSupportDVBTTV = True _
            And (Me.base.IsDTTChannleScanned(Me.base.TunerFriendlyID) = False _
            Or File.Exists(path) = False))) Then

                Throw New ApplicationException("Current tuner supports digital TV but finds no digital TV channels." & ControlChars.NewLine & ControlChars.NewLine _
                                           & "Please scan digital TV first.")

            ElseIf (Me.base.IsTunerSupportExternalInput = True _
            And Me.previewPanelMode = CaptureAndConvert.TunerInput.ExternalComposite _
            And Me.channelName = String.Empty) Then
                ' Index 0 is Composite here, because this branch requires external-input support.
                recordModeComboBox.SelectedIndex = 0
            ElseIf (Me.base.IsTunerSupportDVBTTV = True _
            And recordModeComboBox.Items.Contains("Freeview (DVBT)") _
            And Me.previewPanelMode = CaptureAndConvert.TunerInput.FreeviewAntenna _
            And Not Me.channelName.Equals(String.Empty)) Then
                ' Setting SelectedItem on the next line fires the mode-change handler, which
                ' clears the channel list, refills it and selects its first entry. The previewed
                ' channel is therefore selected afterwards, so that it is not reset to the first
                ' entry.
                channelComboBox.BeginUpdate()
                channelComboBox.Items.AddRange(dvbtChannelNames.ToArray)
                channelComboBox.EndUpdate()
                recordModeComboBox.SelectedItem = "Freeview (DVBT)"
                SelectChannelInChannelComboBox(Me.channelName)
            Else

                ' This is the fallback when the preview state matches neither preset. Composite is
                ' preferred when it is available.
                If (recordModeComboBox.Items.Contains("Composite")) Then
                    recordModeComboBox.SelectedIndex = 0
                ElseIf (recordModeComboBox.Items.Contains("Freeview (DVBT)")) Then
                    channelComboBox.Items.Clear()
                    ShowChannelComboBox()
                    channelComboBox.BeginUpdate()
                    channelComboBox.Items.AddRange(dvbtChannelNames.ToArray)
                    channelComboBox.EndUpdate()
                    recordModeComboBox.SelectedItem = "Freeview (DVBT)"
                End If

                ' Index 0 is Composite when present and otherwise Freeview, so this line leaves
                ' the same mode selected as the branch above.
                recordModeComboBox.SelectedIndex = 0
            End If

            Me.Refresh()


            'SRS 7.2.3.3.1
            Me.startDateTimePicker.Value = Now
            ' The start time is rounded up to the next half-hour boundary and its seconds are
            ' dropped. If fewer than 30 seconds would remain before that boundary, the start moves
            ' one more block on. For example, 14:10:20 gives 14:30:00, which is more than 30 s
            ' away, so the start is 14:30. By contrast, 14:29:45 gives 14:30:00, which is only 15
            ' s away, so the start becomes 15:00.
            Dim defaultStartTime As DateTime = GetNextHalfTimeBlock(Now)
            Dim defaultStartTimeSecondsRemoved As DateTime = defaultStartTime.Subtract(New TimeSpan(0, 0, defaultStartTime.Second))
            Dim defaultStartTimeSecondsRemovedDuration As New TimeSpan(defaultStartTimeSecondsRemoved.Ticks - Now.Ticks)
            If defaultStartTimeSecondsRemovedDuration.TotalSeconds > 30 Then
                defaultStartTime = defaultStartTimeSecondsRemoved
            Else
                defaultStartTime = defaultStartTimeSecondsRemoved.AddMinutes(30)
            End If

            ' The default recording length is 30 minutes. For example, a start of 14:30 gives a
            ' stop of 15:00.
            Dim defaultStopTime As DateTime = defaultStartTime.AddMinutes(30)
            defaultStopTime = defaultStopTime.Subtract(New TimeSpan(0, 0, defaultStopTime.Second))
            ' Only the hour and minute are copied. The date comes from the picker, which is set
            ' to the date of the default start here.
            Me.startDateTimePicker.Value = defaultStartTime
            ' Setting these values fires the ValueChanged handlers, which refresh the start and
            ' stop time labels.
            Me.scheduledStartHourNumericUpDown.Value = defaultStartTime.Hour
            Me.scheduledStartMinuteNumericUpDown.Value = defaultStartTime.Minute

            Me.scheduledStopHourNumericUpDown.Value = defaultStopTime.Hour
            Me.scheduledStopMinuteNumericUpDown.Value = defaultStopTime.Minute
            'End of SRS 7.2.3.3.1
        Catch ex As Exception
            Log(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Recomputes the start label on each change and again when focus leaves, so typed values that
    ''' have not yet been committed are also shown.
    ''' </summary>
    Private Sub scheduledStartNumericUpDown_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles scheduledStartMinuteNumericUpDown.Leave, scheduledStartMinuteNumericUpDown.ValueChanged, scheduledStartHourNumericUpDown.Leave, scheduledStartHourNumericUpDown.ValueChanged
        Me.startTime12Label.Text = OBLETRA.Utility.CV247Utility.Instance.ToLongTimeString(GetStartDateTime)
    End Sub


    Private Sub scheduledStopNumericUpDown_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles scheduledStopMinuteNumericUpDown.Leave, scheduledStopMinuteNumericUpDown.ValueChanged, scheduledStopHourNumericUpDown.Leave, scheduledStopHourNumericUpDown.ValueChanged
        ' The stop label is built relative to the current start, so a stop time earlier than the
        ' start is shown on the following day.
        Me.stopTime12Label.Text = OBLETRA.Utility.CV247Utility.Instance.ToLongTimeString(GetStopDateTime(GetStartDateTime))
    End Sub

    ''' <summary>
    ''' Combines the hour and minute boxes with the picker's date into a single DateTime whose
    ''' seconds are zero. For example, hour 9 and minute 5 give "9:5", which parses to 09:05:00 on
    ''' the picker's date. The round trip through strings relies on the current culture's time and
    ''' date formats.
    ''' </summary>
    Private Function GetStartDateTime() As DateTime
        Dim startTime As DateTime = DateTime.Parse(CStr(scheduledStartHourNumericUpDown.Value) + ":" + scheduledStartMinuteNumericUpDown.Value.ToString())
        Dim startDate As DateTime = Me.startDateTimePicker.Value
        Return DateTime.Parse(startTime.ToLongTimeString + " " + startDate.ToShortDateString())   'No seconds
    End Function


    ''' <summary>
    ''' The stop time is placed on the start's date. If that time is not after the start, it is
    ''' moved to the next day. For example, a start of 23:30 and a stop of 00:15 give a 45-minute
    ''' recording ending the next day. An equal start and stop gives 24 hours, which the 6-hour
    ''' limit in OK then rejects.
    ''' </summary>
    Private Function GetStopDateTime(ByVal startDateTime As DateTime) As DateTime
        Dim stopTime As DateTime = DateTime.Parse(CStr(scheduledStopHourNumericUpDown.Value) + ":" + scheduledStopMinuteNumericUpDown.Value.ToString())
        Dim stopDate As DateTime = DateTime.Parse(stopTime.ToLongTimeString + " " + startDateTime.Date.ToShortDateString())
        If stopDate <= startDateTime Then
            stopDate = stopDate.AddDays(1)
        End If

        Return stopDate   'No seconds
    End Function


    ''' <summary>
    ''' The checks run in a fixed order, and each failure shows a message and returns while leaving
    ''' the form open. The order is: past or inverted times, a start within 5 s of now, overlap with
    ''' a queued item, a length outside 30 s to 6 h, and a start too close to a running manual
    ''' capture.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Try
            LnLog("Added a new schedule...")

            'Retrieve the start datetime of the scheduled item.
            Dim startDateTime As DateTime = GetStartDateTime()
            'Retrieve the stop datetime of the scheduled item.
            Dim stopDateTime As DateTime = GetStopDateTime(startDateTime)

            'Check if start datetime is less than now, or stop date is less than now or start datetime >= stop datetime
            If (startDateTime < Now() OrElse stopDateTime < Now() OrElse startDateTime >= stopDateTime) Then
                MsgBox("The selected schedule item cannot be added. Please make sure the times and date selected are valid.", MsgBoxStyle.Information, "ElvaRia Digital Video Recorder")
                Return
            End If

            'Check if the start datetime is less than 5 seconds from now to ensure no conflicts will occur.
            If (startDateTime < Now.AddSeconds(5)) Then
                MsgBox("The selected schedule item cannot be added. The start time is too close to current time.", MsgBoxStyle.Information, "ElvaRia Digital Video Recorder")
                Return
            End If

            ' The queued items are read from the queue of base's tuner ID, while the
            ' manual-capture check below uses this form's own ID.
            Dim tunerScheduleItemCol As IList(Of OBLETRA.TunerConfig.Tuner) = ActionQueue.Instance(Me.base.TunerFriendlyID).GetScheduledItems()
            'Check if any schedule items from the queue conflict with what the user has entered.

            For Each tunerItem As OBLETRA.TunerConfig.Tuner In tunerScheduleItemCol
                ' The overlap test is inclusive at both ends, so an existing item that stops
                ' exactly when the new one starts also counts as a conflict. Items that are
                ' Nothing are skipped.
                If Not (IsNothing(tunerItem)) AndAlso stopDateTime >= tunerItem.StartTimeValue AndAlso tunerItem.StopTimeValue >= startDateTime Then
                    MsgBox("The selected start and stop time conflict with an existing schedule item. " & ControlChars.NewLine & ControlChars.NewLine _
                           & "New schedule item: " & ControlChars.NewLine _
                           & "Start Time: " & OBLETRA.Utility.CV247Utility.Instance.ToLongTimeShortDateString(startDateTime) & ControlChars.NewLine _
                           & "Stop Time: " & OBLETRA.Utility.CV247Utility.Instance.ToLongTimeShortDateString(stopDateTime) & ControlChars.NewLine & ControlChars.NewLine _
                           & "Conflicted schedule item: " & ControlChars.NewLine & "Start Time: " _
                           & OBLETRA.Utility.CV247Utility.Instance.ToLongTimeShortDateString(tunerItem.StartTimeValue) & ControlChars.NewLine _
                           & "Stop Time: " & OBLETRA.Utility.CV247Utility.Instance.ToLongTimeShortDateString(tunerItem.StopTimeValue) & ControlChars.NewLine & ControlChars.NewLine _
                           & "Please select a different time or remove the conflicted schedule item.", MsgBoxStyle.Exclamation, "ElvaRia Digital Video Recorder")
                    Return
                End If
            Next
            'Check the recording duration against the minimum and maximum length.
            Dim recordLength As New TimeSpan(stopDateTime.Ticks - startDateTime.Ticks)
            Dim recordLengthReadable As String = OBLETRA.Utility.CV247Utility.Instance.ToReadableString(recordLength)

            ' Because the start and stop have minute resolution and no seconds, any accepted
            ' length is a whole number of minutes.
            If recordLength.TotalSeconds < 30 Then
                MsgBox("The minimum recording length of a schedule item is 30 seconds. " & ControlChars.NewLine & ControlChars.NewLine _
                       & "New scheduled item: " & ControlChars.NewLine _
                       & "Start Time: " & startDateTime & ControlChars.NewLine _
                       & "Stop Time: " & stopDateTime & ControlChars.NewLine _
                       & "Duration: " & recordLengthReadable & ControlChars.NewLine & ControlChars.NewLine _
                       & "Please select a different time.", MsgBoxStyle.Exclamation, "ElvaRia Digital Video Recorder")
                Return

            ElseIf recordLength.TotalSeconds > (6 * 60 * 60) Then
                MsgBox("The maximum recording length of a schedule item is 6 hours. " & ControlChars.NewLine & ControlChars.NewLine _
                       & "New scheduled item: " & ControlChars.NewLine _
                       & "Start Time: " & startDateTime & ControlChars.NewLine _
                       & "Stop Time: " & stopDateTime & ControlChars.NewLine _
                       & "Duration: " & recordLengthReadable & ControlChars.NewLine & ControlChars.NewLine _
                       & "Please select a different time.", MsgBoxStyle.Exclamation, "ElvaRia Digital Video Recorder")
                Return
            End If
            'Check if the manual recording is in progress and selected start time too close to manual recording start time.
            Dim manualSchedule As OBLETRA.TunerConfig.Tuner = ActionQueue.Instance(Me.TunerFriendlyID).GetManualCapturingItem()
            If Not IsNothing(manualSchedule) Then
                ' The difference is signed. A start earlier than the manual capture's actual start
                ' gives a negative value and is rejected along with any start less than 15 s after
                ' it.
                If New TimeSpan(startDateTime.Ticks - manualSchedule.StartTimeActualValue.Ticks).TotalSeconds < 15 Then
                    MsgBox("A manual recording has just started. The selected start time is too close to start time of the manual recording." & ControlChars.NewLine & ControlChars.NewLine _
                                      & "Please select a different time.", MsgBoxStyle.Exclamation, "ElvaRia Digital Video Recorder")
                    Return
                End If
            End If

            ' Failures while building or raising the item show their details and keep the form
            ' open, so the user can retry without the form closing.
            Try
                Dim idividualChannelName As String = ""
                Dim recordingSource As CaptureAndConvert.TunerInput = CaptureAndConvert.TunerInput.ExternalComposite

                Dim VideoFrequency As Integer = 0
                Dim VideoONID As Integer = 0
                Dim VideoTSID As Integer = 0
                Dim VideoSID As Integer = 0
                Dim VideoAudioPID As Integer = 0
                Dim VideoPID As Integer = 0
                ' This local shadows the channelName field, so the field keeps the preview value
                ' it was given.
                Dim _channelName As String = String.Empty
                Dim tunerScheduleItem As Tuner

                Dim recordMode As String = CStr(Me.recordModeComboBox.SelectedItem)

                ' Composite leaves the source as ExternalComposite with every tuning ID at 0 and
                ' an empty sub-channel name.
                If recordMode.Equals("Freeview (DVBT)") Then
                    idividualChannelName = Convert.ToString(Me.channelComboBox.SelectedItem)
                    ' Looks up the first service whose name matches the selected channel. This
                    ' works because the names and services were added together. The DVBNetwork
                    ' reference that GetDvbtTvChannelParameterList set on each service supplies
                    ' the frequency and the network and stream IDs.
                    Dim dvbService As CaptureAndConvert.Graphs.DvbService = Me.dvbtTuningParams.Find( _
                        Function(service As CaptureAndConvert.Graphs.DvbService)
                            Return service.ServiceName = idividualChannelName
                        End Function)

                    recordingSource = CaptureAndConvert.TunerInput.FreeviewAntenna
                    VideoFrequency = dvbService.DVBNetwork.Frequency
                    VideoONID = dvbService.DVBNetwork.OriginalNetworkID
                    VideoTSID = dvbService.DVBNetwork.TransportStreamID
                    VideoSID = dvbService.ServiceID
                    VideoAudioPID = CInt(dvbService.AudioPID)
                    VideoPID = CInt(dvbService.Video.PID)
                    _channelName = idividualChannelName
                End If

                tunerScheduleItem = New Tuner()
                tunerScheduleItem.Action = OBLETRA.TunerActions.Record
                tunerScheduleItem.VideoSource = recordingSource
                tunerScheduleItem.Frequency = VideoFrequency
                tunerScheduleItem.ONID = VideoONID
                tunerScheduleItem.TSID = VideoTSID
                tunerScheduleItem.SID = VideoSID
                tunerScheduleItem.AudioID = VideoAudioPID
                tunerScheduleItem.VideoID = VideoPID
                ' Start and stop are passed as ISO 8601 strings produced by the CV247Utility
                ' helper.
                tunerScheduleItem.StartTime = OBLETRA.Utility.CV247Utility.Instance.ToDateTimeString_ISO8601(startDateTime)
                tunerScheduleItem.StopTime = OBLETRA.Utility.CV247Utility.Instance.ToDateTimeString_ISO8601(stopDateTime)
                tunerScheduleItem.SubChannel = _channelName

                Dim delegateTunerScheduleItem As New OBLETRA.Utility.TunerScheduleItem
                delegateTunerScheduleItem.m_tuner = tunerScheduleItem
                ' The tuner ID comes from base. Handlers receive this wrapper as the sender, as
                ' the event's own documentation requires.
                delegateTunerScheduleItem.tunerFriendlyID = Me.base.TunerFriendlyID
                RaiseEvent AddTunerAction(delegateTunerScheduleItem, EventArgs.Empty)

                LnLog("User added a scheduled item at " & Now.ToLongTimeString & ", " & Now.ToShortDateString)
                Log("recordingMode:".PadRight(20) & recordMode)
                Log("channelName:".PadRight(20) & idividualChannelName.ToString)
                Log("starttimedate:".PadRight(20) & startDateTime.ToString)
                Log("stoptimedate:".PadRight(20) & stopDateTime.ToString)
            Catch ex As Exception
                MsgBox("The ElvaRia Digital Video Recorder detected an error whilst adding a schedule item." + ControlChars.NewLine + ControlChars.NewLine + "Please try it again." + ControlChars.NewLine + ControlChars.NewLine + ex.ToString, MsgBoxStyle.Exclamation, "ElvaRia Digital Video Recorder")
                Return
            End Try

            ' The form closes with OK only after the event has been raised and the item logged.
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()

        Catch ex As Exception
            MsgBox("The ElvaRia Digital Video Recorder detected an error whilsting adding a schedule item." + ControlChars.NewLine + ControlChars.NewLine + ex.ToString, MsgBoxStyle.Exclamation, "ElvaRia Digital Video Recorder")
        End Try
    End Sub

    ''' <summary>
    ''' Selecting all the text on entry lets a typed value replace the current one. Any failure is
    ''' ignored, so focus still moves.
    ''' </summary>
    Private Sub scheduledStartHourNumericUpDown_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles scheduledStartHourNumericUpDown.Enter
        Try
            scheduledStartHourNumericUpDown.Select(0, scheduledStartHourNumericUpDown.Text.Length)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub scheduledStartMinuteNumericUpDown_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles scheduledStartMinuteNumericUpDown.Enter
        Try
            scheduledStartMinuteNumericUpDown.Select(0, scheduledStartMinuteNumericUpDown.Text.Length)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub scheduledStopHourNumericUpDown_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles scheduledStopHourNumericUpDown.Enter
        Try
            scheduledStopHourNumericUpDown.Select(0, scheduledStopHourNumericUpDown.Text.Length)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub scheduledStopMinuteNumericUpDown_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles scheduledStopMinuteNumericUpDown.Enter
        Try
            scheduledStopMinuteNumericUpDown.Select(0, scheduledStopMinuteNumericUpDown.Text.Length)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The name says SelectionChangeCommitted, but the handler is attached to SelectedIndexChanged.
    ''' It therefore also runs when Load changes the selection in code, and each run rebuilds the
    ''' channel list.
    ''' </summary>
    Private Sub recordModeComboBox_SelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs) Handles recordModeComboBox.SelectedIndexChanged
        Dim item As String = CStr(CType(sender, System.Windows.Forms.ComboBox).SelectedItem)
        channelComboBox.Items.Clear()
        ' Composite hides the channel box but still puts a single "Composite" entry in it, so the
        ' index-0 selection below has something to select.
        If item.Equals("Composite") Then
            HideChannelComoBox()
            channelComboBox.Items.Add("Composite")
        ElseIf item.Equals("Freeview (DVBT)") Then
            ShowChannelComboBox()
            ' The lists exist only if Load offered Freeview. Without them the channel box stays
            ' empty and nothing is selected.
            If Not dvbtChannelNames Is Nothing Then
                channelComboBox.BeginUpdate()
                channelComboBox.Items.AddRange(dvbtChannelNames.ToArray)
                channelComboBox.EndUpdate()
            End If
        End If
        If channelComboBox.Items.Count > 0 Then
            channelComboBox.SelectedIndex = 0
        End If


    End Sub
    ''' <summary>
    ''' Shows the channel box and places both buttons and the form height at fixed values. The show
    ''' and hide helpers below shift positions relative to the current layout instead.
    ''' </summary>
    Private Sub ResizeGUI()

        Me.SuspendLayout()
        Me.channelComboBox.Visible = True
        btnOK.Location = New System.Drawing.Point(btnOK.Location.X, 170)
        btnCancel.Location = New System.Drawing.Point(btnCancel.Location.X, 170)
        Me.Size = New Size(Me.Size.Width, 233)
        Me.ResumeLayout()
    End Sub
    '' Functions
    Private Sub HideChannelComoBox()
        ' The visibility guard keeps repeated calls from moving the buttons and shrinking the form
        ' more than once. The buttons move up by the channel box height, and the form loses the
        ' same height.
        If channelComboBox.Visible = True Then
            Me.SuspendLayout()
            channelComboBox.Visible = False
            btnOK.Location = New System.Drawing.Point(btnOK.Location.X, btnOK.Location.Y - channelComboBox.Height)
            btnCancel.Location = New System.Drawing.Point(btnCancel.Location.X, btnCancel.Location.Y - channelComboBox.Height)

            Me.Size = New Size(Me.Size.Width, Me.Height - channelComboBox.Height)
            Me.ResumeLayout()

        End If

    End Sub
    Private Sub ShowChannelComboBox()

        ' This is the inverse of HideChannelComoBox and is guarded the same way. DoEvents
        ' processes the pending window messages so the grown layout is handled before the caller
        ' continues.
        If channelComboBox.Visible = False Then
            Me.SuspendLayout()
            channelComboBox.Visible = True
            btnOK.Location = New System.Drawing.Point(btnOK.Location.X, btnOK.Location.Y + channelComboBox.Height)
            btnCancel.Location = New System.Drawing.Point(btnCancel.Location.X, btnCancel.Location.Y + channelComboBox.Height)

            Me.Size = New Size(Me.Size.Width, Me.Height + channelComboBox.Height)
            Me.ResumeLayout()
            System.Windows.Forms.Application.DoEvents()
        End If

    End Sub
    ''' <summary>
    ''' Selects the named channel in the channel box. Load calls this only after the mode change has
    ''' refilled the list.
    ''' </summary>
    Private Sub SelectChannelInChannelComboBox(ByVal item As String)
        If Not IsNothing(channelComboBox) Then
            channelComboBox.SelectedItem = item
        End If
    End Sub

    ''' <summary>
    ''' Rounds up to the next :00 or :30 while keeping the seconds. A time exactly on a boundary
    ''' still moves on: 14:00:10 becomes 14:30:10, 14:30:00 becomes 15:00:00, and 23:45 becomes
    ''' 00:00 on the next day.
    ''' </summary>
    Private Function GetNextHalfTimeBlock(ByVal initStartTime As DateTime) As DateTime
        If 0 <= initStartTime.Minute AndAlso initStartTime.Minute <= 29 Then
            initStartTime = initStartTime.AddMinutes(30 - initStartTime.Minute)
        ElseIf 30 <= initStartTime.Minute AndAlso initStartTime.Minute <= 59 Then
            initStartTime = initStartTime.AddMinutes(60 - initStartTime.Minute)
        End If

        Return initStartTime
    End Function

    ''' <summary>
    ''' These log helpers forward to the record control, so logging also depends on base having been
    ''' assigned.
    ''' </summary>
    Private Sub Log(ByVal msg As String)
        Me.base.Log(msg)
    End Sub
    Private Sub LnLog(ByVal msg As String)
        Me.base.LnLog(msg)
    End Sub
    Private Sub LogLn(ByVal msg As String)
        Me.base.LogLn(msg)
    End Sub
End Class
