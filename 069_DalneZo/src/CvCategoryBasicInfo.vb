''' <summary>
''' Holds two integer settings, Permission and HomeStatus, each kept in a private field behind a
''' plain getter and setter; the constructor sets both to 0, so every new instance starts with both
''' values at zero.
''' </summary>
Friend Class CvCategoryBasicInfo
    Public Sub New()
        Me.Permission = 0
        Me.HomeStatus = 0
    End Sub

    Private _Permission As Integer
    Public Property Permission() As Integer
        Get
            Return Me._Permission
        End Get
        Set(ByVal value As Integer)
            Me._Permission = value
        End Set
    End Property
    Private _HomeStatus As Integer
    Public Property HomeStatus() As Integer
        Get
            Return Me._HomeStatus
        End Get
        Set(ByVal value As Integer)
            Me._HomeStatus = value
        End Set
    End Property
End Class
