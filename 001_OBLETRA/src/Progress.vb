''' <summary>
''' Holds a named, categorized integer value with reported minimum and maximum bounds, exposed for
''' remoting through a writable provider interface and a read-only listener interface that share one
''' field. Setting Value to a different number raises Changed synchronously on the setter's thread,
''' while setting the same number raises nothing. Dispose only raises Disposed, so subscribers
''' decide what release means.
''' </summary>
Class Progress
    Inherits MarshalByRefObject

    Implements OBLETRA.IProgressProvider, OBLETRA.IProgressListener, System.IDisposable

    ''' <summary>
    ''' Identity is fixed at construction by a fresh Guid and cannot be changed afterwards.
    ''' </summary>
    Private _id As Guid = Guid.NewGuid()
    Private _name As String
    Private _kind As String
    Private _minValue As Integer
    Private _maxValue As Integer
    Private _value As Integer

    Public Sub New(name As String, kind As String, minValue As Integer, maxValue As Integer, value As Integer)
        Me._name = name
        Me._kind = kind
        Me._minValue = minValue
        Me._maxValue = maxValue
        Me._value = value
    End Sub

    Public ReadOnly Property ID As System.Guid
        Get
            Return _id
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return _name
        End Get
    End Property

    Public ReadOnly Property Kind As String
        Get
            Return _kind
        End Get
    End Property

    Public ReadOnly Property MinValue As Integer
        Get
            Return _minValue
        End Get
    End Property

    Public ReadOnly Property MaxValue As Integer
        Get
            Return _maxValue
        End Get
    End Property

    Public Property Value As Integer Implements OBLETRA.IProgressProvider.Value
        Get
            Return _value
        End Get
        Set(ByVal Value As Integer)
            ' Only a differing value is stored and announced, so assigning 40 and then 40 again
            ' raises Changed once.
            If Not [Object].Equals(_value, Value) Then
                _value = Value
                OnChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Explicit listener implementation reading the same field, so listeners see the provider's
    ''' latest value but cannot assign it.
    ''' </summary>
    Private ReadOnly Property Value1 As Integer Implements IProgressListener.Value
        Get
            Return _value
        End Get
    End Property

    Public Event Changed As EventHandler Implements OBLETRA.IProgressListener.Changed

    Protected Overridable Sub OnChanged()
        RaiseEvent Changed(Me, EventArgs.Empty)
    End Sub

    Public Event Disposed As EventHandler Implements OBLETRA.IProgressListener.Disposed

    Protected Overridable Sub OnDisposed()
        RaiseEvent Disposed(Me, EventArgs.Empty)
    End Sub

    Public Sub Dispose() Implements System.IDisposable.Dispose
        OnDisposed()
    End Sub

End Class
