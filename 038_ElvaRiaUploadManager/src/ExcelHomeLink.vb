''' <summary>
''' Typed data set of the Excel export template: one sheet of home video links (Title, Time, Year,
''' Category, Simple Link, Html Link), read and written through the Jet Excel provider.
''' </summary>
Partial Friend Class ExcelHomeLink
    Inherits DataSet

    Private ReadOnly table As _ElvariaHomeVideoLinks_DataTable

    Public Sub New()
        Me.DataSetName = "ExcelHomeLink"
        table = New _ElvariaHomeVideoLinks_DataTable()
        Me.Tables.Add(table)
    End Sub

    Public ReadOnly Property _ElvariaHomeVideoLinks_ As _ElvariaHomeVideoLinks_DataTable
        Get
            Return table
        End Get
    End Property

    Friend Class _ElvariaHomeVideoLinks_DataTable
        Inherits DataTable

        Public Sub New()
            MyBase.New("ElvariaHomeVideoLinks$")
            For Each columnName In {"Title", "Time", "Year", "Category", "Simple Link", "Html Link"}
                Me.Columns.Add(columnName, GetType(String))
            Next
        End Sub

        Public Function New_ElvariaHomeVideoLinks_Row() As _ElvariaHomeVideoLinks_Row
            Return CType(Me.NewRow(), _ElvariaHomeVideoLinks_Row)
        End Function

        Public Sub Add_ElvariaHomeVideoLinks_Row(ByVal row As _ElvariaHomeVideoLinks_Row)
            Me.Rows.Add(row)
        End Sub

        Protected Overrides Function GetRowType() As Type
            Return GetType(_ElvariaHomeVideoLinks_Row)
        End Function

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New _ElvariaHomeVideoLinks_Row(builder)
        End Function
    End Class

    Friend Class _ElvariaHomeVideoLinks_Row
        Inherits DataRow

        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub

        Public Property Title As String
            Get
                Return CStr(If(IsNull("Title"), Nothing, Me("Title")))
            End Get
            Set(value As String)
                Me("Title") = value
            End Set
        End Property

        Public Property Time As String
            Get
                Return CStr(If(IsNull("Time"), Nothing, Me("Time")))
            End Get
            Set(value As String)
                Me("Time") = value
            End Set
        End Property

        Public Property Year As String
            Get
                Return CStr(If(IsNull("Year"), Nothing, Me("Year")))
            End Get
            Set(value As String)
                Me("Year") = value
            End Set
        End Property

        Public Property Category As String
            Get
                Return CStr(If(IsNull("Category"), Nothing, Me("Category")))
            End Get
            Set(value As String)
                Me("Category") = value
            End Set
        End Property

        Public Property Simple_Link As String
            Get
                Return CStr(If(IsNull("Simple Link"), Nothing, Me("Simple Link")))
            End Get
            Set(value As String)
                Me("Simple Link") = value
            End Set
        End Property

        Public Property Html_Link As String
            Get
                Return CStr(If(IsNull("Html Link"), Nothing, Me("Html Link")))
            End Get
            Set(value As String)
                Me("Html Link") = value
            End Set
        End Property
    End Class
End Class
