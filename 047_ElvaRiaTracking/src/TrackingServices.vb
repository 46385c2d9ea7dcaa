' Shared registry and background refresher for IRefreshable objects. Register adds an object under
' a shared mutex and, on the first registration, starts a lowest-priority thread. That thread
' wakes every two seconds and calls Refresh on a snapshot of the registered objects until Stopping
' is set. Unregister removes one object and aborts the thread once none remain; UnregisterAll
' stops the loop and disposes every object. DomainIdentifier is a Guid created once per AppDomain,
' which tracks use to tell whether a remote lives in their own domain.
Imports System.Threading

Public Class TrackingServices

#Region " Properties "
    Public Shared Property Stopping() As Boolean = False

    ''' <summary>
    ''' Milliseconds to wait for activityLock; on timeout the call does nothing and raises no
    ''' exception.
    ''' </summary>
    Private Const ACTIVITY_LOCK_WAIT_TIMEOUT As Integer = 5000
    Private Shared activityLock As Mutex

    Private Shared _thread As Thread
    ''' <summary>
    ''' Read through ToArray snapshots, so the loop works on a fixed list while objects come and go.
    ''' </summary>
    Private Shared _actives As ArrayList = ArrayList.Synchronized(New ArrayList)
    Private Shared _domainIdentifier As Guid = Guid.NewGuid

    Public Shared ReadOnly Property DomainIdentifier() As Guid
        Get
            Return _domainIdentifier
        End Get
    End Property
#End Region

#Region "Constructors"
    Shared Sub New()
        activityLock = New Mutex(False)
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' After closing, WaitOne throws ObjectDisposedException, which Register, Unregister and
    ''' UnregisterAll catch and print.
    ''' </summary>
    Public Shared Sub CloseActivityLock()
        Try
            If activityLock IsNot Nothing Then
                activityLock.Close()
            End If
        Catch
        End Try
    End Sub

    Private Sub New()
    End Sub
#End Region

#Region " Public Shared Methods "
    Public Shared Sub Uninitialize()
    End Sub

    Friend Shared Sub Register(ByVal obj As IRefreshable)
        Try

            ' Objects registered while Stopping is True are dropped without notice and never
            ' refreshed.
            If Stopping Then Return
            If activityLock.WaitOne(ACTIVITY_LOCK_WAIT_TIMEOUT, False) Then
                Try
                    _actives.Add(obj)

                    'If no thread is running, start it now
                    If _thread Is Nothing Then
                        ' Started only once; later registrations reuse the running thread.
                        _thread = New Thread(AddressOf Refresh)
                        _thread.Priority = ThreadPriority.Lowest
                        _thread.Start()
                    End If
                Finally
                    activityLock.ReleaseMutex()
                End Try
            End If
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
        End Try
    End Sub

    Friend Shared Sub Unregister(ByVal obj As IRefreshable)
        Try
            If activityLock.WaitOne(ACTIVITY_LOCK_WAIT_TIMEOUT, False) Then
                Try
                    _actives.Remove(obj)
                    'If there is no more activity registered, then stop all
                    If _actives.Count = 0 Then
                        ' If no thread exists at this point, Stopping stays True and later
                        ' Register calls are ignored.
                        Stopping = True

                        If _thread IsNot Nothing Then
                            ' Abort raises ThreadAbortException inside the loop, whose catch
                            ' blocks print it before the thread ends; Stopping is then cleared so
                            ' new registrations are accepted.
                            _thread.Abort()
                            _thread = Nothing
                            Stopping = False
                        End If
                    End If
                Finally
                    activityLock.ReleaseMutex()
                End Try


            End If
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
        End Try
    End Sub

    Public Shared Sub UnregisterAll()
        Try
            If activityLock.WaitOne(ACTIVITY_LOCK_WAIT_TIMEOUT, False) Then
                Try
                    If _thread IsNot Nothing Then
                        ' The thread is not aborted; it ends after its current sleep or item, and
                        ' Stopping stays True, so later Register calls are ignored.
                        Stopping = True
                        _thread = Nothing
                    End If
                    ' Each Dispose may call Unregister, which waits on the same mutex again; a
                    ' Mutex is reentrant for its owning thread, so this nested wait succeeds. An
                    ' item that is not IDisposable throws outside the inner Try, which skips
                    ' Clear.
                    For Each item As IDisposable In _actives.ToArray
                        Try
                            item.Dispose()
                        Catch ex As Exception
                        End Try
                    Next
                    _actives.Clear()
                Finally
                    activityLock.ReleaseMutex()
                End Try
            End If
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
        End Try
    End Sub
#End Region

#Region " Private Shared Methods "
    Private Shared Sub Refresh()
        Try
            Do Until Stopping
                ' Sleeping comes first, so a newly registered object is first refreshed about two
                ' seconds later.
                Thread.Sleep(TimeSpan.FromSeconds(2))

                Try
                    For Each item As IRefreshable In _actives.ToArray
                        ' Checked before each item so that UnregisterAll can cut a pass short.
                        If Stopping Then Exit For
                        item.Refresh()
                    Next
                Catch ex As Exception
                    Console.WriteLine(ex.ToString)
                End Try
            Loop
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
        End Try
    End Sub
#End Region

End Class
