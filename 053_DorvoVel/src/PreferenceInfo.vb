' Typed DataSet of the preference tree (the project's designer-generated PreferenceInfo was missing).
Imports System.Data

Partial Friend Class PreferenceInfo
    Inherits DataSet

    Private tablePreferenceOption As PreferenceOptionDataTable

    Friend Sub New()
        MyBase.New()
        Me.DataSetName = "PreferenceInfo"
        Me.tablePreferenceOption = New PreferenceOptionDataTable()
        Me.Tables.Add(Me.tablePreferenceOption)
    End Sub

    Friend ReadOnly Property PreferenceOption() As PreferenceOptionDataTable
        Get
            Return Me.tablePreferenceOption
        End Get
    End Property

    Friend Class PreferenceOptionDataTable
        Inherits DataTable

        Friend Sub New()
            MyBase.New("PreferenceOption")
            Me.Columns.Add("ID", GetType(String))
            Me.Columns.Add("ParentID", GetType(String))
            Me.Columns.Add("Name", GetType(String))
            Me.Columns.Add("Description", GetType(String))
        End Sub

        Protected Overrides Function NewRowFromBuilder(builder As DataRowBuilder) As DataRow
            Return New PreferenceOptionRow(builder)
        End Function

        Protected Overrides Function GetRowType() As Type
            Return GetType(PreferenceOptionRow)
        End Function

        Protected Overrides Function CreateInstance() As DataTable
            Return New PreferenceOptionDataTable()
        End Function
    End Class

    Friend Class PreferenceOptionRow
        Inherits DataRow

        Friend Sub New(rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub

        Friend ReadOnly Property ID() As String
            Get
                Return CStr(Me("ID"))
            End Get
        End Property

        Friend ReadOnly Property Name() As String
            Get
                Return If(IsDBNull(Me("Name")), String.Empty, CStr(Me("Name")))
            End Get
        End Property

        Friend ReadOnly Property Description() As String
            Get
                Return If(IsDBNull(Me("Description")), String.Empty, CStr(Me("Description")))
            End Get
        End Property
    End Class
End Class
