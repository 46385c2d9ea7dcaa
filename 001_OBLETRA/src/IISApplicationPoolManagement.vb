' Creates, starts and stops an IIS application pool through a ServerManager that each instance
' opens in its constructor and releases in Dispose. CheckAndAddApplicationPool holds a global
' named mutex while it looks the pool up. If the pool is absent, it adds it with fixed runtime,
' pipeline, idle and recycling settings and commits the change. StartApplicationPool and
' StopApplicationPool first wait for any pending transition, act only when the pool sits in the
' opposite settled state, and report success from the final live state. Progress and errors go to
' an optional trace listener, with every write serialized by one lock shared by all instances.
Imports Microsoft.Web.Administration
Imports OBLETRA.Utility
Imports System.Threading

Public Class IISApplicationPoolManagement
    Implements IDisposable
    ''' <summary>
    ''' Shared by every instance, so writes from several managers using the same Logger cannot
    ''' interleave; all four logging methods lock on it.
    ''' </summary>
    Private Shared _logSyncLockObj As New Object
    ''' <summary>
    ''' Every pool lookup and the commit go through this one manager; after Dispose it is Nothing,
    ''' so later calls throw inside their Try and return False.
    ''' </summary>
    Public Property WebServerManager As Microsoft.Web.Administration.ServerManager = Nothing
    Private Property ApplicationPoolName As String = String.Empty
    ''' <summary>
    ''' Set only when CheckAndAddApplicationPool creates the pool; it stays Nothing when an existing
    ''' pool is found.
    ''' </summary>
    Public Property CV247SmoothStreamingAppPool As ApplicationPool = Nothing
    Public Property TunerFriendlyID As Byte = 0
    ''' <summary>
    ''' Optional; while it is Nothing every logging method silently writes nothing.
    ''' </summary>
    Public Property Logger As System.Diagnostics.TextWriterTraceListener

    Public Sub New(appPoolName As String)
        WebServerManager = New ServerManager()
        ApplicationPoolName = appPoolName
    End Sub

    ''' <summary>
    ''' Returns True both when the pool already existed and when it was added, and False only when
    ''' an exception escapes, such as a failed commit.
    ''' </summary>
    Public Function CheckAndAddApplicationPool() As Boolean
        Dim mutex As OBLETRA.Utility.MutexLocker = Nothing
        Try
            LnLog("CheckAndAddApplicationPool...")
            ' A global mutex name makes the check-then-add step exclusive across processes, so two
            ' callers cannot both see the pool missing and both add it.
            mutex = CV247Utility.Instance().CreateMutex(False, CV247Utility.Instance().GetGlobalMutexName("MUTEX_CV247IIS7ApplicationPoolCreate"))
            Try
                ' Waits at most 10000 ms; an abandoned mutex is logged and work continues, because
                ' that exception means the wait succeeded and this thread now owns the mutex.
                mutex._mutex.WaitOne(10000)
            Catch ex As Threading.AbandonedMutexException
                LogException(ex)
            End Try

            If IsNothing(WebServerManager.ApplicationPools.Item(ApplicationPoolName)) Then
                CV247SmoothStreamingAppPool = WebServerManager.ApplicationPools.Add(ApplicationPoolName)
                CV247SmoothStreamingAppPool.ManagedRuntimeVersion = "v2.0" '"" for no managed code
                CV247SmoothStreamingAppPool.ManagedPipelineMode = Microsoft.Web.Administration.ManagedPipelineMode.Integrated
                ' With AutoStart off, IIS does not start the pool by itself; it runs once
                ' StartApplicationPool starts it.
                CV247SmoothStreamingAppPool.AutoStart = False

                CV247SmoothStreamingAppPool.ProcessModel.IdleTimeout = TimeSpan.Zero 'disable idle time out
                CV247SmoothStreamingAppPool.Recycling.DisallowOverlappingRotation = True
                CV247SmoothStreamingAppPool.Recycling.DisallowRotationOnConfigChange = True
                ' A zero periodic restart time turns off timed recycling, the flags above stop
                ' configuration changes from recycling the pool, and a recycle never overlaps two
                ' worker processes.
                CV247SmoothStreamingAppPool.Recycling.PeriodicRestart.Time = TimeSpan.Zero

                CV247Utility.Instance.CommitIISServerConfigChanges(WebServerManager)
                Log("Added a new application pool: " & ApplicationPoolName)
                ' Pauses 2 s after the commit, while the mutex is still held, before reporting
                ' done.
                Thread.Sleep(2000)
            Else
                Log("Found an existing application pool: " & ApplicationPoolName)
            End If
            LogLn("CheckAndAddApplicationPool done.")
            Return True
        Catch ex As Exception
            LogException(ex)
            Return False
        Finally
            If Not IsNothing(mutex) Then
                mutex.Dispose()
            End If
        End Try
    End Function

    Public Function StartApplicationPool() As Boolean
        Try
            LnLog("StartApplicationPool...")

            Log("application pool name: " & ApplicationPoolName)

            Return StartApplicationPoolInternal(ApplicationPoolName)
        Catch ex As Exception
            LogException(ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Polls up to about 10 s (100 polls of 100 ms) for a Starting or Stopping pool to settle,
    ''' starts it only if Stopped or Unknown, then polls up to about 30 s (300 × 100 ms) for
    ''' Started; a pool already Started returns True at once.
    ''' </summary>
    Private Function StartApplicationPoolInternal(appPoolName As String) As Boolean
        Try
            LnLog("StartApplicationPoolInternal...")

            Log("appPoolName: " & appPoolName)

            ' If no pool has this name the indexer yields Nothing, the next line throws, and the
            ' method returns False.
            Dim appPool As ApplicationPool = WebServerManager.ApplicationPools(appPoolName)
            Log(appPool.Name & " state: " & appPool.State.ToString())

            Dim iTimeOutCounters As Integer = 0
            'Wait for the appPool to finish starting or stopping
            While appPool.State = ObjectState.Starting OrElse _
            appPool.State = ObjectState.Stopping

                Thread.Sleep(100)
                iTimeOutCounters = iTimeOutCounters + 1
                If iTimeOutCounters >= 100 Then
                    ' Leaving on timeout is not a failure by itself; the state checks below decide
                    ' the result.
                    Exit While
                End If
            End While

            If appPool.State = ObjectState.Stopped OrElse appPool.State = ObjectState.Unknown Then

                Log("application pool is stopped, start it...")

                appPool.Start()

                iTimeOutCounters = 0
                'Wait for the appPool to finish starting
                While appPool.State <> ObjectState.Started

                    Thread.Sleep(100)
                    iTimeOutCounters = iTimeOutCounters + 1
                    If iTimeOutCounters >= 300 Then
                        Log("Starting application pool is timed out.")
                        Exit While
                    End If
                End While

                Log("application pool is started. state: " & appPool.State.ToString())
            End If

            LogLn("StartApplicationPoolInternal DONE.")
            ' The result comes from the live state, so a start that timed out after 30 s returns
            ' False.
            Return (appPool.State = ObjectState.Started)
        Catch ex As Exception
            LogException(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Mirrors StartApplicationPoolInternal for any named pool, but after Stop it sleeps a fixed 3
    ''' s instead of polling, so a pool still Stopping then returns False; a pool already Stopped
    ''' returns True without a call.
    ''' </summary>
    Public Function StopApplicationPool(appPoolName As String) As Boolean
        Try
            LnLog("StopApplicationPool...")

            Log("appPoolName: " & appPoolName)

            Dim appPool As ApplicationPool = WebServerManager.ApplicationPools(appPoolName)
            Log(appPool.Name & " state: " & appPool.State.ToString())

            Dim iTimeOutCounters As Integer = 0
            'Wait for the appPool to finish starting or stopping
            While appPool.State = ObjectState.Starting OrElse _
            appPool.State = ObjectState.Stopping

                Thread.Sleep(100)
                iTimeOutCounters = iTimeOutCounters + 1
                If iTimeOutCounters >= 100 Then
                    Exit While
                End If
            End While

            If appPool.State = ObjectState.Started Then
                Log("application pool is started, stop it...")

                appPool.Stop()

                Thread.Sleep(3000)

                Log("application pool. state: " & appPool.State.ToString())
            End If

            LogLn("StopApplicationPool DONE.")

            Return (appPool.State = ObjectState.Stopped)
        Catch ex As Exception
            LogException(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Each line gets the utility's time prefix and is flushed at once; any write failure is
    ''' swallowed so logging never breaks the caller.
    ''' </summary>
    Public Sub LogException(ex As Exception)
        SyncLock _logSyncLockObj
            Try
                If Not IsNothing(ex) AndAlso Not IsNothing(Logger) Then
                    Logger.WriteLine(CV247Utility.Instance().NowTimeString & ex.ToString)
                    Logger.Flush()
                End If
            Catch ex2 As Exception
            End Try
        End SyncLock
    End Sub
    Public Sub Log(msg As String)
        SyncLock _logSyncLockObj
            Try
                If Not IsNothing(msg) AndAlso Not IsNothing(Logger) Then
                    Logger.WriteLine(CV247Utility.Instance().NowTimeString & msg)
                    Logger.Flush()
                End If
            Catch ex2 As Exception
            End Try
        End SyncLock
    End Sub
    ''' <summary>
    ''' Puts a blank line before the message, opening an operation's block in the log.
    ''' </summary>
    Public Sub LnLog(msg As String)
        SyncLock _logSyncLockObj
            Try
                If Not IsNothing(msg) AndAlso Not IsNothing(Logger) Then
                    Logger.WriteLine(vbCrLf & CV247Utility.Instance().NowTimeString & msg)
                    Logger.Flush()
                End If
            Catch ex2 As Exception
            End Try
        End SyncLock
    End Sub
    ''' <summary>
    ''' Puts a blank line after the message, closing an operation's block in the log.
    ''' </summary>
    Public Sub LogLn(msg As String)
        SyncLock _logSyncLockObj
            Try
                If Not IsNothing(msg) AndAlso Not IsNothing(Logger) Then
                    Logger.WriteLine(CV247Utility.Instance().NowTimeString & msg & vbCrLf)
                    Logger.Flush()
                End If
            Catch ex2 As Exception
            End Try
        End SyncLock
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' A second call does nothing; disposedValue is set even when disposing is False.
        If Not Me.disposedValue Then
            If disposing Then
                If Not IsNothing(WebServerManager) Then
                    WebServerManager.Dispose()
                    WebServerManager = Nothing
                End If

                ' The listener is dropped but not closed or disposed here.
                Logger = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
