' Brings one IIS site's HTTP bindings in line with a wanted port through
' Microsoft.Web.Administration. The constructor opens a ServerManager and looks the site up by
' name. CheckAndAddSiteBindings then drops the all-addresses port 80 binding and adds one for the
' requested port when it is missing. It commits only when one of these changed something. Progress
' and errors go to a caller-set Logger, and Dispose releases the ServerManager.
Imports Microsoft.Web.Administration

Public Class IISWebsiteBindingManagement
    Implements IDisposable

    ''' <summary>
    ''' Shared, so log writes from every instance are serialised, even when they target the same
    ''' listener.
    ''' </summary>
    Private Shared _logSyncLockObj As New Object
    Public Property WebServerManager() As ServerManager
    Public Property WebSite() As Site = Nothing

    Public Property Logger() As System.Diagnostics.TextWriterTraceListener


    Public Sub New(siteName As String)
        WebServerManager = New ServerManager
        WebSite = WebServerManager.Sites.Item(siteName)
    End Sub


    ''' <summary>
    ''' Returns True unless a step throws. Example with port 8080 on a site bound only to *:80: the
    ''' port 80 binding is removed, *:8080: is added, the change is committed and the call waits 2
    ''' seconds. A site already holding *:8080: and no port 80 binding is left uncommitted.
    ''' </summary>
    Public Function CheckAndAddSiteBindings(portNumber As UShort) As Boolean
        Try
            LnLog("CheckAndAddSiteBindings...")
            Log("portNumber: " & portNumber.ToString)

            ' Remove port 80 binding
            Dim idx As Integer = GetSiteBindingIndex(80)
            Dim removedBinding As Boolean = (idx <> -1)
            If idx <> -1 Then
                Log("Found target binding, remove it")
                WebSite.Bindings.RemoveAt(idx)
            End If

            ' When portNumber is 80 the binding just removed is not found here, so it is added
            ' back as a fresh port 80 binding.
            idx = GetSiteBindingIndex(portNumber)
            If idx = -1 Then
                ' found no existing port
                Dim myBinding As Binding = CreateSiteBinding(portNumber)
                WebSite.Bindings.Add(myBinding)

                OBLETRA.Utility.CV247Utility.Instance.CommitIISServerConfigChanges(WebServerManager)
                Log("new binding with port " & portNumber.ToString & " is added.")

                ' A short delay for IIS to load new config.
                System.Threading.Thread.Sleep(2000)
            ElseIf removedBinding Then
                OBLETRA.Utility.CV247Utility.Instance.CommitIISServerConfigChanges(WebServerManager)
            End If
            LogLn("CheckAndAddSiteBindings done.")
            Return True

        Catch ex As Exception
            LogException(ex)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Matches the exact string "*:port:", so a binding for the same port with a specific IP or
    ''' host name is not found. Returns -1 when nothing matches or the lookup throws.
    ''' </summary>
    Private Function GetSiteBindingIndex(ByVal portNumber As UShort) As Integer
        LnLog("GetSiteBindingIndex...")
        Log("portNumber: " & portNumber.ToString)

        Dim idx As Integer = -1

        Try
            For Each singleBinding As Binding In WebSite.Bindings
                If singleBinding.BindingInformation.Equals(CreateSiteBinding(portNumber).BindingInformation) Then
                    idx = WebSite.Bindings.IndexOf(singleBinding)
                    Exit For
                End If
            Next

            Log("port " & portNumber.ToString & " index: " & idx)
            LogLn("GetSiteBindingIndex done.")
            Return idx

        Catch ex As Exception
            LogException(ex)
            Return idx
        End Try

    End Function


    ''' <summary>
    ''' Created through the site's collection but not added to it. Callers either add it or use only
    ''' its BindingInformation for comparison.
    ''' </summary>
    Private Function CreateSiteBinding(ByVal portNumber As UShort) As Binding
        Dim binding As Binding = WebSite.Bindings.CreateElement
        binding.SetAttributeValue("protocol", "http")
        binding.SetAttributeValue("bindingInformation", "*:" & portNumber.ToString & ":")

        Return binding
    End Function


#Region " Logging "

    ''' <summary>
    ''' The four log methods differ only in where the blank line goes. Each swallows its own write
    ''' errors, so a failed write never reaches the caller.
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
        ' Disposes the ServerManager but only drops the Logger reference, leaving the listener
        ' with whoever created it.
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
