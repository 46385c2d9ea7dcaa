' Server-side track that is reached by remoting and holds an id, name, category and a
' case-insensitive property table, plus handlers keyed by session id. Writing a different value to
' a property builds one TrackChangedEventArgs with the old and new values and queues one
' thread-pool call per registered handler. A handler that fails with a remoting or socket error is
' removed. Echo(sessionId) lets a caller check that its session still has a handler. A counter
' changed through AddThisDomainRef and RemoveThisDomainRef tracks references taken from the
' object's own AppDomain.
Imports System.Threading

Public Class RemoteTrack
    Inherits MarshalByRefObject
    
#Region " Public Methods "
    ''' <summary>
    ''' Lease times can only be set while the lease is still Initial: it starts at five minutes, and
    ''' each incoming call extends it so at least five minutes remain.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object
        Dim lease As System.Runtime.Remoting.Lifetime.ILease = _
            CType(MyBase.InitializeLifetimeService, System.Runtime.Remoting.Lifetime.ILease)

        If lease.CurrentState = System.Runtime.Remoting.Lifetime.LeaseState.Initial Then
            lease.InitialLeaseTime = TimeSpan.FromMinutes(5)
            lease.RenewOnCallTime = TimeSpan.FromMinutes(5)
        End If

        Return lease
    End Function

    ''' <summary>
    ''' Does nothing; a normal return shows the object is reachable, and an unreachable object
    ''' surfaces as an exception in the caller.
    ''' </summary>
    Public Sub Echo()
    End Sub

    Public Sub Echo(ByVal sessionId As Guid)
        ' Indexing a Hashtable with a missing key yields Nothing, so an unknown or already removed
        ' session takes the "disconnected" branch.
        Dim handler As IRemoteTrackHandler = CType(_handlers(sessionId), IRemoteTrackHandler)
        If handler IsNot Nothing Then
            Try
                handler.Echo()
            Catch ex As System.Runtime.Remoting.RemotingException
                Throw ex
            Catch ex As Exception
                Throw ex
            End Try
        Else
            Throw New System.Runtime.Remoting.RemotingException("session has been disconnected")
        End If
    End Sub
#End Region

#Region " Public Properties "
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

    Private _name As String
    Public ReadOnly Property Name() As String
        Get
            Return _name
        End Get
    End Property


    ''' <summary>
    ''' Default indexer, e.g. track("Color") = "Red"; reading a missing name returns Nothing, and
    ''' writing an equal value (or Nothing to a missing name) raises no change.
    ''' </summary>
    Default Public Property Properties(ByVal propertyName As String) As Object
        Get
            Return _properties(propertyName)
        End Get
        Set(ByVal value As Object)
            If Not Object.Equals(value, _properties(propertyName)) Then
                ' Built before the write so that OldValue still holds the previous value.
                Dim args As New TrackChangedEventArgs(propertyName, _
                                                      value, _
                                                      _properties(propertyName))
                _properties(propertyName) = value
                OnChanged(args)
            End If
        End Set
    End Property

    Private _properties As Hashtable = Hashtable.Synchronized(New Hashtable(CaseInsensitiveHashCodeProvider.Default, _
                                        CaseInsensitiveComparer.Default))


#End Region

#Region " public Methods "
    ''' <summary>
    ''' Values are copied straight in, so no handlers are notified; Add throws ArgumentException for
    ''' keys equal apart from case, e.g. "Name" and "NAME" from a case-sensitive table, and a
    ''' Nothing table leaves the properties empty.
    ''' </summary>
    Public Sub New(ByVal id As Guid, ByVal name As String, ByVal category As String, ByVal values As Hashtable)
        _id = id
        _name = name
        _category = category

        If values IsNot Nothing Then
            For Each item As DictionaryEntry In values
                _properties.Add(item.Key, item.Value)
            Next
        End If
    End Sub

    Public Function GetPropertyNames() As String()
        ' Keys are copied into a snapshot; ToArray(GetType(String)) throws InvalidCastException if
        ' any key is not a String.
        Return CType(New ArrayList(_properties.Keys).ToArray(GetType(String)), String())
    End Function

    Public Sub RegisterHandler(ByVal handler As IRemoteTrackHandler)
        ' Assigning through the indexer replaces an earlier handler for the same session instead
        ' of throwing as Add would.
        _handlers(handler.SessionId) = handler
    End Sub

    Public Sub UnregisterHandler(ByVal sessionId As Guid)
        _handlers.Remove(sessionId)
    End Sub
#End Region

#Region " Private Methods "
    Private Sub OnChanged(ByVal e As TrackChangedEventArgs)

        ' A copy of the handler table is enumerated so that registrations and removals on other
        ' threads cannot break the loop; the setter returns before any handler runs, and the order
        ' across handlers is not fixed.
        For Each item As DictionaryEntry In New ArrayList(_handlers)
            Dim arg As New InvokeChangedData
            arg.SessionId = CType(item.Key, Guid)
            arg.Handler = CType(item.Value, IRemoteTrackHandler)
            arg.Args = e

            ThreadPool.QueueUserWorkItem(AddressOf InvokeChanged, arg)
        Next
    End Sub

    Private Sub InvokeChanged(ByVal obj As Object)
        Dim data As InvokeChangedData = CType(obj, InvokeChangedData)
        Try
            data.Handler.HandleChanged(data.Args)
        Catch ex As Exception When TypeOf ex Is System.Runtime.Remoting.RemotingException _
                                OrElse TypeOf ex Is System.Net.Sockets.SocketException
            ' Only remoting and socket failures drop the handler; a handler that throws anything
            ' else stays registered.
            UnregisterHandler(data.SessionId)
        End Try
    End Sub
#End Region

#Region " Private Classes & Members "
    ''' <summary>
    ''' Session id to IRemoteTrackHandler; synchronized because pool threads remove entries while
    ''' callers add them.
    ''' </summary>
    Private _handlers As Hashtable = Hashtable.Synchronized(New Hashtable)
    ''' <summary>
    ''' Packs the three values into the single state object that QueueUserWorkItem passes on.
    ''' </summary>
    Private Structure InvokeChangedData
        Public SessionId As Guid
        Public Handler As IRemoteTrackHandler
        Public Args As TrackChangedEventArgs
    End Structure
#End Region

#Region " Disposing "
    ''' <summary>
    ''' Indicate the numbers of App Domains access the object
    ''' </summary>
    ''' <remarks></remarks>
    Private _thisDomainRefCount As Integer = 0
    Public ReadOnly Property ThisDomainRefCount() As Integer
        Get
            Return _thisDomainRefCount
        End Get
    End Property
    Public Sub AddThisDomainRef()
        Interlocked.Increment(_thisDomainRefCount)
    End Sub

    Public Sub RemoveThisDomainRef()
        Dim current As Integer
        ' Compare-and-swap retry: if another thread changes the count between the read and the
        ' exchange, the loop reads it again. A count of 1 becomes 0, and further calls at 0 return
        ' without going negative.
        Do
            current = _thisDomainRefCount
            If current <= 0 Then
                Return
            End If
        Loop While Interlocked.CompareExchange(_thisDomainRefCount, current - 1, current) <> current
    End Sub

    Public ReadOnly Property DomainIdentifier() As Guid
        Get
            ' The shared value is read where this object runs, so through a proxy it reports the
            ' remote AppDomain, which LocalTrack compares with its own.
            Return TrackingServices.DomainIdentifier
        End Get
    End Property

#End Region

End Class
