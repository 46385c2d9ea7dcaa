''' <summary>
''' Makes three image buttons act as a single-choice selector over PanelSelectionOptions values,
''' mapping each option to its button and raising SelectionChanged whenever a click or the
''' SelectedOption setter activates one. Pressing a button first returns the previously active
''' button to Normal, and the click then activates the pressed button and resets any other Activated
''' button. AvailableOptions treats the options as bit flags: it reports which buttons are enabled
''' and enables or disables each button by its flag.
''' </summary>
Class SettingSelectionPanelWithImagesLess
    Implements ElvaRia.Upload.Manager.IOptionPanelSwither

    ''' <summary>
    ''' Starts as Unselected, which has no button in the map, so the first MouseDown skips
    ''' deactivation.
    ''' </summary>
    Private currentSelection As PanelSelectionOptions = PanelSelectionOptions.Unselected
    ''' <summary>
    ''' Filled once during construction by InitializeSelectionButton; Add throws if the same option
    ''' is registered twice.
    ''' </summary>
    Private selectionControlList As New Dictionary(Of PanelSelectionOptions, ImageButton)

    Public Event SelectionChanged As EventHandler Implements IOptionPanelSwither.SelectionChanged

    Private Const STD_IMAGE_HEIGHT As Integer = 39

    Public Sub New()
        InitializeComponent()
        InitializeImageButtons()
    End Sub

    Private Sub InitializeImageButtons()
        Me.InitializeSelectionButton(Me.btnSummary, PanelSelectionOptions.Summary)
        Me.btnSummary.InitializeImageList(My.Resources.OptionSelectionPanelImages.summary_button, STD_IMAGE_HEIGHT)

        Me.InitializeSelectionButton(Me.btnScheduling, PanelSelectionOptions.Scheduling)
        Me.btnScheduling.InitializeImageList(My.Resources.OptionSelectionPanelImages.scheduling_button, STD_IMAGE_HEIGHT)

        Me.InitializeSelectionButton(Me.btnConversionQueue, PanelSelectionOptions.ConversionQueue)
        Me.btnConversionQueue.InitializeImageList(My.Resources.OptionSelectionPanelImages.queue_button, STD_IMAGE_HEIGHT)
    End Sub

    Private Sub InitializeSelectionButton(ByVal targetButton As ImageButton, ByVal panelOption As PanelSelectionOptions)
        ' The Tag carries the option, so the shared handlers can recover it from the sender.
        targetButton.Tag = panelOption
        AddHandler targetButton.Click, AddressOf Me.SelectionButton_Click
        AddHandler targetButton.MouseDown, AddressOf Me.SelectionButton_MouseDown

        selectionControlList.Add(panelOption, targetButton)
    End Sub

    Protected Overridable Sub OnSelectionChanged(ByVal e As EventArgs)
        RaiseEvent SelectionChanged(Me, e)
    End Sub

    Private Sub SettingSelectionPanelWithImages_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load

    End Sub

    Private Sub SettingSelectionPanelWithImages_Disposed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Disposed

    End Sub

    Private Sub SelectionButton_MouseDown(ByVal sender As Object, ByVal e As EventArgs)
        Dim option_ As PanelSelectionOptions = CType(CType(sender, ImageButton).Tag, PanelSelectionOptions)
        ' Only a different, registered current option is reset; currentSelection itself is not
        ' changed here and moves only in ActivateButtonBySelection.
        If option_ <> Me.currentSelection AndAlso Me.selectionControlList.ContainsKey(Me.currentSelection) Then
            Me.DeactivateButtonBySelection(Me.currentSelection)
        End If
    End Sub

    Private Sub SelectionButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim option_ As PanelSelectionOptions = CType(CType(sender, ImageButton).Tag, PanelSelectionOptions)
        ' This activates even when the option is already current, so every click raises
        ' SelectionChanged again.
        Me.ActivateButtonBySelection(option_)
    End Sub

    Private Sub ActivateButtonBySelection(ByVal newSelection As PanelSelectionOptions)
        ' The indexer throws for an option with no button; SelectOption checks ContainsKey first,
        ' and clicks come only from registered buttons.
        Me.selectionControlList(newSelection).CurrentState = ImageButton.ImageButtonStates.Activated
        Me.currentSelection = newSelection

        For Each kvp As KeyValuePair(Of PanelSelectionOptions, ImageButton) In Me.selectionControlList
            If kvp.Key <> newSelection Then
                If kvp.Value.CurrentState = ImageButton.ImageButtonStates.Activated Then
                    kvp.Value.CurrentState = ImageButton.ImageButtonStates.Normal
                End If
            End If
        Next

        ' Raised after the button states and currentSelection are updated, so handlers already
        ' read the new SelectedOption.
        Me.OnSelectionChanged(EventArgs.Empty)
    End Sub

    Private Sub DeactivateButtonBySelection(ByVal newSelection As PanelSelectionOptions)
        Me.selectionControlList(newSelection).CurrentState = ImageButton.ImageButtonStates.Normal

        '//not to change current selection
    End Sub

    Private Sub SelectOption(ByVal newSelection As PanelSelectionOptions)
        Dim oldSelection As PanelSelectionOptions = Me.currentSelection

        ' Unlike a click, setting the current option or an unregistered one does nothing and
        ' raises no event.
        If Me.selectionControlList.ContainsKey(newSelection) AndAlso (oldSelection <> newSelection) Then
            Me.ActivateButtonBySelection(newSelection)
        End If
    End Sub

    Public Property SelectedOption() As PanelSelectionOptions Implements IOptionPanelSwither.SelectedOption
        Get
            Return Me.currentSelection
        End Get
        Set(ByVal value As PanelSelectionOptions)
            Me.SelectOption(value)
        End Set
    End Property

    Public Property AvailableOptions() As PanelSelectionOptions Implements IOptionPanelSwither.AvailableOptions
        Get
            ' Starting from Unselected, this ORs in the flag of each enabled button; with Summary
            ' and ConversionQueue enabled it returns Summary Or ConversionQueue.
            Dim validOptions As PanelSelectionOptions = PanelSelectionOptions.Unselected
            For Each kvp As KeyValuePair(Of PanelSelectionOptions, ImageButton) In Me.selectionControlList
                If kvp.Value.Enabled Then
                    validOptions = validOptions Or kvp.Key
                End If
            Next
            Return validOptions
        End Get
        Set(ByVal value As PanelSelectionOptions)
            For Each kvp As KeyValuePair(Of PanelSelectionOptions, ImageButton) In Me.selectionControlList
                ' A button should be enabled when value shares a bit with its flag, so value
                ' Summary Or Scheduling leaves the queue button disabled; only buttons whose state
                ' differs are updated.
                Dim shouldEnabled As Boolean = ((value And kvp.Key) > 0)
                If shouldEnabled <> kvp.Value.Enabled Then
                    CvUiUtil.UpdateControlEnableStatus(kvp.Value, shouldEnabled)
                End If
            Next
        End Set
    End Property
End Class
