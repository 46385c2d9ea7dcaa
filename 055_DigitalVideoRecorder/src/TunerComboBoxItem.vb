Imports CaptureAndConvert
Imports CaptureAndConvert.Graphs
Imports CaptureAndConvert.Utilities
Imports ElvaRia.Components.Configuration

''' <summary>
''' One entry of a tuner's input list: the composite input or a DVB-T service, with its channel icon.
''' Icons are My.Resources images named "&lt;country&gt;_&lt;LCN&gt;__nogradient" (list) and "...__switch"
''' (shown over the preview while switching); a channel with no image gets the placeholder.
''' </summary>
Public Class TunerComboBoxItem
    Public Const IconHeight As Integer = 36
    Private Const LIST_SUFFIX As String = "__nogradient"
    Private Const SWITCH_SUFFIX As String = "__switch"

    Private _tunerFriendlyID As Integer
    Private _input As ICVTunerInput
    Private _switchPanel As TransparantPanel

    Public Property ChannelIcon As Image
    Public Property ChannelIconResource As String

    ''' <summary>input is a DvbService or the composite input; Nothing stands for the external (composite) input.</summary>
    Public Sub New(ByVal tunerFriendlyID As Integer, ByVal input As Object)
        _tunerFriendlyID = tunerFriendlyID
        _input = input
        ChannelIconResource = If(IsExternalInput, "Composite", GetChannelIconPrefix()) & LIST_SUFFIX
        If GetImage(ChannelIconResource) Is Nothing Then ChannelIconResource = GetPlaceHolderIconResource()
    End Sub

    Public ReadOnly Property vi As TunerInput
        Get
            Return If(TypeOf _input Is DvbService, TunerInput.VideoInputDVBT, TunerInput.VideoInputComposite)
        End Get
    End Property

    Public ReadOnly Property IsExternalInput As Boolean
        Get
            Return vi = TunerInput.VideoInputComposite
        End Get
    End Property

    Public ReadOnly Property TunerInputDVBService As DvbService
        Get
            Return TryCast(_input, DvbService)
        End Get
    End Property

    Public ReadOnly Property Text As String
        Get
            Return If(IsExternalInput, DirectShowUtils.Instance.GetTunerInputNameComposite(), _input.ChannelName)
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return Text
    End Function

    Private Function GetChannelIconPrefix() As String
        Dim country As Integer = CConfig.DVR.CountryCode
        Dim prefix As String = "Placeholder"
        If DirectShowUtils.Instance.IsCountryCode_GBR(country) Then
            prefix = "UK"
        ElseIf DirectShowUtils.Instance.IsCountryCode_AUS(country) Then
            prefix = "AU"
        ElseIf DirectShowUtils.Instance.IsCountryCode_NZL(country) Then
            prefix = "NZ"
        End If
        Return If(prefix = "Placeholder", prefix, prefix & "_" & TunerInputDVBService.LCN)
    End Function

    ''' <summary>Loads the list icon of the entry at index of the owner's input list.</summary>
    Public Sub LoadChannelIcon(ByVal index As Integer, ByVal owner As Control)
        ChannelIcon = GetIcon_ListView()
    End Sub

    ''' <summary>Shows the switch icon in the list when the user picked the entry, the list icon otherwise.</summary>
    Public Sub SelectChannelIcon(ByVal byUser As Boolean)
        ChannelIcon = If(byUser, GetIcon_ChannelSwitch(), GetIcon_ListView())
    End Sub

    Public Function GetIcon_ListView() As Image
        Return GetImage(ChannelIconResource)
    End Function

    Public Function GetIcon_ListView_ExternalFile() As Image
        Return GetImage("Composite" & LIST_SUFFIX)
    End Function

    Public Function GetIcon_ChannelSwitch() As Image
        Dim icon As Image = GetImage(ChannelIconResource.Replace(LIST_SUFFIX, SWITCH_SUFFIX))
        Return If(icon, GetImage("Placeholder" & SWITCH_SUFFIX))
    End Function

    Public Sub LoadChannelSwitchControl(ByVal panel As Control, ByVal switchPanel As TransparantPanel)
        RemoveChannelSwitchControl(panel)
        _switchPanel = switchPanel
        panel.Controls.Add(switchPanel)
        switchPanel.BringToFront()
    End Sub

    Public Sub RemoveChannelSwitchControl(ByVal panel As Control)
        If Not IsNothing(_switchPanel) AndAlso panel.Controls.Contains(_switchPanel) Then
            panel.Controls.Remove(_switchPanel)
            _switchPanel.Dispose()
        End If
        _switchPanel = Nothing
    End Sub

    Public Shared Function GetIconResourceError() As String
        Return "Error" & LIST_SUFFIX
    End Function

    Public Shared Function GetIconResourceInformation() As String
        Return "Information" & LIST_SUFFIX
    End Function

    Public Shared Function GetIconResourcePlain() As String
        Return "Plain" & LIST_SUFFIX
    End Function

    Public Shared Function GetIconError() As Image
        Return GetImage(GetIconResourceError())
    End Function

    Public Shared Function GetIconInformation() As Image
        Return GetImage(GetIconResourceInformation())
    End Function

    Public Shared Function GetIconPlain() As Image
        Return GetImage(GetIconResourcePlain())
    End Function

    Public Shared Function GetPlaceHolderIconResource() As String
        Return "Placeholder" & LIST_SUFFIX
    End Function

    Public Shared Function GetPlaceHolderIcon() As Image
        Return GetImage(GetPlaceHolderIconResource())
    End Function

    ''' <summary>iconResource is the stored prefix of a channel icon (e.g. "UK_1"); empty gives the placeholder.</summary>
    Public Shared Function GetOptimiseQueuIconResource(ByVal iconResource As String) As String
        If String.IsNullOrEmpty(iconResource) OrElse GetImage(iconResource & LIST_SUFFIX) Is Nothing Then Return GetPlaceHolderIconResource()
        Return iconResource & LIST_SUFFIX
    End Function

    Public Shared Function GetOptimiseQueueIcon(ByVal iconResource As String) As Image
        Return GetImage(GetOptimiseQueuIconResource(iconResource))
    End Function

    Private Shared Function GetImage(ByVal resourceName As String) As Image
        Return TryCast(My.Resources.ResourceManager.GetObject(resourceName), Image)
    End Function
End Class
