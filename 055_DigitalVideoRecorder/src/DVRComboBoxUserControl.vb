' User control that pairs the tuner combo box (tunerInputComboBox) with a drop-down button and
' passes its tuner ID to it. Items come in through Add and AddRange. SelectTunerInput and
' SetTunerActionDone move calls from other threads onto the UI thread before changing the
' selection or the drawn status. Opening the list asks the tuner instance whether tuning may
' continue. If it may not, the list is closed again and TunerComboBoxAccessDenied is raised with
' the error title.
Imports OBLETRA.Utility
Imports CaptureAndConvert

''' <summary>
''' Carries one string; TunerComboBoxAccessDenied fills it with the error title returned by
''' ContinueToTune.
''' </summary>
Public Class MessageEventArgs
    Inherits System.EventArgs
    Public value As String

    Public Sub New(ByVal msg As String)
        value = msg
    End Sub
End Class

Public Class DVRComboBoxUserControl

    Public Event TunerComboBoxAccessDenied As MessageEventHandler

    Public Delegate Sub MessageEventHandler(ByVal sender As Object, ByVal e As MessageEventArgs)
    Private _tunerFriendlyID As Byte

    ''' <summary>
    ''' The setter copies the ID into the inner combo box, so both query the same CDVRRecordControl
    ''' instance.
    ''' </summary>
    Public Property TunerFriendlyID() As Byte
        Get
            Return _tunerFriendlyID
        End Get
        Set(ByVal value As Byte)
            _tunerFriendlyID = value
            Me.tunerInputComboBox.TunerFriendlyID = TunerFriendlyID
        End Set
    End Property

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.AutoScaleMode = Windows.Forms.AutoScaleMode.Inherit
        ' The designer-set Text becomes the caption the button draws itself.
        dropDownButton.TextToDraw = dropDownButton.Text
        dropDownButton.BackgroundImageLayout = ImageLayout.Stretch
        dropDownButton.BackgroundImageEnabled = My.Resources.button_with_arrow
        dropDownButton.SetButtonColors()
        Me.Cursor = Cursors.Hand

    End Sub

    ''' <summary>
    ''' SetButtonColors swaps between these two images according to Enabled.
    ''' </summary>
    Private Property BackgroundImageEnabled As Image = My.Resources.button_136x24
    Private Property BackgroundImageDisabled As Image = My.Resources.T1__enabled

    Protected Overrides Sub OnEnabledChanged(ByVal e As EventArgs)
        MyBase.OnEnabledChanged(e)

    End Sub

    Public Function Add(ByVal item As Object) As Integer
        Return Me.tunerInputComboBox.Items.Add(item)
    End Function

    ''' <summary>
    ''' valueMember must resolve to the TunerComboBoxItem, because the inner combo box casts
    ''' SelectedValue to that type on commit.
    ''' </summary>
    Public Sub AddRange(ByVal items As IList(Of ChannelToVideoInputMap), ByVal displayMember As String, ByVal valueMember As String)
        CV247Utility.Instance.AddRangeListControl(Me.tunerInputComboBox, items, displayMember, valueMember)
    End Sub

    Public Sub RemoveRange()
        CV247Utility.Instance.RemoveRangeListControl(Me.tunerInputComboBox)
    End Sub

    ''' <summary>
    ''' From another thread the call is queued with BeginInvoke and returns before the selection is
    ''' applied.
    ''' </summary>
    Public Sub SelectTunerInput(ByVal item As TunerComboBoxItem, ByVal submit As Boolean)
        If tunerInputComboBox.InvokeRequired Then
            tunerInputComboBox.BeginInvoke(New Action(Of TunerComboBoxItem, Boolean)(AddressOf SelectTunerInput), item, submit)
            Exit Sub
        End If

        ' The first item whose VideoInputObj equals the given item wins; with no match, the
        ' selection is left as it was.
        For Each itm As ChannelToVideoInputMap In tunerInputComboBox.Items
            If itm.VideoInputObj.Equals(item) Then
                tunerInputComboBox.SelectedValue = itm.VideoInputObj
                ' Setting the accepted index before submitting makes the commit treat this as a
                ' repeat pick, so a submit always shows the yes/no prompt and then passes False to
                ' SelectChannelIcon.
                tunerInputComboBox.LastAcceptedSelectedIndex = tunerInputComboBox.SelectedIndex
                If submit Then
                    tunerInputComboBox.RaiseEventSelectionChangeCommitted()
                    Exit Sub
                Else
                    Exit For
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Unlike SelectTunerInput, this waits for the UI thread through Invoke before returning.
    ''' </summary>
    Public Sub SetTunerActionDone(ByVal value As TunerInputStates)
        If Me.tunerInputComboBox.InvokeRequired Then
            tunerInputComboBox.Invoke(New Action(Of TunerInputStates)(AddressOf SetTunerActionDone), value)
        Else
            Me.tunerInputComboBox.TunerSwitchState = value

            ' force updating UI as soon as possible
            CV247Utility.Instance.UpdateComponentRefresh(Me.tunerInputComboBox)
            ' Clearing the accepted index during Switching or Scanning keeps the next commit of
            ' the same entry from counting as a repeat. A rejected commit then falls back to no
            ' selection.
            If value = TunerInputStates.Switching OrElse value = TunerInputStates.Scanning Then
                tunerInputComboBox.LastAcceptedSelectedIndex = -1
            End If
        End If
    End Sub

    Private Sub dropDownButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles dropDownButton.Click
        tunerInputComboBox.DroppedDown = Not tunerInputComboBox.DroppedDown
    End Sub

    ''' <summary>
    ''' Moving focus to the button keeps it looking selected after a commit.
    ''' </summary>
    Public Sub OnSelectionChangeCommitted(ByVal sender As Object, ByVal e As EventArgs) Handles tunerInputComboBox.SelectionChangeCommitted
        LnLog("OnSelectionChangeCommitted...")
        ' show the dropdown button selected as normal
        dropDownButton.Focus()
    End Sub

    Public Sub SetButtonColors()
        Me.ForeColor = If(Me.Enabled, CV247Utility.Instance.GetGUIForeColorEnabled(), CV247Utility.Instance.GetGUIForeColorDisabled())
        Me.BackgroundImage = If(Me.Enabled, BackgroundImageEnabled, BackgroundImageDisabled)
    End Sub

    Public Sub Log(ByVal msg As String)
        CaptureAndConvert.Utilities.Logger.Log(msg)
    End Sub

    Public Sub LnLog(ByVal msg As String)
        CaptureAndConvert.Utilities.Logger.LnLog(msg)
    End Sub

    Public Shadows Sub LogLn(ByVal msg As String)
        CaptureAndConvert.Utilities.Logger.LogLn(msg)
    End Sub

    Private Sub LogException(ByVal ex As Exception)
        If Not IsNothing(ex) Then CaptureAndConvert.Utilities.Logger.LnLog(ex.ToString)
    End Sub

    Private Sub tunerInputComboBox_DropDown(sender As Object, e As EventArgs) Handles tunerInputComboBox.DropDown
        Dim errorTitle As String = String.Empty
        Dim errorMsg As String = String.Empty

        ' The third argument is True here, whereas the inner combo box passes False. A refusal
        ' closes the list after the open finishes and keeps the wait cursor until a later open
        ' succeeds.
        If Not CDVRRecordControl.Instance(TunerFriendlyID).ContinueToTune(True, True, True, errorTitle, errorMsg) Then
            tunerInputComboBox.BeginInvoke(New Action(Of ComboBox)(AddressOf CancelDropDown), tunerInputComboBox)
            Me.UseWaitCursor = True
            RaiseEvent TunerComboBoxAccessDenied(Me, New MessageEventArgs(errorTitle))
        Else
            Me.UseWaitCursor = False
        End If
    End Sub

    ''' <summary>
    ''' Runs through BeginInvoke so the list closes only after the dropdown open has been processed.
    ''' </summary>
    Private Sub CancelDropDown(ByVal obj As ComboBox)
        obj.DroppedDown = False
        obj.Focus()
    End Sub
End Class
