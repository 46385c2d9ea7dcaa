' Typed DataSet of the subtitle cues (the project's designer-generated CvSubtitleSet was missing).
Imports System.Data

<Serializable()>
Partial Friend Class CvSubtitleSet
    Inherits DataSet

    Private tableCvSubtitleItem As CvSubtitleItemDataTable

    Friend Sub New()
        MyBase.New()
        Me.DataSetName = "CvSubtitleSet"
        Me.tableCvSubtitleItem = New CvSubtitleItemDataTable()
        Me.Tables.Add(Me.tableCvSubtitleItem)
    End Sub

    Friend ReadOnly Property CvSubtitleItem() As CvSubtitleItemDataTable
        Get
            Return Me.tableCvSubtitleItem
        End Get
    End Property

    Friend Class CvSubtitleItemDataTable
        Inherits DataTable

        Friend Sub New()
            MyBase.New("CvSubtitleItem")
            Me.Columns.Add("StartTime", GetType(Long))
            Me.Columns.Add("EndTime", GetType(Long))
            Me.Columns.Add("StartTimeString", GetType(String)).DefaultValue = String.Empty
            Me.Columns.Add("EndTimeString", GetType(String)).DefaultValue = String.Empty
            Me.Columns.Add("Content", GetType(String)).DefaultValue = String.Empty
            Me.Columns.Add("ItemState", GetType(String)).DefaultValue = String.Empty
        End Sub

        Friend ReadOnly Property StartTimeStringColumn() As DataColumn
            Get
                Return Me.Columns("StartTimeString")
            End Get
        End Property

        Friend ReadOnly Property EndTimeStringColumn() As DataColumn
            Get
                Return Me.Columns("EndTimeString")
            End Get
        End Property

        Friend Function NewCvSubtitleItemRow() As CvSubtitleItemRow
            Return CType(Me.NewRow(), CvSubtitleItemRow)
        End Function

        Friend Sub AddCvSubtitleItemRow(row As CvSubtitleItemRow)
            Me.Rows.Add(row)
        End Sub

        Protected Overrides Function NewRowFromBuilder(builder As DataRowBuilder) As DataRow
            Return New CvSubtitleItemRow(builder)
        End Function

        Protected Overrides Function GetRowType() As Type
            Return GetType(CvSubtitleItemRow)
        End Function

        Protected Overrides Function CreateInstance() As DataTable
            Return New CvSubtitleItemDataTable()
        End Function
    End Class

    Friend Class CvSubtitleItemRow
        Inherits DataRow

        Friend Sub New(rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub

        ' Setting the ticks also sets the time text the grid shows.
        Friend Property StartTime() As Long
            Get
                Return CLng(Me("StartTime"))
            End Get
            Set(value As Long)
                Me("StartTime") = value
                Me("StartTimeString") = CvConverter.ConvertToTimeString(New TimeSpan(value))
            End Set
        End Property

        Friend Property EndTime() As Long
            Get
                Return CLng(Me("EndTime"))
            End Get
            Set(value As Long)
                Me("EndTime") = value
                Me("EndTimeString") = CvConverter.ConvertToTimeString(New TimeSpan(value))
            End Set
        End Property

        Friend Property StartTimeString() As String
            Get
                Return CStr(Me("StartTimeString"))
            End Get
            Set(value As String)
                Me("StartTimeString") = value
            End Set
        End Property

        Friend Property EndTimeString() As String
            Get
                Return CStr(Me("EndTimeString"))
            End Get
            Set(value As String)
                Me("EndTimeString") = value
            End Set
        End Property

        Friend Property Content() As String
            Get
                Return CStr(Me("Content"))
            End Get
            Set(value As String)
                Me("Content") = value
            End Set
        End Property

        Friend Property ItemState() As String
            Get
                Return CStr(Me("ItemState"))
            End Get
            Set(value As String)
                Me("ItemState") = value
            End Set
        End Property
    End Class
End Class
