' A detail dialog for one record; the caller assigns Record and Services before showing it. On
' Load it titles the window from the record and gives the record, plus a new child service
' container, to each direct child control that accepts them. It then asks each ContentPanel child
' to load its content. An exception from one child is swallowed so the remaining children are
' still processed.
Partial Friend Class VideoProcessDetailsForm
    Implements IWithServices, IWithRecord

#Region "IWithServices"
    Public Property Services As System.IServiceProvider Implements IWithServices.Services

    ''' <summary>
    ''' Delegates to the assigned provider and returns Nothing while none is set.
    ''' </summary>
    Protected Overloads Overrides Function GetService(ByVal service As Type) As Object Implements System.IServiceProvider.GetService
        Return If(Me.Services IsNot Nothing, Me.Services.GetService(service), Nothing)
    End Function

    Public Overloads Function GetServiceInType(Of T)() As T Implements IWithServices.GetServiceInType
        Dim result = CType(Nothing, T)
        If Me.Services IsNot Nothing Then
            result = Me.Services.GetService(GetType(T))
        End If
        Return result
    End Function
#End Region

#Region "IWithRecord"
    Public Property Record As ICvdbRecordWithChapter Implements IWithRecord.Record
#End Region

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        InitializeControls()
    End Sub

    Private Sub InitializeControls()
        picTitle.Image = My.Resources.ManagerBackgroundImages.Online_sync_manager_masthead
        Me.BackColor = UiCss.MainFormBackColor
    End Sub

    Private Sub VideoProcessDetailsForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Record must be assigned before the form is shown, because its Title is read here.
        Me.Text = Record.Title
        InitializeComponentData()
        ' Runs after the data handoff, so each panel already has its Record and Services when it
        ' loads.
        LoadChildControlContent()
    End Sub

    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub InitializeComponentData()
        '--- Initialize the data in each panel ---
        For Each ctrl As Control In Me.Controls
            Try
                If TypeOf (ctrl) Is IWithRecord Then
                    DirectCast(ctrl, IWithRecord).Record = Me.Record
                End If
                If TypeOf (ctrl) Is IWithServices Then
                    DirectCast(ctrl, IWithServices).Services = New System.ComponentModel.Design.ServiceContainer(Me.Services)
                End If
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Visits only the controls in Me.Controls, so panels nested inside other containers are not
    ''' loaded.
    ''' </summary>
    Private Sub LoadChildControlContent()
        '--- Load the content of each panel ---
        For Each ctrl As Control In Me.Controls
            Try
                If TypeOf (ctrl) Is ContentPanel Then
                    DirectCast(ctrl, ContentPanel).LoadContent()
                End If
            Catch ex As Exception
            End Try
        Next
    End Sub

End Class
