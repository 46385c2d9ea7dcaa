Imports System.Threading
Imports System.Runtime.Remoting
Imports System.Net.Sockets

Public MustInherit Class LocalTrack
    Inherits MarshalByRefObject
    Implements IDisposable, IRefreshable

#Region " Properties "
    ''' <summary>
    ''' Milliseconds that Refresh and Dispose wait for trackLock; on timeout they skip their work
    ''' for that call instead of blocking or throwing.
    ''' </summary>
    Private Const TRACK_LOCK_WAIT_TIMEOUT As Integer = 5000
    ''' <summary>
    ''' Serialises Refresh and Dispose; a Mutex must be released by the thread that acquired it,
    ''' which each Finally block does.
    ''' </summary>
    Private trackLock As Mutex

    Private _url As String
    Protected Overridable ReadOnly Property Url() As String
        Get
            Return _url
        End Get
    End Property

    Private _remote As RemoteTrack
    Protected Overridable Property Remote() As RemoteTrack
        Get
            Return _remote
        End Get
        Set(ByVal value As RemoteTrack)
            _remote = value
        End Set
    End Property

    Private _id As Guid
    Public Overridable Property ID() As Guid
        Get
            Return _id
        End Get
        Set(ByVal value As Guid)
            If Not Object.Equals(_id, value) Then _id = value
        End Set
    End Property

    Private _name As String
    Public Overridable Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(_name, value) Then _name = value
        End Set
    End Property

    Private _category As String
    Public Overridable Property Category() As String
        Get
            Return _category
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(_category, value) Then _category = value
        End Set
    End Property

    Private _status As TrackStatus
    Public Overridable Property Status() As TrackStatus
        Get
            Return _status
        End Get
        Set(ByVal value As TrackStatus)
            ' StatusChanged is raised only when the value really differs, so assigning Online to
            ' an already Online track raises nothing.
            If Not Object.Equals(_status, value) Then
                _status = value
                OnStatusChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Case-insensitive keys, so "Name" and "NAME" address one entry; the synchronized wrapper
    ''' guards concurrent writes.
    ''' </summary>
    Private _properties As Hashtable = Hashtable.Synchronized(New Hashtable(CaseInsensitiveHashCodeProvider.Default, _
                                        CaseInsensitiveComparer.Default))
    Protected Overridable ReadOnly Property Properties() As Hashtable
        Get
            Return _properties
        End Get
    End Property

    Public Event StatusChanged As EventHandler
#End Region

#Region " Constructors "
    ''' <summary>
    ''' Fields are set directly, so no StatusChanged is raised for the starting status.
    ''' </summary>
    Public Sub New(ByVal url As String, ByVal id As Guid, ByVal status As TrackStatus)
        _url = url
        _id = id
        _status = status

        trackLock = New Mutex(False)

        ' Runs before any derived constructor body, so a refresh thread that is already running
        ' may call Refresh before the derived part is set up; Register also ignores the object
        ' while TrackingServices.Stopping is True.
        TrackingServices.Register(Me)
    End Sub
#End Region

#Region " Methods "
    ''' <summary>
    ''' Returning Nothing leads to Status Null; throwing RemotingException or SocketException leads
    ''' to Offline.
    ''' </summary>
    Protected MustOverride Function CreateRemote() As RemoteTrack
    ''' <summary>
    ''' Only RemotingException and SocketException mark the remote as lost; any other exception
    ''' leaves Refresh after the mutex is released, and the TrackingServices loop prints it and
    ''' abandons the rest of that pass.
    ''' </summary>
    Protected MustOverride Sub EchoRemote()

    Protected Overridable Sub OnStatusChanged()
        RaiseEvent StatusChanged(Me, EventArgs.Empty)
    End Sub
#End Region

#Region " IRefreshable Members "
    Public Overridable Sub Refresh() Implements IRefreshable.Refresh
        If Not Status = TrackStatus.Disposed Then
            ' A False result means the timeout expired; the call then does nothing and the next
            ' loop pass tries again.
            If trackLock.WaitOne(TRACK_LOCK_WAIT_TIMEOUT, False) Then

                Try
                    If _remote IsNot Nothing Then
                        Try
                            EchoRemote()
                        Catch ex As Exception When TypeOf ex Is RemotingException OrElse TypeOf ex Is SocketException
                            _remote = Nothing
                            Status = TrackStatus.Offline
                        End Try
                    End If

                    ' Reached both when no remote existed and right after a failed echo cleared
                    ' it, so a lost connection is retried within the same call.
                    If _remote Is Nothing Then
                        Try
                            _remote = CreateRemote()
                            ' A remote whose DomainIdentifier matches this AppDomain's has its
                            ' counter raised, and the flag tells Dispose to lower it again.
                            If _remote IsNot Nothing AndAlso Object.Equals(_remote.DomainIdentifier, TrackingServices.DomainIdentifier) Then
                                _isFromThisAppDomain = True
                                _remote.AddThisDomainRef()
                            End If
                            ' Example: CreateRemote returning Nothing gives Status Null, and
                            ' because _remote stays Nothing the next Refresh calls CreateRemote
                            ' again.
                            If _remote IsNot Nothing Then
                                Status = TrackStatus.Online
                            Else
                                Status = TrackStatus.Null
                            End If
                        Catch ex As Exception When TypeOf ex Is RemotingException OrElse TypeOf ex Is SocketException
                            _remote = Nothing
                            Status = TrackStatus.Offline
                        End Try
                    End If
                Finally
                    trackLock.ReleaseMutex()
                End Try

            End If
        End If
    End Sub
#End Region

#Region " IDisposable Members "
    ''' <summary>
    ''' Set only by Refresh when the created remote reports this AppDomain's identifier.
    ''' </summary>
    Private _isFromThisAppDomain As Boolean = False
    Private _disposed As Boolean = False
    Private _disposeSyncRoot As Object = New Object
    Private _disposeSyncRootNotLock As Object = New Object
    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        ' A second Dispose on a track that is already Disposed returns at once.
        If Not Status = TrackStatus.Disposed Then
            Try
                ' If the mutex is not obtained in time, nothing is unregistered and Status is
                ' unchanged, so the close step below is skipped and a later Dispose can try again.
                If trackLock.WaitOne(TRACK_LOCK_WAIT_TIMEOUT, False) Then
                    Try
                        If _isFromThisAppDomain AndAlso _remote IsNot Nothing Then _remote.RemoveThisDomainRef()
                        ' When this was the last registered object, Unregister also aborts the
                        ' shared refresh thread.
                        TrackingServices.Unregister(Me)
                        Status = TrackStatus.Disposed
                    Finally
                        trackLock.ReleaseMutex()
                    End Try
                End If

                Try
                    ' The mutex is closed only after Status reached Disposed; the Status checks at
                    ' the top of Refresh and Dispose then keep both from touching the cleared
                    ' field.
                    If trackLock IsNot Nothing AndAlso Status = TrackStatus.Disposed Then
                        trackLock.Close()
                        trackLock = Nothing
                    End If
                Catch
                End Try
            Catch ex As Exception
            End Try
        End If
    End Sub
#End Region
End Class
