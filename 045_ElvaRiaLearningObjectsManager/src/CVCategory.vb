''' <summary>
''' A library category as a tree node holds it: its ID and name. A new folder's category is not
''' initialised until it has been given an ID or a name.
''' </summary>
Public Class CVCategory

    Private intCategoryId As Integer
    Private strCategoryName As String = String.Empty
    Private blInitialised As Boolean

    Public Sub New()
    End Sub

    Public Sub New(ByVal id As Integer, ByVal name As String)
        Me.CategoryID = id
        Me.CategoryName = name
    End Sub

    Public Property CategoryID() As Integer
        Get
            Return intCategoryId
        End Get
        Set(ByVal value As Integer)
            intCategoryId = value
            blInitialised = True
        End Set
    End Property

    Public Property CategoryName() As String
        Get
            Return strCategoryName
        End Get
        Set(ByVal value As String)
            strCategoryName = value
            blInitialised = True
        End Set
    End Property

    Public ReadOnly Property Initalised() As Boolean
        Get
            Return blInitialised
        End Get
    End Property
End Class
