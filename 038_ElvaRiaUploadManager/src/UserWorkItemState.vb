' Gives each work-item state a numeric ID from a shared counter.
Imports System.Threading

Friend Class UserWorkItemState

    Private Shared _CurrentId As Long = 0
    Public Shared Property CurrentId As Long
        Get
            Return _CurrentId
        End Get
        Set(value As Long)
            _CurrentId = value
        End Set
    End Property

    Private _ID As Long
    Public Property ID As Long
        Get
            Return _ID
        End Get
        Set(value As Long)
            _ID = value
        End Set
    End Property

    Public Sub New()
        ' Interlocked.Increment gives concurrent constructions distinct IDs; counting from 0, the
        ' first ID is 1.
        Me.ID = Interlocked.Increment(_CurrentId)
    End Sub

End Class
