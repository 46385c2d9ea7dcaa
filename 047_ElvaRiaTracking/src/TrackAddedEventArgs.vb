''' <summary>
''' Serializable event data carrying a track's id, name and category, filled only by the
''' three-argument constructor; the parameterless constructor leaves all three at their defaults.
''' Being serializable, it is passed by value across remoting boundaries.
''' </summary>
<Serializable()> _
Public Class TrackAddedEventArgs
    Inherits EventArgs

#Region " Properties "
    Private _name As String
    Public ReadOnly Property Name() As String
        Get
            Return _name
        End Get
    End Property

    Private _id As Guid
    Public ReadOnly Property ID() As Guid
        Get
            Return _id
        End Get
    End Property

    Private _category As String
    Public ReadOnly Property Category() As String
        Get
            Return _category
        End Get
    End Property
#End Region

#Region " Constructors "
    Public Sub New()
    End Sub

    Public Sub New(ByVal id As Guid, ByVal name As String, ByVal category As String)
        _id = id
        _category = category
        _name = name
    End Sub
#End Region

End Class
