''' <summary>
''' Pairs a video input display name with its tuner combo box item.
''' </summary>
Public Class ChannelToVideoInputMap

    Private _VideoInputNameDisplay As String
    ' image capture rule will used the display name as default, for direct show the display name will be same as character Name
    Public Property VideoInputNameDisplay() As String
        Get
            Return _VideoInputNameDisplay
        End Get
        Set(ByVal value As String)
            _VideoInputNameDisplay = value
        End Set
    End Property
    ' Direct show Object in Channel Lineup List, DirectShow, do not have image capture rule page
    Private _VideoInputObj As TunerComboBoxItem
    Public Property VideoInputObj() As TunerComboBoxItem
        Get
            Return _VideoInputObj
        End Get
        Set(ByVal value As TunerComboBoxItem)
            _VideoInputObj = value
        End Set
    End Property
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Both values are stored as given with no checks, so either may be Nothing.
    ''' </summary>
    Public Sub New(ByVal vind As String, ByVal ch As TunerComboBoxItem)
        VideoInputNameDisplay = vind
        VideoInputObj = ch
    End Sub
End Class
