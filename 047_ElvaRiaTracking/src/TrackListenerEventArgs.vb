''' <summary>
''' Event data describing something that happened to an ITrackListener: the listener, a
''' TrackListenerEventType and, optionally, a property name with new and old values. The optional
''' parameters default to Nothing, so events that are not about a property can pass just the
''' listener and type. The constructor takes newValue before oldValue. Unlike the other event
''' classes here, it neither inherits EventArgs nor is marked Serializable.
''' </summary>
Public Class TrackListenerEventArgs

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

    Private _eventType As TrackListenerEventType
    Public ReadOnly Property EventType() As TrackListenerEventType
        Get
            Return _eventType
        End Get
    End Property

    Private _trackListener As ITrackListener
    Public ReadOnly Property TrackListener() As ITrackListener
        Get
            Return _trackListener
        End Get
    End Property
#End Region

#Region " Constructors "
    Public Sub New(ByVal listener As ITrackListener, ByVal type As TrackListenerEventType, Optional ByVal propertyName As String = Nothing, Optional ByVal newValue As Object = Nothing, Optional ByVal oldValue As Object = Nothing)
        _trackListener = listener
        _eventType = type
        _propertyName = propertyName
        _oldValue = oldValue
        _newValue = newValue
    End Sub
#End Region

End Class
