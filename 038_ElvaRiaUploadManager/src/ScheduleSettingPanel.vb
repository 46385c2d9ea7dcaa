' Shows the current upload schedule as one of a few predefined choices in a combo box and writes a
' new choice back through CvScheduleSettingController. Loading starts that controller without
' settings; when it finishes, the returned settings are matched to a predefined option, kept in
' initialSettingInfoPair, and used to fill the combo and to decide whether Apply is enabled.
' Saving happens on Apply, on Enter in the combo, or when the option switcher changes selection
' after this panel was shown and then hidden, but only if a content sync status update arrived in
' the meantime. Event handlers for the switcher and both controllers are attached in
' RegisterReceiver and detached in UnregisterReceiver.
Imports ElvaRia.Upload.Components.Data.Schedule
Imports ElvaRia.Upload.Forms
Imports ElvaRia.Upload.Manager.Controller
Imports ElvaRiaPackageUtil.Log

Friend Class ScheduleSettingPanel
    Inherits ContentPanel

    ''' <summary>
    ''' Both flags start cleared, so nothing can be saved on leaving the panel until it has been
    ''' shown and a content sync status update has arrived.
    ''' </summary>
    Sub New()
        ' This call is required by the Windows Form Designer.
        Me.InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        panelActivated = False
        contentSyncStatusUpdated = False

        picScheduleTimeLogo.Image = My.Resources.ManagerBackgroundImages.stop_watch

        'update the ui setting
        Me.lblScheduleSelectionTitle.ForeColor = UiCss.TitleFontColor
        Me.cmbScheduleSelection.ForeColor = UiCss.NormalTextFontColor

        ' These strings must match the property names of ComboBoxData, because the combo's data
        ' source is a list of those objects; renaming either property breaks the display text or
        ' the selected value.
        Me.cmbScheduleSelection.DisplayMember = "Title"
        Me.cmbScheduleSelection.ValueMember = "ScheduleOption"
    End Sub
    Public Overrides Sub LoadContent()
        MyBase.LoadContent()

        ' Reads the current schedule; its ProcedureFinished fills the options.
        StartController(Of CvScheduleSettingController)(Nothing, Me)
    End Sub
    Private Sub ScheduleSettingPanel_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub
    ''' <summary>
    ''' Only sets the flag on becoming visible; it is cleared by the switcher handler once the panel
    ''' is hidden again.
    ''' </summary>
    Private Sub ScheduleSettingPanel_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        If Me.Visible Then
            panelActivated = True
        End If
    End Sub
    ''' <summary>
    ''' Re-evaluates Apply on every selection change, including the one caused by refilling the
    ''' combo after a load.
    ''' </summary>
    Private Sub cmbScheduleSelection_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbScheduleSelection.SelectedIndexChanged
        UpdateApplyButtonStatus()
    End Sub

    Private Sub cmbScheduleSelection_KeyPress(sender As Object, e As KeyPressEventArgs) Handles cmbScheduleSelection.KeyPress
        ' Enter saves directly, whatever the Apply button's enabled state, so the
        ' unchanged-selection check inside SaveCurrentScheduleSettings is what prevents a
        ' redundant save.
        If e.KeyChar = Chr(Keys.Enter) Then
            SaveCurrentScheduleSettings()
        End If
    End Sub

    Private Sub btnApply_Click(sender As Object, e As EventArgs) Handles btnApply.Click
        SaveCurrentScheduleSettings()
    End Sub
    Private Sub UpdateApplyButtonStatus(ByVal buttonEnabled As Boolean)
        ' Acts only when the requested state differs from the current one, so repeated calls with
        ' the same value leave the control and its colour untouched; for example, an enabled
        ' button asked to be enabled again does nothing.
        If btnApply.Enabled = Not buttonEnabled Then
            CvUiUtil.UpdateControlEnableStatus(Me.btnApply, buttonEnabled)
            If buttonEnabled Then
                CvUiUtil.UpdateControlForeColor(Me.btnApply, UiCss.ActivatedTextFontColor)
            Else
                CvUiUtil.UpdateControlForeColor(Me.btnApply, UiCss.NormalTextFontColor)
            End If
        End If
    End Sub
    Private Sub UpdateApplyButtonStatus()
        ' Starts at the default option and is overwritten inside the dispatched lambda, which
        ' reads the combo's selected value through UiInvokeExtension.Dispatch because this method
        ' is also reached from a controller event handler.
        Dim selectedValue As PredefinedScheduleOptions = PredefinedScheduleSettings.DefaultOption
        UiInvokeExtension.Dispatch(Sub() selectedValue = CType(cmbScheduleSelection.SelectedValue, PredefinedScheduleOptions))
        Dim buttonEnabled As Boolean = True
        ' Apply stays disabled while the selection equals the option the loaded settings were
        ' matched to; for example, loaded AfterHours with Never selected enables it.
        If initialSettingInfoPair.Key = selectedValue Then
            buttonEnabled = False
        End If
        Me.UpdateApplyButtonStatus(buttonEnabled)
    End Sub

    Private Sub SaveCurrentScheduleSettings()
        Dim selectedValue As PredefinedScheduleOptions = CType(cmbScheduleSelection.SelectedValue, PredefinedScheduleOptions)
        ' Saves when the choice differs from the loaded option; Always is saved even when
        ' unchanged, so Enter or a panel switch with Always selected starts the controller again.
        If selectedValue <> initialSettingInfoPair.Key OrElse selectedValue = PredefinedScheduleOptions.Always Then
            'someone changes his schedule
            If selectedValue = PredefinedScheduleOptions.Customized Then
                'using the custom setting schedule
                'just save it
                SaveScheduleSettings(initialSettingInfoPair.Value)
            Else
                SaveScheduleSettings(PredefinedScheduleSettings.GetScheduleSetting(selectedValue))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Set when the panel becomes visible and cleared by the switcher handler once the panel is
    ''' hidden, so save-on-leave runs at most once per visit.
    ''' </summary>
    Private panelActivated As Boolean
    ''' <summary>
    ''' Set when CvContentSyncStatusController finishes and cleared when save-on-leave consumes it.
    ''' </summary>
    Private contentSyncStatusUpdated As Boolean
    ''' <summary>
    ''' Key is the predefined option the loaded settings were matched to and Value is the settings
    ''' themselves. Key drives the combo's initial selection and the Apply comparison; Value
    ''' supplies the Customized entry's title and is re-saved when Customized is chosen. Before the
    ''' first load finishes it is the default pair with no settings.
    ''' </summary>
    Private initialSettingInfoPair As KeyValuePair(Of PredefinedScheduleOptions, ScheduleSettings)
    ''' <summary>
    ''' One combo row: Title is shown and ScheduleOption is the selected value, via the member names
    ''' set in the constructor.
    ''' </summary>
    Private Class ComboBoxData
        Public Property Title As String
        Public Property ScheduleOption As PredefinedScheduleOptions
    End Class
    ''' <summary>
    ''' Each service is optional; a missing one simply leaves its handlers unattached.
    ''' </summary>
    Protected Overrides Sub RegisterReceiver()
        MyBase.RegisterReceiver()

        Dim optionSwitcher As IOptionPanelSwither = GetServiceInType(Of IOptionPanelSwither)()
        If optionSwitcher IsNot Nothing Then
            AddHandler optionSwitcher.SelectionChanged, AddressOf OptionPanelSwitcher_SelectionChanged
        End If

        Dim scheduleSettingController = GetServiceInType(Of CvScheduleSettingController)()
        If scheduleSettingController IsNot Nothing Then
            AddHandler scheduleSettingController.ProcedureStarted, AddressOf ScheduleSettingController_ProcedureStarted
            AddHandler scheduleSettingController.ProcedureAborted, AddressOf ScheduleSettingController_ProcedureAborted
            AddHandler scheduleSettingController.ProcedureFinished, AddressOf ScheduleSettingController_ProcedureFinished
        End If

        Dim contentSyncStatusController = GetServiceInType(Of CvContentSyncStatusController)()
        If contentSyncStatusController IsNot Nothing Then
            AddHandler contentSyncStatusController.ProcedureStarted, AddressOf ContentSyncStatusController_ProcedureStarted
            AddHandler contentSyncStatusController.ProcedureAborted, AddressOf ContentSyncStatusController_ProcedureAborted
            AddHandler contentSyncStatusController.ProcedureFinished, AddressOf ContentSyncStatusController_ProcedureFinished
        End If
    End Sub

    ''' <summary>
    ''' Detaches with the same AddressOf targets used in RegisterReceiver, which removes the
    ''' matching delegates, in the reverse order of attaching.
    ''' </summary>
    Protected Overrides Sub UnregisterReceiver()
        Dim contentSyncStatusController = GetServiceInType(Of CvContentSyncStatusController)()
        If contentSyncStatusController IsNot Nothing Then
            RemoveHandler contentSyncStatusController.ProcedureStarted, AddressOf ContentSyncStatusController_ProcedureStarted
            RemoveHandler contentSyncStatusController.ProcedureAborted, AddressOf ContentSyncStatusController_ProcedureAborted
            RemoveHandler contentSyncStatusController.ProcedureFinished, AddressOf ContentSyncStatusController_ProcedureFinished
        End If
        Dim scheduleSettingController = GetServiceInType(Of CvScheduleSettingController)()
        If scheduleSettingController IsNot Nothing Then
            RemoveHandler scheduleSettingController.ProcedureStarted, AddressOf ScheduleSettingController_ProcedureStarted
            RemoveHandler scheduleSettingController.ProcedureAborted, AddressOf ScheduleSettingController_ProcedureAborted
            RemoveHandler scheduleSettingController.ProcedureFinished, AddressOf ScheduleSettingController_ProcedureFinished
        End If

        Dim optionSwitcher As IOptionPanelSwither = GetServiceInType(Of IOptionPanelSwither)()
        If optionSwitcher IsNot Nothing Then
            RemoveHandler optionSwitcher.SelectionChanged, AddressOf OptionPanelSwitcher_SelectionChanged
        End If

        MyBase.UnregisterReceiver()
    End Sub
    Private Sub OptionPanelSwitcher_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Runs only once the panel has been shown and is now hidden, so a switcher change while
        ' the panel is still visible does not save.
        If panelActivated AndAlso Me.Visible = False Then
            panelActivated = False
            If contentSyncStatusUpdated Then
                contentSyncStatusUpdated = False
                'try to save the schedule setting
                SaveCurrentScheduleSettings()
            End If
        End If
    End Sub
    Private Sub ScheduleSettingController_ProcedureStarted(ByVal sender As Object, ByVal e As EventArgs)

    End Sub
    Private Sub ScheduleSettingController_ProcedureAborted(ByVal sender As Object, ByVal e As EventArgs)
        ' Assumes the aborted event carries CvEventArgs; the implicit conversion fails at run time
        ' for any other argument type.
        Dim cvArgs As ElvaRiaPackageUtil.CvEventArgs = e
        Dim ex As Exception = cvArgs.Exception
        ' Every abort is logged, even without an exception; the fixed identifier marks this call
        ' site in the log.
        LoggerManager(Of ManagerLogger).RecordMessage(ex, Nothing, "{EA9EBC0B-D760-4799-8386-D6093CF1A9E2}")
        ' Thread aborts and cancellations are logged but not shown to the user; every other
        ' exception produces a message box with its text.
        If ex IsNot Nothing AndAlso Not TypeOf ex Is Threading.ThreadAbortException AndAlso Not TypeOf ex Is OperationCanceledException Then

            Dim errorMsg As String = String.Format("Error occurred while saving schedule settings.{0}{0}Error: {1}", vbCrLf, ex.Message)
            Me.ShowSimpleErrorMessage(errorMsg)
        End If
    End Sub
    ''' <summary>
    ''' Order matters: LoadScheduleSettings must set initialSettingInfoPair before
    ''' LoadComboboxOptions reads it for the Customized row and initial selection, and before
    ''' UpdateApplyButtonStatus compares against it.
    ''' </summary>
    Private Sub ScheduleSettingController_ProcedureFinished(ByVal sender As Object, ByVal e As EventArgs)
        Dim changedArgs As CvScheduleSettingChangedEventArgs = e
        LoadScheduleSettings(changedArgs.CurrentScheduleSetting)
        LoadComboboxOptions()
        Me.UpdateApplyButtonStatus()
    End Sub

    Private Sub ContentSyncStatusController_ProcedureStarted(ByVal sender As Object, ByVal e As EventArgs)

    End Sub
    Private Sub ContentSyncStatusController_ProcedureAborted(ByVal sender As Object, ByVal e As EventArgs)

    End Sub
    ''' <summary>
    ''' Only records that an update happened; the save itself waits for the switcher handler.
    ''' </summary>
    Private Sub ContentSyncStatusController_ProcedureFinished(ByVal sender As Object, ByVal e As EventArgs)
        Me.contentSyncStatusUpdated = True
    End Sub

    ''' <summary>
    ''' Always offers five fixed rows; a sixth, Customized row exists only when the loaded settings
    ''' matched none of the predefined patterns.
    ''' </summary>
    Private Sub LoadComboboxOptions()
        Dim container As ComboBoxData = Nothing

        Dim datasource As New List(Of ComboBoxData)()

        container = New ComboBoxData()
        container.Title = "Never"
        container.ScheduleOption = PredefinedScheduleOptions.Never
        datasource.Add(container)

        container = New ComboBoxData()
        container.Title = "All the time"
        container.ScheduleOption = PredefinedScheduleOptions.Always
        datasource.Add(container)

        container = New ComboBoxData()
        container.Title = "Nightly (6 p.m. - 7 a.m.)"
        container.ScheduleOption = PredefinedScheduleOptions.AfterHours
        datasource.Add(container)

        container = New ComboBoxData()
        container.Title = "Nightly (6 p.m. - 7 a.m.) and all weekend"
        container.ScheduleOption = PredefinedScheduleOptions.AfterHoursExtendedInWeekend
        datasource.Add(container)

        container = New ComboBoxData()
        container.Title = "Off-Peak (12 a.m. - 6 a.m.)"
        container.ScheduleOption = PredefinedScheduleOptions.NightTime
        datasource.Add(container)

        ' The Customized row's title is built from the loaded settings, for example "Daily (20:00
        ' - 06:00)".
        If initialSettingInfoPair.Key = PredefinedScheduleOptions.Customized Then
            Dim settings As ScheduleSettings = initialSettingInfoPair.Value
            container = New ComboBoxData()
            container.Title = GetSettingStatusSummary(settings)
            container.ScheduleOption = PredefinedScheduleOptions.Customized
            datasource.Add(container)
        End If

        ' The loaded option is passed along so the matching row can be preselected.
        CvUiUtil.LoadListControlDataSource(Of ComboBoxData)(cmbScheduleSelection, datasource, initialSettingInfoPair.Key)
    End Sub

    ''' <summary>
    ''' Matches a stored schedule to a predefined option by checking every day's entry against fixed
    ''' start times, in minutes since midnight, and durations in hours; seconds are ignored, and
    ''' 18:30 gives 1110, which fails the 1080 check for 18:00. Any mismatch falls back to
    ''' Customized.
    ''' </summary>
    Private Function SearchSimilarScheduleOption(ByVal settings As ScheduleSettings) As PredefinedScheduleOptions
        Dim [option] As PredefinedScheduleOptions

        Dim sameSetting As Boolean
        If settings.Frequency = ScheduleFrequency.Never Then
            [option] = PredefinedScheduleOptions.Never
        ElseIf settings.Frequency = ScheduleFrequency.Daily Then
            'search 7 days
            sameSetting = True
            ' An empty item collection leaves sameSetting True, so a Daily schedule with no
            ' entries is classified as Always.
            For Each item In settings.ScheduleItems
                If item.Value.Duration <> 24 Then
                    sameSetting = False
                    Exit For
                End If
            Next
            If sameSetting Then
                'all setting are always on
                [option] = PredefinedScheduleOptions.Always
            Else
                'search nightly
                sameSetting = True
                For Each item In settings.ScheduleItems
                    Dim scheduleEntry As ScheduleItem = item.Value
                    ' 18:00 plus 13 hours ends at 07:00 the next day, matching the "Nightly (6
                    ' p.m. - 7 a.m.)" row.
                    If scheduleEntry.StartTime.Hour * 60 + scheduleEntry.StartTime.Minute <> (18 * 60) OrElse
                        item.Value.Duration <> 13 Then
                        sameSetting = False
                        Exit For
                    End If
                Next
                If sameSetting Then
                    [option] = PredefinedScheduleOptions.AfterHours
                Else
                    'search offpeak
                    sameSetting = True
                    For Each item In settings.ScheduleItems
                        Dim scheduleEntry As ScheduleItem = item.Value
                        ' Midnight plus 6 hours ends at 06:00, matching the "Off-Peak (12 a.m. - 6
                        ' a.m.)" row.
                        If scheduleEntry.StartTime.Hour * 60 + scheduleEntry.StartTime.Minute <> (0 * 60) OrElse
                            item.Value.Duration <> 6 Then
                            sameSetting = False
                            Exit For
                        End If
                    Next
                    If sameSetting = True Then
                        [option] = PredefinedScheduleOptions.NightTime
                    Else
                        [option] = PredefinedScheduleOptions.Customized
                    End If
                End If
            End If
        ElseIf settings.Frequency = ScheduleFrequency.WeekdaysAndWeekends Then
            'nightly and weekend, search correct
            sameSetting = True
            For Each item In settings.ScheduleItems
                Dim scheduleEntry As ScheduleItem = item.Value
                Dim scheduleTimeOffset As Integer = scheduleEntry.StartTime.Hour * 60 + scheduleEntry.StartTime.Minute

                ' Every day must match its own pattern: Sunday runs 31 hours from 00:00, which is
                ' 24 + 7 and so ends at 07:00 Monday, and Saturday covers the whole day. Monday to
                ' Thursday run 18:00 to 07:00, as in the nightly option.
                If scheduleEntry.DayOfWeek = DayOfWeek.Sunday Then
                    'unique setting on Sunday should be startat offpeak and last 31 hour
                    If scheduleTimeOffset <> 0 OrElse scheduleEntry.Duration <> 31 Then
                        sameSetting = False
                    End If
                ElseIf scheduleEntry.DayOfWeek = DayOfWeek.Friday Then
                    'this should be 18:00 with 6 hour difference
                    If scheduleTimeOffset <> 18 * 60 OrElse scheduleEntry.Duration <> 6 Then
                        sameSetting = False
                    End If
                ElseIf scheduleEntry.DayOfWeek = DayOfWeek.Saturday Then
                    If scheduleTimeOffset <> 0 OrElse scheduleEntry.Duration <> 24 Then
                        sameSetting = False
                    End If
                Else
                    If scheduleTimeOffset <> 18 * 60 OrElse scheduleEntry.Duration <> 13 Then
                        sameSetting = False
                    End If
                End If
                ' Leaves the loop on the first mismatching day; the later days are not checked.
                If Not sameSetting Then Exit For
            Next
            If sameSetting Then
                [option] = PredefinedScheduleOptions.AfterHoursExtendedInWeekend
            Else
                [option] = PredefinedScheduleOptions.Customized
            End If
        Else
            ' Any frequency other than Never, Daily or WeekdaysAndWeekends is treated as
            ' Customized.
            [option] = PredefinedScheduleOptions.Customized
        End If


        Return [option]
    End Function

    Private Function GetTimeDisplayText(ByVal time As Date) As String
        ' Zero-pads both parts in 24-hour form, so 7:05 in the evening becomes "19:05" and 7:05 in
        ' the morning "07:05".
        Return String.Format("{0}:{1}", time.Hour.ToString().PadLeft(2, "0"c), time.Minute.ToString().PadLeft(2, "0"c))
    End Function

    ''' <summary>
    ''' Builds the Customized row's title from one representative day: Sunday for Daily and Monday
    ''' for WeekdaysAndWeekends. Any other frequency leaves the summary as Nothing.
    ''' </summary>
    Private Function GetSettingStatusSummary(ByVal settings As ScheduleSettings) As String
        Dim summary As String = Nothing

        Select Case settings.Frequency
            Case ScheduleFrequency.Never
                summary = "Never"
            Case ScheduleFrequency.Daily
                'find Sunday schedule
                Dim scheduleEntry As ScheduleItem = settings.ScheduleItems(DayOfWeek.Sunday)

                If scheduleEntry.Duration = 24 Then
                    summary = String.Format("Daily (whole day, starting at {0})", GetTimeDisplayText(scheduleEntry.StartTime))
                Else
                    ' AddHours may move past midnight, but only the hour and minute are shown; for
                    ' example, 20:00 plus 10 hours is displayed as "20:00 - 06:00".
                    Dim endingTime As Date = scheduleEntry.StartTime.AddHours(scheduleEntry.Duration)
                    summary = String.Format("Daily ({0} - {1})", GetTimeDisplayText(scheduleEntry.StartTime), GetTimeDisplayText(endingTime))
                End If
            Case ScheduleFrequency.WeekdaysAndWeekends
                'find Monday schedule
                Dim scheduleEntry As ScheduleItem = settings.ScheduleItems(DayOfWeek.Monday)

                If scheduleEntry.Duration = 24 Then
                    summary = String.Format("Daily (whole day, starting at {0})", GetTimeDisplayText(scheduleEntry.StartTime))
                Else
                    Dim endingTime As Date = scheduleEntry.StartTime.AddHours(scheduleEntry.Duration)
                    summary = String.Format("Daily ({0} - {1}, and whole weekend)", GetTimeDisplayText(scheduleEntry.StartTime), GetTimeDisplayText(endingTime))
                End If
        End Select

        Return summary
    End Function
    ''' <summary>
    ''' With no stored settings, the default option and its predefined settings are used, so the
    ''' pair is never left without a value after a load.
    ''' </summary>
    Private Sub LoadScheduleSettings(ByVal syncSettings As ScheduleSettings)
        With Me
            Dim currentOption As PredefinedScheduleOptions = PredefinedScheduleOptions.Never
            If syncSettings Is Nothing Then
                'load default options
                currentOption = PredefinedScheduleSettings.DefaultOption
                syncSettings = PredefinedScheduleSettings.GetScheduleSetting(PredefinedScheduleSettings.DefaultOption)
            Else
                currentOption = SearchSimilarScheduleOption(syncSettings)
            End If

            initialSettingInfoPair = New KeyValuePair(Of PredefinedScheduleOptions, ScheduleSettings)(currentOption, syncSettings)
        End With
    End Sub

    ''' <summary>
    ''' Ignored when the controller service is missing or a run is already in progress, so a second
    ''' save during a running one is dropped, not queued; the handlers attached in RegisterReceiver
    ''' receive the run's outcome.
    ''' </summary>
    Private Sub SaveScheduleSettings(ByVal settings As ScheduleSettings)
        Dim scheduleSettingController = GetServiceInType(Of CvScheduleSettingController)()
        If scheduleSettingController IsNot Nothing AndAlso scheduleSettingController.Running = False Then
            scheduleSettingController.Start(settings)
        End If
    End Sub
End Class
