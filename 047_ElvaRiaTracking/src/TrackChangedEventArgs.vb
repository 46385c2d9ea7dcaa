''' <summary>
''' Serializable record of one property change (name, new value, old value), fixed when it is built.
''' RemoteTrack creates one per change before writing the new value and passes that same instance to
''' every registered handler, by value across remoting boundaries.
''' </summary>
<Serializable()> _
Public Class TrackChangedEventArgs
    Inherits EventArgs

#Region " Properties "
    Private _oldValue As Object
    Public ReadOnly Property OldValue() As Object
        Get
            Return _oldValue
        End Get
    End Property

    Private _newValue As Object
    Public ReadOnly Property NewValue() As Object
        Get
            Return _newValue
        End Get
    End Property

    Private _propertyName As Object
    Public ReadOnly Property PropertyName() As Object
        Get
            Return _propertyName
        End Get
    End Property
#End Region

#Region " Constructors "
    Public Sub New()
    End Sub

    Public Sub New(ByVal propertyName As String, ByVal newValue As Object, ByVal oldValue As Object)
        _propertyName = propertyName
        _oldValue = oldValue
        _newValue = newValue
    End Sub
#End Region

End Class
