' Dialog for choosing which tuner devices are enabled. The constructor builds one check box and
' one status icon per device, checks each box unless its ID is in the semicolon-separated disabled
' list from configuration, and resizes the group box, buttons and form to fit. Every toggle
' refreshes all icons. It enables OK only when the number of checked tuners is within the
' configured maximum and the resulting disabled string differs from the one loaded. OK asks for
' confirmation, writes the new string to configuration and closes with DialogResult.OK.
Imports System.Text
Imports System.Collections.Generic
Imports OBLETRA.Utility
Imports ElvaRia.Components.Configuration

Partial Public Class DevicesSettingsForm
    Inherits Form
    ''' <summary>
    ''' Check boxes in device order; index i must match the picture box at index i, which the icon
    ''' refresh relies on.
    ''' </summary>
    Private _TunerCheckBoxList As IList(Of CheckBox)
    Private _TunerCheckBoxImageList As IList(Of PictureBox)
    Private Property TunerCheckBoxList() As IList(Of CheckBox)
        Get
            Return _TunerCheckBoxList
        End Get
        Set(ByVal value As IList(Of CheckBox))
            _TunerCheckBoxList = value
        End Set
    End Property

    Private Property TunerCheckBoxImageList() As IList(Of PictureBox)
        Get
            Return _TunerCheckBoxImageList
        End Get
        Set(ByVal value As IList(Of PictureBox))
            _TunerCheckBoxImageList = value
        End Set
    End Property

    ''' <summary>
    ''' Disabled-tuner string as read at load time, compared with the current selection to detect a
    ''' change.
    ''' </summary>
    Private _oldDisabledString As String

    Public Sub New(ByVal devices As IList(Of OBLETRA.XmlDVRTunerAction))

        Me.InitializeComponent()
        Me.TunerCheckBoxList = New List(Of CheckBox)(devices.Count)
        Me.TunerCheckBoxImageList = New List(Of PictureBox)(devices.Count)
        ' Any format placeholder in the designer caption is filled with the maximum tuner count.
        Me.tunersGroupBox.Text = String.Format(Me.tunersGroupBox.Text, CConfig.DVR.MaxTunersCount)
        Me.InitializeDevices(devices)
    End Sub

    Private Sub InitializeDevices(ByVal devices As IList(Of OBLETRA.XmlDVRTunerAction))

        Me._oldDisabledString = CConfig.DVR.DisabledTuners
        ' Entries are later matched against device IDs by exact, case-sensitive string equality.
        Dim disabledTuners As String() = Me._oldDisabledString.Split(";"c)
        For index As Integer = 0 To devices.Count - 1
            If index >= devices.Count Then
                Exit For
            End If
            Dim aCheckBox As New CheckBox
            aCheckBox.FlatStyle = FlatStyle.System
            aCheckBox.Size = New Size(180, 20)
            ' Rows are spaced by the box height plus 10 pixels: with height 20, rows 0, 1 and 2
            ' sit at y = 25, 55 and 85.
            aCheckBox.Location = New Point(22, 25 + (index * (aCheckBox.Size.Height + 10)))
            aCheckBox.Name = "CheckBox" & (index + 1).ToString
            aCheckBox.TabIndex = index
            aCheckBox.Text = DevicesSettingsForm.GetDeviceDisplayName(devices(index))
            Me.tunersGroupBox.Controls.Add(aCheckBox)

            Dim deviceID As String = DevicesSettingsForm.GetDeviceUniqueID(devices(index))

            ' Checked means enabled, so a box is checked unless its ID appears in the disabled
            ' list.
            aCheckBox.Checked = (Array.IndexOf(disabledTuners, deviceID) < 0)
            aCheckBox.Tag = deviceID
            AddHandler aCheckBox.CheckedChanged, AddressOf Me.CheckBoxCheckedChanged
            _TunerCheckBoxList.Add(aCheckBox)

            Dim imageBox As New PictureBox
            imageBox.Name = "PictureBox" & (index + 1).ToString
            imageBox.Size = New Size(20, 20)
            imageBox.TabStop = False
            ' Icon sits 8 pixels right of the 180-pixel check box, at x = 210, on the same row.
            imageBox.Location = New Point(aCheckBox.Location.X + aCheckBox.Width + 8, 25 + (index * (aCheckBox.Size.Height + 10)))
            ' Icon number is the 1-based row; GetTunerIcon has images only for 1 to 6.
            imageBox.Image = GetTunerIcon(CByte(index + 1), aCheckBox.Checked)
            Me.tunersGroupBox.Controls.Add(imageBox)
            Me._TunerCheckBoxImageList.Add(imageBox)

        Next

        ' With at least one device, the group box ends 14 pixels below the last check box, and the
        ' buttons and client area follow 10 pixels lower; with three devices the last box is at y
        ' = 85 with height 20, giving a group height of 119.
        If devices.Count > 0 Then
            Me.tunersGroupBox.Height = _TunerCheckBoxList(devices.Count - 1).Location.Y + _
                                  _TunerCheckBoxList(devices.Count - 1).Height + 14
            Me.OKBtn.Location = New Point(Me.OKBtn.Location.X, Me.tunersGroupBox.Location.Y + _
                                          Me.tunersGroupBox.Height + 10)
            Me.cancelBtn.Location = New Point(Me.cancelBtn.Location.X, Me.tunersGroupBox.Location.Y + _
                                              Me.tunersGroupBox.Height + 10)

            ClientSize = New Size(ClientSize.Width, Me.OKBtn.Location.Y + Me.OKBtn.Height + 10)
        End If

    End Sub

    ''' <summary>
    ''' Parses TunerDisplayName as a CV_TUNER member name, which throws if no member has that name,
    ''' and prefixes two spaces to the display text that DirectShowUtils returns.
    ''' </summary>
    Public Shared Function GetDeviceDisplayName(ByVal device As OBLETRA.XmlDVRTunerAction) As String
        Return "  " & CaptureAndConvert.Utilities.DirectShowUtils.Instance().GetTunerDisplayName(CType([Enum].Parse(GetType(CaptureAndConvert.CV_TUNER), device.TunerDisplayName), CaptureAndConvert.CV_TUNER))
    End Function

    ''' <summary>
    ''' Joins display name and friendly ID with an underscore; name N and friendly ID 2 give N_2.
    ''' This is the form stored in the disabled list.
    ''' </summary>
    Public Shared Function GetDeviceUniqueID(ByVal device As OBLETRA.XmlDVRTunerAction) As String
        Return device.TunerDisplayName & "_" & device.TunerFriendlyID.ToString()
    End Function

    ''' <summary>
    ''' Every tuner check box shares this handler; it recounts checked boxes and sets each icon from
    ''' the box at the same index.
    ''' </summary>
    Private Sub CheckBoxCheckedChanged(ByVal sender As Object, ByVal e As EventArgs)

        Dim totalEnabledTuners As Integer = 0
        For Each chk As CheckBox In Me.TunerCheckBoxList
            If chk.Checked Then
                totalEnabledTuners = totalEnabledTuners + 1
            End If
        Next

        For Index As Integer = 0 To Me.TunerCheckBoxImageList.Count - 1
            Me.TunerCheckBoxImageList(Index).Image = GetTunerIcon(CByte(Index + 1), Me.TunerCheckBoxList(Index).Checked)
            Me.TunerCheckBoxImageList(Index).Refresh()
        Next

        ' With a maximum of 2, checking a third box disables OK. The strings are compared as text,
        ' so a stored list naming the same IDs in a different order counts as a change.
        Me.OKBtn.Enabled = (totalEnabledTuners <= CConfig.DVR.MaxTunersCount) AndAlso Not Object.Equals(Me.GetDisabledString(), Me._oldDisabledString)

    End Sub

    ''' <summary>
    ''' Joins the Tag IDs in list order with ';' and no trailing separator, for example A;B.
    ''' </summary>
    Private Function GetDisabledString() As String

        Dim disabledStr As StringBuilder = New StringBuilder

        For Each chk As CheckBox In TunerCheckBoxList
            'if visible, i.e. if device is compatible to the recording method that is selected
            'and if checkbox is not checked (i.e enabled)
            If chk.Visible AndAlso (Not chk.Checked) Then
                If disabledStr.Length > 0 Then
                    disabledStr.Append(";")
                End If
                disabledStr.Append(chk.Tag)
            End If
        Next

        Return disabledStr.ToString()

    End Function

    ''' <summary>
    ''' Answering No leaves the dialog open and configuration unchanged.
    ''' </summary>
    Private Sub OKBtn_Click(ByVal sender As Object, _
                            ByVal e As EventArgs) Handles OKBtn.Click

        Dim answer As MsgBoxResult = MsgBox("The ElvaRia Digital Video Recorder will now restart. Do you want to " & _
                                            "continue to change Tuner Settings?", _
                                            MsgBoxStyle.YesNo Or MsgBoxStyle.Information, _
                                            "ElvaRia Digital Video Recorder")

        If answer = MsgBoxResult.No Then
            Exit Sub
        End If

        ' Configuration is written only after the user confirms.
        CConfig.DVR.DisabledTuners = Me.GetDisabledString()

        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' Maps a 1-based tuner number to its enabled or default image; numbers outside 1 to 6 return
    ''' Nothing.
    ''' </summary>
    Private Function GetTunerIcon(ByVal tunerFriendlyID As Byte, ByVal enabled As Boolean) As Image
        Select Case tunerFriendlyID
            Case 1
                Return If(enabled, My.Resources.T1__enabled, My.Resources.T1__default)
            Case 2
                Return If(enabled, My.Resources.T2__enabled, My.Resources.T2__default)
            Case 3
                Return If(enabled, My.Resources.T3__enabled, My.Resources.T3__default)
            Case 4
                Return If(enabled, My.Resources.T4__enabled, My.Resources.T4__default)
            Case 5
                Return If(enabled, My.Resources.T5__enabled, My.Resources.T5__default)
            Case 6
                Return If(enabled, My.Resources.T6__enabled, My.Resources.T6__default)
        End Select

        Return Nothing
    End Function
End Class
