''' <summary>
''' A table row showing one video chapter's progress, built from six cells in a fixed order: status
''' image, number, title, progress, status text and indicator. Its properties read and write those
''' cells directly, so the hosting table's column order must match the order the constructor adds
''' them. Title and Status copy their text into the tooltip so long text can still be read. ID and
''' LogFilePath are plain values kept outside any cell.
''' </summary>
Friend Class VideoChapterProgressRow
    Inherits XPTable.Models.Row

    Private statusImageCell As XPTable.Models.Cell
    Private numberCell As XPTable.Models.Cell
    Private titleCell As XPTable.Models.Cell
    Private progressCell As XPTable.Models.Cell
    Private statusCell As XPTable.Models.Cell
    Private indicatorCell As XPTable.Models.Cell

    Public Property ID As Integer = 0

    Public Property Number As Integer
        Get
            ' Cell data starts as Nothing, so Number reads 0 until it is set; any non-integer
            ' value in Data fails the conversion.
            Return If(numberCell.Data Is Nothing, 0, CType(numberCell.Data, Integer))
        End Get
        Set(ByVal value As Integer)
            numberCell.Data = value
        End Set
    End Property

    Public Property Title As String
        Get
            Return titleCell.Text
        End Get
        Set(ByVal value As String)
            titleCell.Text = value
            titleCell.ToolTipText = value
        End Set
    End Property

    Public Property Progress As Integer
        Get
            ' Progress follows the same rule as Number: it reads 0 while the cell has no data.
            Return If(progressCell.Data Is Nothing, 0, CType(progressCell.Data, Integer))
        End Get
        Set(ByVal value As Integer)
            progressCell.Data = value
        End Set
    End Property

    Public Property Status As String
        Get
            Return statusCell.Text
        End Get
        Set(ByVal value As String)
            statusCell.Text = value
            statusCell.ToolTipText = value
        End Set
    End Property

    Public Property Indicator As Image
        Get
            Return indicatorCell.Image
        End Get
        Set(ByVal value As Image)
            indicatorCell.Image = value
        End Set
    End Property

    Public Property IndicatorDescription As String
        Get
            Return indicatorCell.ToolTipText
        End Get
        Set(ByVal value As String)
            indicatorCell.ToolTipText = value
        End Set
    End Property

    Public Property LogFilePath As String

    ''' <summary>
    ''' The order of the Cells.Add calls fixes which column each property maps to. The status image
    ''' cell is created here but has no property of its own.
    ''' </summary>
    Public Sub New()
        statusImageCell = New XPTable.Models.Cell()
        Cells.Add(statusImageCell)

        numberCell = New XPTable.Models.Cell()
        Cells.Add(numberCell)

        titleCell = New XPTable.Models.Cell()
        Cells.Add(titleCell)

        progressCell = New XPTable.Models.Cell()
        Cells.Add(progressCell)

        statusCell = New XPTable.Models.Cell()
        Cells.Add(statusCell)

        indicatorCell = New XPTable.Models.Cell()
        Cells.Add(indicatorCell)
    End Sub
End Class
