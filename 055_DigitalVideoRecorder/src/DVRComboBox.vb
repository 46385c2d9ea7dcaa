' Owner-drawn combo box that decides whether a tuner input selection goes through. A committed
' selection goes ahead only when the tuner instance picked by TunerFriendlyID reports idle. In
' that case it becomes the last accepted index, the state is marked Switching, and the chosen
' item's channel icon is selected. Otherwise the previous accepted index is restored. Items are
' ChannelToVideoInputMap entries whose VideoInputObj supplies the drawn text and icon. When no
' icon is drawn, TunerSwitchState swaps the text for a status message. Set TunerFriendlyID before
' the list is opened or committed, because both paths look up the tuner instance by it.
Imports OBLETRA.Utility
Imports CaptureAndConvert

Public Class DVRComboBox
    Public Event SelectedIndexChanging As System.ComponentModel.CancelEventHandler

    ''' <summary>
    ''' -1 means nothing has been accepted yet; a rejected commit restores this value, so a
    ''' rejection at -1 clears the selection.
    ''' </summary>
    Private _LastAcceptedSelectedIndex As Integer = -1
    ''' <summary>
    ''' Key passed to CDVRRecordControl.Instance on every commit, dropdown and draw.
    ''' </summary>
    Private _TunerFriendlyID As Byte = 0
    ''' <summary>
    ''' Read only by OnDrawItem to choose the compact-row text; set here to Switching on an accepted
    ''' commit and by the owning control when a tuner action finishes.
    ''' </summary>
    Private _TunerSwitchState As TunerInputStates = TunerInputStates.Idle

    Public Property LastAcceptedSelectedIndex() As Integer
        Get
            Return _LastAcceptedSelectedIndex
        End Get
        Set(ByVal value As Integer)
            _LastAcceptedSelectedIndex = value
        End Set
    End Property

    Public Property TunerFriendlyID() As Byte
        Get
            Return _TunerFriendlyID
        End Get
        Set(ByVal value As Byte)
            _TunerFriendlyID = value
        End Set
    End Property

    ''' <summary>
    ''' Returning False reports that keyboard focus cues should not be shown for this control.
    ''' </summary>
    Protected Overrides ReadOnly Property ShowFocusCues() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Property TunerSwitchState() As TunerInputStates
        Get
            Return _TunerSwitchState
        End Get
        Set(ByVal value As TunerInputStates)
            _TunerSwitchState = value
        End Set
    End Property

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.DoubleBuffer, True)
        Me.SetStyle(ControlStyles.SupportsTransparentBackColor, True)
    End Sub

    ''' <summary>
    ''' Passing this type instead of plain EventArgs lets OnSelectionChangeCommitted tell a commit
    ''' made from code apart from a user commit, through the runtime type check at the icon call.
    ''' </summary>
    Public Class MyEventArgs
        Inherits System.EventArgs
        Public fromUser As Boolean

        Public Sub New(ByVal fromUserValue As Boolean)
            fromUser = fromUserValue
        End Sub
    End Class

    ''' <summary>
    ''' Commits the current selection from code; DVRComboBoxUserControl.SelectTunerInput uses it
    ''' after setting the selection itself.
    ''' </summary>
    Public Sub RaiseEventSelectionChangeCommitted()
        Me.OnSelectionChangeCommitted(New MyEventArgs(True))
    End Sub

    Protected Overloads Overrides Sub OnSelectionChangeCommitted(ByVal e As EventArgs)
        ' A cleared selection has no item to switch to, so nothing is checked or raised.
        If Me.SelectedIndex = -1 Then
            Exit Sub
        End If
        Dim vidInputName As String = String.Empty
        Dim vidInput As String = String.Empty
        ' Despite its name, True means "go ahead with the switch"; it turns False only when the
        ' user declines the repeat prompt below.
        Dim returnToLastIndex As Boolean = True

        ' Picking the already-accepted entry again asks for confirmation. For example, with index
        ' 2 accepted, choosing 2 again and answering No leaves everything unchanged and raises no
        ' base event.
        If LastAcceptedSelectedIndex = Me.SelectedIndex Then
            ' same as last time - show a yes/no diag
            Dim vidInputIDItem As TunerComboBoxItem = CType(Me.Items(Me.SelectedIndex), ChannelToVideoInputMap).VideoInputObj

            returnToLastIndex = MsgBox("Do you wish to continue to switch to " & vidInputIDItem.Text & "?", MsgBoxStyle.YesNo + MsgBoxStyle.Information, "Digital Video Recorder") = MsgBoxResult.Yes
        End If

        If returnToLastIndex Then
            Dim eChange As New System.ComponentModel.CancelEventArgs
            ' A busy tuner cancels the change; an idle one is marked Switching before the base
            ' event runs, so handlers already see the new state.
            If CDVRRecordControl.Instance(TunerFriendlyID).IsTunerIdle Then
                TunerSwitchState = TunerInputStates.Switching
            Else
                eChange.Cancel = True
            End If

            If Not eChange.Cancel Then
                LastAcceptedSelectedIndex = Me.SelectedIndex
                MyBase.OnSelectionChangeCommitted(e)
                ' SelectedValue must be the TunerComboBoxItem, so the list's ValueMember has to
                ' point at it. The argument is True for a user commit, whose args are plain
                ' EventArgs, and False for MyEventArgs.
                CType(Me.SelectedValue, DigitalVideoRecorder.TunerComboBoxItem).SelectChannelIcon(e.GetType() Is GetType(EventArgs))
            Else

                ' Setting SelectedIndex from code does not raise SelectionChangeCommitted again,
                ' so this restore does not loop.
                Me.SelectedIndex = LastAcceptedSelectedIndex
            End If
        End If
    End Sub

    Protected Overloads Overrides Sub OnMeasureItem(ByVal e As System.Windows.Forms.MeasureItemEventArgs)


        MyBase.OnMeasureItem(e)
        ' Takes effect only in OwnerDrawVariable mode: open-list rows use ItemHeight, while the
        ' closed box row uses the icon height.
        e.ItemHeight = If(Me.DroppedDown, Me.ItemHeight, TunerComboBoxItem.IconHeight)
        Return
    End Sub


    Protected Overrides Sub OnDropDown(ByVal e As System.EventArgs)

        MyBase.OnDropDown(e)
        Dim errorTitle As String = String.Empty
        Dim errorMsg As String = String.Empty
        ' The error texts are not used here. When tuning is refused or nothing is selected, the
        ' list still opens but is shrunk to one pixel.
        If Not CDVRRecordControl.Instance(TunerFriendlyID).ContinueToTune(True, True, False, errorTitle, errorMsg) OrElse Me.SelectedIndex = -1 Then
            ' show the dropdown to allow the show, but make it as single "size"
            Me.DropDownHeight = 1
            Exit Sub
        End If

        Me.DropDownHeight = 324

    End Sub

    Protected Overrides Sub OnDrawItem(ByVal e As System.Windows.Forms.DrawItemEventArgs)
        MyBase.OnDrawItem(e)

        If e.Index < 0 Then Return ' ignore - we are setting datasource for the first time

        ' Only an exact Selected state skips the default background. Combined states such as
        ' Selected plus Focus paint it and are then overpainted below.
        If Not e.State = DrawItemState.Selected Then e.DrawBackground()

        If (e.State And DrawItemState.Selected) = DrawItemState.Selected Then
            Dim selectedBrush As New SolidBrush(CV247Utility.Instance.GetDVRBackColorRGB248)
            e.Graphics.FillRectangle(selectedBrush, e.Bounds)
            selectedBrush.Dispose()
        End If

        e.DrawFocusRectangle()

        Dim forColor As New SolidBrush(CV247Utility.Instance.GetGUIForeColorEnabled)
        Dim currentVidInput As TunerComboBoxItem

        Try

            currentVidInput = CType(Me.Items(e.Index), ChannelToVideoInputMap).VideoInputObj

            Dim textOffset As Integer = 0
            Dim vertOffset As Integer = e.Bounds.Top
            Dim itemText As String = currentVidInput.Text

            ' The icon and offset text are drawn only for rows taller than 16 pixels. With a
            ' 32-pixel-wide icon, textOffset is 42, so the text lands at Left+52, Top+10.
            If Not IsNothing(currentVidInput.ChannelIcon) AndAlso e.Bounds.Height > 16 Then
                ' not compact
                e.Graphics.DrawImage(currentVidInput.ChannelIcon, e.Bounds.Left + 10, e.Bounds.Top)
                textOffset = currentVidInput.ChannelIcon.Size.Width + 10
                vertOffset += 10
            Else
                ' Compact rows show tuner status instead of the channel name; Idle and any
                ' unlisted state show the prompt.
                Select Case Me.TunerSwitchState
                    Case TunerInputStates.Scanning
                        ' scan freeview
                        itemText = "Scanning Freeview (DVBT) channels..."
                    Case TunerInputStates.Switching
                        itemText = "Switching..."
                    Case TunerInputStates.Previewing
                        ' do you need to show preview to user? - due to transcoding load of the instance
                        itemText = If(CDVRRecordControl.Instance(TunerFriendlyID).IsValidSBEProfile, "Previewing " & itemText, itemText)
                    Case Else
                        itemText = "Please select a tuner source here..."
                End Select
            End If
            e.Graphics.DrawString(itemText, e.Font, forColor, e.Bounds.Left + textOffset + 10, vertOffset)
            forColor.Dispose()

        Catch ex As Exception
            ' this means the ComboTextSomething is string, not object
            If e.Index <> -1 Then
                e.Graphics.DrawString(Me.Items(e.Index).ToString(), e.Font, forColor, e.Bounds.Left, e.Bounds.Top)
            Else
                e.Graphics.DrawString(Me.Text, e.Font, forColor, e.Bounds.Left, e.Bounds.Top)
            End If
            forColor.Dispose()

        End Try
    End Sub

    ''' <summary>
    ''' The logging helpers forward to the shared CaptureAndConvert logger.
    ''' </summary>
    Public Sub Log(ByVal msg As String)
        CaptureAndConvert.Utilities.Logger.Log(msg)
    End Sub

    Public Sub LnLog(ByVal msg As String)
        CaptureAndConvert.Utilities.Logger.LnLog(msg)
    End Sub

    Public Shadows Sub LogLn(ByVal msg As String)
        CaptureAndConvert.Utilities.Logger.LogLn(msg)
    End Sub

    ''' <summary>
    ''' A Nothing exception is ignored.
    ''' </summary>
    Private Sub LogException(ByVal ex As Exception)
        If Not IsNothing(ex) Then CaptureAndConvert.Utilities.Logger.LnLog(ex.ToString)
    End Sub

End Class
