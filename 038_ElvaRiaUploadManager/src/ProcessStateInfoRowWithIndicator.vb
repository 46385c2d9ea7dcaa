' Extends a process-state table row with one extra cell that holds the row's error indicator
' image. Both constructors append the cell after whatever cells the base row already has and start
' the state at Normal. The cell therefore starts with no image, which matches that state.
Imports XPTable.Models
Imports ElvaRiaPackageUtil
Friend Class ProcessStateInfoRowWithIndicator
    Inherits ProcessStateInfoRow
    Public Const INDICATOR_INDEX As Integer = 5

#Region " Indicator State "
    Public Property LogFilePath As String

    Private indicatorCell As Cell
    Private indicatorState As ProcessStateInfoRowIndictor
    Public Property Indicator() As ProcessStateInfoRowIndictor
        Get
            Return Me.indicatorState
        End Get
        Set(ByVal value As ProcessStateInfoRowIndictor)
            ' Only a real state change touches the cell: ErrorOccurred sets the warning image, and
            ' any other value clears it.
            If value <> Me.indicatorState Then
                If value = ProcessStateInfoRowIndictor.ErrorOccurred Then
                    Me.indicatorCell.Image = My.Resources.ManagerBackgroundImages.Task_Inspector_Warning
                Else
                    Me.indicatorCell.Image = Nothing
                End If
                Me.indicatorState = value
            End If
        End Set
    End Property
#End Region
    Public Sub New()
        Me.InitializeParameters()
    End Sub

    Public Sub New(ByVal record As ICvdbRecord)
        MyBase.New(record)
        Me.InitializeParameters()
    End Sub

    Private Sub InitializeParameters()
        Me.indicatorState = ProcessStateInfoRowIndictor.Normal
        Me.indicatorCell = New Cell()
        Me.Cells.Add(Me.indicatorCell)
        Me.LogFilePath = Nothing
    End Sub


End Class
