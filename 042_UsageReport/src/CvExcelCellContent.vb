''' <summary>
''' Pairs a column number with a text value; SaveStatistiscInfo turns ColumnNumber into a column
''' name such as F3 and sends Content as a query parameter.
''' </summary>
Friend Class CvExcelCellContent
    Private _ColumnNumber As Integer
    Public Property ColumnNumber() As Integer
        Get
            Return Me._ColumnNumber
        End Get
        Set(ByVal value As Integer)
            Me._ColumnNumber = value
        End Set
    End Property

    Private _Content As String
    Public Property Content() As String
        Get
            Return Me._Content
        End Get
        Set(ByVal value As String)
            Me._Content = value
        End Set
    End Property

End Class
