' Pairs an integer key with a Double rank; both are stored as given, with no validation, and read
' zero until set.
Imports ElvaRia.Data.Local.Grouping
''' <summary>
''' One record's summed score. Key is the record ID.
''' </summary>
Public Class CvRecordAccessCountInfo
    Implements IObjectWithKey(Of Integer)

    Private _RecordId As Integer
    ''' <summary>
    ''' Key reads and writes _RecordId directly, so the interface key is the record ID.
    ''' </summary>
    Public Property Key() As Integer Implements IObjectWithKey(Of Integer).Key
        Get
            Return _RecordId
        End Get
        Set(value As Integer)
            _RecordId = value
        End Set
    End Property

    Private _Rank As Double
    Public Property Rank() As Double
        Get
            Return _Rank
        End Get
        Set(value As Double)
            _Rank = value
        End Set
    End Property

End Class
