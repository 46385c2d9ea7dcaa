' Makes sure one tuner's streaming website exists in IIS and moves it between started and stopped.
' CheckAndAddWebsite creates the site on the tuner's configured port when the constructor's lookup
' found nothing, or stops an existing one. StartWebsite must therefore be called afterwards to
' bring the site up. Start and stop first wait out any transitional state, then call IIS and poll
' WaitForWebsiteToChangeState. All methods share the constructor's ServerManager and log through a
' caller-set Logger, under a lock common to every instance.
Imports Microsoft.Web.Administration

Public Class IISWebsiteManagement
    Implements IDisposable

    Private Shared _logSyncLockObj As New Object

    Public Property WebServerManager() As ServerManager

    ''' <summary>
    ''' Used only in log messages.
    ''' </summary>
    Private Property Websitename() As String = String.Empty  ' web site name String
    Public Property WebSite() As Site = Nothing              ' specific web site to be switched to
    Public Property TunerFriendlyID() As Byte                ' TunerFriendlyID
    Public Property Logger() As System.Diagnostics.TextWriterTraceListener

    Public Sub New(siteName As String, ByVal m_tunerfriendlyID As Byte)
        Websitename = siteName
        TunerFriendlyID = m_tunerfriendlyID
        WebServerManager = New ServerManager
        ' WebSite stays Nothing when no site has this name, which is the signal CheckAndAddWebsite
        ' uses to create one.
        WebSite = WebServerManager.Sites.Item(siteName)
    End Sub


    Public Function CheckAndAddWebsite() As Boolean
        Try
            LnLog("CheckAndAddWebsite...")
            Log("web site: " & Websitename)

            If IsNothing(WebSite) Then
                Dim portNumber As UShort = CaptureAndConvert.Utilities.RegistryEditor.Instance.ReadLiveStreamingPort(TunerFriendlyID, CaptureAndConvert.Utilities.RegistryEditor.Instance.ReadLiveStreamingPort_default(TunerFriendlyID))
                ' The new site is named and rooted from the tuner ID, not from the name given to
                ' the constructor. The two must agree for a later instance to find the site.
                WebSite = WebServerManager.Sites.Add(OBLETRA.Utility.CV247Utility.Instance.GetTunerSmoothStreamingWebsiteName(TunerFriendlyID), OBLETRA.Utility.CV247Utility.Instance.GetTunerSmoothStreamingWebsitePhysicalPath(TunerFriendlyID), portNumber)

                ' Sites.Add creates the site's root application, so item 0 is that application. It
                ' is moved to the named app pool, and the site is set to start automatically with
                ' IIS.
                WebSite.Applications.Item(0).ApplicationPoolName = "CV247SmoothStreamingAppPool"
                WebSite.ServerAutoStart = True

                OBLETRA.Utility.CV247Utility.Instance.CommitIISServerConfigChanges(WebServerManager)

                ' A short delay for IIS to load new config.
                Log("Added a new web site: " & WebSite.Name)
                System.Threading.Thread.Sleep(5000)

            Else
                Log("Found an existing web site: " & WebSite.Name & ". Stop it...")
                ' An existing site is stopped rather than started. CheckAndAddWebsite still
                ' returns True when that stop times out.
                StopWebsite()
            End If

            LogLn("CheckAndAddWebsite done.")
            Return True

        Catch ex As Exception
            LogException(ex)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Returns True only if the site ends up Started, and an Unknown state is handled like Stopped.
    ''' In the worst case it waits 10 seconds for a transition to finish (100 polls of 100 ms), then
    ''' up to 30 more seconds after Start.
    ''' </summary>
    Public Function StartWebsite() As Boolean
        Try
            LnLog("StartWebsite...")
            If IsNothing(WebSite) Then
                Log("WebSite has a null reference!")
                Return False
            End If
            Log(WebSite.Name & " state: " & WebSite.State.ToString) ' Log

            ' Wait if web site state is changing
            Dim counter As Integer = 0
            While (WebSite.State = ObjectState.Starting) OrElse (WebSite.State = ObjectState.Stopping)
                System.Threading.Thread.Sleep(100)
                counter += 1
                If counter >= 100 Then Exit While
            End While

            ' Start web site if web site is stopped
            If (WebSite.State = ObjectState.Stopped) OrElse (WebSite.State = ObjectState.Unknown) Then
                Log("web site is stopped, start it...")
                WebSite.Start()
                WaitForWebsiteToChangeState(ObjectState.Started)
            End If

            LogLn("StartWebsite DONE.")
            ' The result is read from the current state, not from the wait's return value, so a
            ' start that finishes late still counts.
            Return (WebSite.State = ObjectState.Started)

        Catch ex As Exception
            LogException(ex)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Mirrors StartWebsite, except that only a Started site is stopped. A site left in Unknown
    ''' state therefore returns False.
    ''' </summary>
    Public Function StopWebsite() As Boolean
        Try
            LnLog("StopWebsite...")
            If IsNothing(WebSite) Then
                Log("WebSite has a null reference!")
                Return False
            End If
            Log(WebSite.Name & " state: " & WebSite.State.ToString) ' Log

            ' Wait if web site state is changing
            Dim counter As Integer = 0
            While (WebSite.State = ObjectState.Starting) OrElse (WebSite.State = ObjectState.Stopping)
                System.Threading.Thread.Sleep(100)
                counter += 1
                If counter >= 100 Then Exit While
            End While

            ' Stop web site if web site is started
            If WebSite.State = ObjectState.Started Then
                Log("web site is started, stop it...")
                WebSite.Stop()
                WaitForWebsiteToChangeState(ObjectState.Stopped)
            End If

            LogLn("StopWebsite DONE.")
            Return (WebSite.State = ObjectState.Stopped)

        Catch ex As Exception
            LogException(ex)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Wait until the web site's state changes to "targetState"
    ''' 100ms internval, with a maximum 30-second timeout.
    ''' </summary>
    ''' <param name="targetState">Websites's target state.</param>
    Private Function WaitForWebsiteToChangeState(targetState As ObjectState) As Boolean
        LnLog("WaitForWebsiteToChangeState...")
        Log("target state: " & targetState.ToString)

        Dim retValue As Boolean = True

        Dim counter As Integer = 0
        ' Returns True at once if the state already matches, without sleeping. Both callers ignore
        ' this result and read WebSite.State themselves.
        While WebSite.State <> targetState  ' targetState: ObjectState.Started or ObjectState.Stopped
            System.Threading.Thread.Sleep(100)
            counter += 1
            If counter >= 300 Then ' 300*100 = 30,000 ms = 30 seconds timeout
                retValue = False
                Log("Start/Stop web site is timed out.")
                Exit While
            End If
        End While

        Log("retValue: " & retValue.ToString)
        Log("web site state: " & WebSite.State.ToString)
        Return retValue
    End Function

#Region " Logging "

    ''' <summary>
    ''' Logging is shared with the binding class in behaviour. A missing Logger or a failed write is
    ''' silently ignored.
    ''' </summary>
    Public Sub LogException(ex As Exception)
        SyncLock _logSyncLockObj
            Try
                If IsNothing(ex) OrElse IsNothing(Logger) Then Exit Sub

                Logger.WriteLine(OBLETRA.Utility.CV247Utility.Instance.NowTimeString & ex.ToString)
                Logger.Flush()
            Catch

            End Try
        End SyncLock
    End Sub

    Public Sub Log(ByVal msg As String)
        SyncLock _logSyncLockObj
            Try
                If IsNothing(msg) Then Exit Sub
                If IsNothing(Logger) Then Exit Sub

                Logger.WriteLine(OBLETRA.Utility.CV247Utility.Instance.NowTimeString & msg)
                Logger.Flush()
            Catch

            End Try
        End SyncLock
    End Sub

    Public Sub LnLog(ByVal msg As String)
        SyncLock _logSyncLockObj
            Try
                If IsNothing(msg) Then Exit Sub
                If IsNothing(Logger) Then Exit Sub

                Logger.WriteLine(vbCrLf & OBLETRA.Utility.CV247Utility.Instance.NowTimeString & msg)
                Logger.Flush()
            Catch

            End Try
        End SyncLock
    End Sub

    Public Sub LogLn(ByVal msg As String)
        SyncLock _logSyncLockObj
            Try
                If IsNothing(msg) Then Exit Sub
                If IsNothing(Logger) Then Exit Sub

                Logger.WriteLine(OBLETRA.Utility.CV247Utility.Instance.NowTimeString & msg & vbCrLf)
                Logger.Flush()
            Catch

            End Try
        End SyncLock
    End Sub

#End Region


#Region " IDisposable Support "

    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Only the ServerManager is disposed. The Logger belongs to the caller and is just
        ' released.
        If Not Me.disposedValue Then
            If disposing Then
                ' free other state (managed objects).
                If Not IsNothing(WebServerManager) Then
                    WebServerManager.Dispose()
                    WebServerManager = Nothing
                End If

                Logger = Nothing
            End If

            ' free your own state (unmanaged objects).
            ' set large fields to null.
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)

    End Sub

#End Region

End Class
