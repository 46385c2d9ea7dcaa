''' <summary>
''' A content panel for video sync settings that colours its title, description and legend labels,
''' and gives the All, Some and None legend entries their images from resources. The panelActivated
''' flag becomes True whenever the panel turns visible. It is cleared when the option panel switcher
''' reports a selection change while the panel is hidden. RegisterReceiver subscribes to the
''' switcher's SelectionChanged event after the base registration, and UnregisterReceiver removes
''' that handler before the base unregistration. Both look up the switcher through GetServiceInType
''' and skip the subscription step when it is not found.
''' </summary>
Friend Class VideoSyncSettingPanelInSingleTree
    Inherits ElvaRia.Upload.Manager.ContentPanel

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        Me.lblTitle.ForeColor = UiCss.TitleFontColor
        Me.lblDescription.ForeColor = UiCss.NormalTextFontColor
        Dim legnedFontClr As Color = Color.Black

        lblLegendTitle.ForeColor = legnedFontClr
        lblLegendAll.ForeColor = legnedFontClr
        lblLegendSome.ForeColor = legnedFontClr
        lblLegendNone.ForeColor = legnedFontClr

        lblLegendAll.LegendPicture = My.Resources.FileUploadStatusLegendImages.all
        lblLegendSome.LegendPicture = My.Resources.FileUploadStatusLegendImages.some
        lblLegendNone.LegendPicture = My.Resources.FileUploadStatusLegendImages.none
    End Sub

    Private panelActivated As Boolean
    Private Sub VideoSyncSettingPanelInSingleTree_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        If Me.Visible Then panelActivated = True
    End Sub

    Protected Overrides Sub RegisterReceiver()
        MyBase.RegisterReceiver()
        Dim optionPanelSwitcher As IOptionPanelSwither = Me.GetServiceInType(Of IOptionPanelSwither)()

        If optionPanelSwitcher IsNot Nothing Then
            AddHandler optionPanelSwitcher.SelectionChanged, AddressOf OptionPanelSwitcher_SelectionChanged
        End If
    End Sub

    Protected Overrides Sub UnregisterReceiver()
        Dim optionPanelSwitcher As IOptionPanelSwither = Me.GetServiceInType(Of IOptionPanelSwither)()

        If optionPanelSwitcher IsNot Nothing Then
            RemoveHandler optionPanelSwitcher.SelectionChanged, AddressOf OptionPanelSwitcher_SelectionChanged
        End If

        MyBase.UnregisterReceiver()
    End Sub

    Private Sub StartSummaryQuery()
        Dim statusService As Controller.CvContentSyncStatusController = Me.GetServiceInType(Of Controller.CvContentSyncStatusController)()

        If statusService IsNot Nothing Then
            Dim isRunning As Boolean = statusService.Running
        End If
    End Sub
    Private Sub OptionPanelSwitcher_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        If panelActivated AndAlso Not Me.Visible Then
            panelActivated = False
        End If
    End Sub

End Class
