' Shows queued incompatible data in one of two alternative panels, a list and a tree, with a combo
' box choosing which is in front. The constructor fills the combo and selects the first entry.
' Load then fetches the data once, hands the same holder to both panels, gives service-aware child
' controls a container chained to this form's services, and asks each content panel to load. A
' failure in one child is swallowed so the others still run.
Imports ElvaRia.CvControls
Imports ElvaRia.Data.Local

Class QueuedNotCompatibleRecordDetailsForm
    Implements IWithServices

    Private libInfo As ILibraryInfo
    Private incompatibleDataMgr As CvIncompatibleDataManager

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        libInfo = CvState.LibraryInfo
        incompatibleDataMgr = New CvIncompatibleDataManager()

        ' Add any initialization after the InitializeComponent() call.
        InitializeViewOptions()
        ' Changing the index from -1 raises SelectedIndexChanged, so the list panel comes to the
        ' front and RefreshList runs here, before Load has given the panels any data.
        cmbViewSelection.SelectedIndex = 0

    End Sub

    Private Sub InitializeViewOptions()
        ' DisplayText is the property of ContentPanelSelectionItem that the combo shows for each
        ' item.
        Me.cmbViewSelection.DisplayMember = "DisplayText"
        Me.cmbViewSelection.ValueMember = "Panel"

        Dim SelectionItem As ContentPanelSelectionItem
        SelectionItem = Nothing

        SelectionItem = New ContentPanelSelectionItem With {
         .DisplayText = " list view",
        .Panel = pnlLibraryList,
        .RefreshDelegate = AddressOf Me.pnlLibraryList.RefreshList}
        Me.cmbViewSelection.Items.Add(SelectionItem)

        SelectionItem = New ContentPanelSelectionItem With {
                .DisplayText = " tree view",
                .Panel = Me.pnlLibraryTree,
                .RefreshDelegate = AddressOf Me.pnlLibraryTree.RefreshTree
                }
        Me.cmbViewSelection.Items.Add(SelectionItem)
    End Sub

    ''' <summary>
    ''' Both panels get the same instance of this holder; LastSelectedContent is never set by this
    ''' form.
    ''' </summary>
    Public Class ContentPanelData
        Public Property IncompatibleData() As CvIncompatibleData
        Public Property LastSelectedContent As Object
    End Class

    Private Sub QueuedNotCompatibleRecordDetailsForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim data As New ContentPanelData With {
            .IncompatibleData = incompatibleDataMgr.GetInCompatibleData
            }

        Me.pnlLibraryList.SetData(data)
        Me.pnlLibraryTree.SetData(data)

        ' Services must be set before Load, because each child's container takes the current value
        ' as its parent.
        Me.InitializeComponentData()
        Me.LoadChildControlContent()

    End Sub

    Private Sub LoadChildControlContent()
        ' Only direct children of the form are visited; panels nested inside other containers are
        ' skipped.
        For Each child As Control In Me.Controls
            Try
                If TypeOf (child) Is ContentPanel Then

                    CType(child, ContentPanel).LoadContent()

                End If
            Catch ex As Exception
                'ignore
            End Try
        Next
    End Sub

    Private Class ContentPanelSelectionItem
        Public Property DisplayText As String
        Public Property Panel As ContentPanel
        Public Property RefreshDelegate As Action
    End Class

    Private Sub cmbViewSelection_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbViewSelection.SelectedIndexChanged
        Try

            ' SelectedItem is an Object, converted implicitly here; a foreign item type would
            ' throw and be ignored.
            Dim selectedItem As ContentPanelSelectionItem = Me.cmbViewSelection.SelectedItem

            If selectedItem IsNot Nothing AndAlso selectedItem.Panel IsNot Nothing Then

                selectedItem.Panel.BringToFront()

                If selectedItem.RefreshDelegate IsNot Nothing Then selectedItem.RefreshDelegate.Invoke()

            End If

        Catch ex As Exception
            'ignore
        End Try
    End Sub


    Private Sub InitializeComponentData()
        For Each child As Control In Me.Controls
            Try
                If TypeOf (child) Is IWithServices Then

                    CType(child, IWithServices).Services = New System.ComponentModel.Design.ServiceContainer(Me.Services)

                End If
            Catch ex As Exception
                'ignore
            End Try
        Next
    End Sub


    Private _Services As System.IServiceProvider
    Public Function GetServiceInType(Of T)() As T Implements IWithServices.GetServiceInType
        ' The result is the default of T when no provider is set.
        GetServiceInType = Nothing
        If Services IsNot Nothing Then Return CType(Services.GetService(GetType(T)), T)
    End Function

    Public Property Services() As System.IServiceProvider Implements IWithServices.Services
        Get
            Return _Services
        End Get
        Set(ByVal value As System.IServiceProvider)
            _Services = value
        End Set
    End Property

    ''' <summary>
    ''' Requests made through the form's own GetService go to the injected provider rather than the
    ''' component site.
    ''' </summary>
    Protected Overrides Function GetService(ByVal service As Type) As Object Implements System.IServiceProvider.GetService
        Return If(Services IsNot Nothing, Services.GetService(service), Nothing)
    End Function
End Class
