' Watches the library database file and raises DataChanged when the file has been written. Two
' paths feed one thread-pool wait: a FileSystemWatcher sets the signal handle shortly after a
' write, and the wait's repeating timeout polls the file's last write time.
' StartMonitoringDatabaseFile must be called to register the wait. RaiseDataChangedEvent must also
' be set to True, because the constructor turns it off.
Imports ElvaRiaPackageUtil

Friend Class CvLibraryDatabaseChangeMonitor
  Inherits CvController

  ''' <summary>
  ''' Wait timeout in milliseconds (36 seconds), which is also the lower bound for the
  ''' registry-configured rate.
  ''' </summary>
  Private Const MONITOR_WAIT_TIME As Integer = 36000

  ''' <summary>
  ''' 1 while a watcher event is being handled and 0 otherwise; changed only through Interlocked.
  ''' </summary>
  Private fileUpdateSignalLock As Integer = 0

  Private filePath As String
  Private fileChangeTime As Long
  Private fileChanged As Boolean
  Private refreshRate As Integer

  Private databaseFileWatcher As IO.FileSystemWatcher

  Public Sub New()
    Me.filePath = CvState.GetCurrentState.DatabaseFilePath

    Dim fi As New IO.FileInfo(filePath)
    Me.fileChangeTime = fi.LastWriteTime.Ticks
    Me.fileChanged = False

    Me.refreshRate = GetLibraryDataRefreshRate()

    Me.databaseFileWatcher = New IO.FileSystemWatcher()
    Me.databaseFileWatcher.Path = IO.Path.GetDirectoryName(filePath)
    Me.databaseFileWatcher.NotifyFilter = IO.NotifyFilters.LastWrite
    ' The watcher covers every file with the database's extension in its folder;
    ' OnDatabaseFileChanged then filters for the database path itself.
    Me.databaseFileWatcher.Filter = "*" + IO.Path.GetExtension(filePath)

    Me.RaiseDataChangedEvent = False

    AddHandler databaseFileWatcher.Changed, AddressOf OnDatabaseFileChanged
    databaseFileWatcher.EnableRaisingEvents = True

  End Sub

  Public Event DataChanged As EventHandler

  Private _RaiseDataChangedEvent As Boolean
  Public Property RaiseDataChangedEvent() As Boolean
    Get
      Return _RaiseDataChangedEvent
    End Get

    Set(ByVal value As Boolean)
      _RaiseDataChangedEvent = value
    End Set
  End Property

  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    If Not Me.blDisposed Then
      Try
        If Me.databaseFileWatcher IsNot Nothing Then
          Me.databaseFileWatcher.EnableRaisingEvents = False
          Me.databaseFileWatcher.Dispose()
          Me.databaseFileWatcher = Nothing
        End If
      Catch
      End Try
      ' Unregisters the wait only on the first disposal, after the watcher has stopped raising
      ' events.
      Me.StopMonitoringDatabaseFile()
    End If
    MyBase.Dispose(disposing)
  End Sub

  Public Sub StartMonitoringDatabaseFile()
    ' The wait repeats until it is unregistered, calling back either when the handle is signaled
    ' or after refreshRate milliseconds without a signal.
    Me.RegisteredWaitHandle = Threading.ThreadPool.RegisterWaitForSingleObject(Me.SignalHandle, _
                                                                     AddressOf Me.WaitForLibraryFileChangesCallbackOrTimeout, _
                                                                     Me, _
                                                                     Me.refreshRate, _
                                                                     False)

  End Sub

  Public Sub StopMonitoringDatabaseFile()
    If Me.RegisteredWaitHandle IsNot Nothing Then
      Me.RegisteredWaitHandle.Unregister(Nothing)
    End If
  End Sub

  Private Sub OnDataChanged(ByVal e As EventArgs)
    If Me.RaiseDataChangedEvent Then
      RaiseEvent DataChanged(Me, e)
    End If
  End Sub

  Private Function GetLibraryDataRefreshRate() As Integer
    Dim key As String = "SOFTWARE\ElvaRia\ElvaRia Home"

    Using pk As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(key, False)
      If pk IsNot Nothing Then
        Dim waitTime As Object = pk.GetValue("LibraryDataRefreshRate")
        Dim tempNumber As Integer = 0
        If waitTime IsNot Nothing AndAlso Int32.TryParse(waitTime.ToString, tempNumber) Then
          ' Only values above the default are used: 60000 is returned as is, while 20000 or a
          ' non-numeric value falls back to 36000.
          If tempNumber > MONITOR_WAIT_TIME Then
            Return tempNumber
          End If
        End If
      End If
    End Using

    Return MONITOR_WAIT_TIME
  End Function

  Private Sub OnDatabaseFileChanged(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs)
    Try
      ' Events that arrive while another is being handled are dropped rather than queued; this
      ' includes the two-second sleep, which runs with the lock still held.
      If Threading.Interlocked.CompareExchange(fileUpdateSignalLock, 1, 0) = 0 Then
        Try
          If String.Compare(filePath, e.FullPath, True) = 0 Then
            System.Threading.Thread.Sleep(2000)
            Me.SignalHandle.Set()
          End If
        Finally
          Threading.Interlocked.Exchange(fileUpdateSignalLock, 0)
        End Try
      End If
    Catch ex As Exception

    End Try
  End Sub

  Private Sub WaitForLibraryFileChangesCallbackOrTimeout(ByVal state As Object, ByVal timeout As Boolean)
    Try
      Dim fileUpdated As Boolean = False

      ' On timeout, a changed write time is only recorded; the event is raised at the next timeout
      ' that finds the time unchanged. For example, at the default rate, a write noticed at one
      ' timeout is reported 36 seconds later if nothing else was written.
      If timeout Then
        Dim fi As New IO.FileInfo(filePath)
        Dim fileUpdateTime As Long = fi.LastWriteTime.Ticks

        If Me.fileChangeTime <> fileUpdateTime Then
          Me.fileChanged = True
          Me.fileChangeTime = fileUpdateTime
        ElseIf Me.fileChanged Then
          fileUpdated = True
          Me.fileChanged = False
        End If
      Else
        ' A signal from the watcher raises the event at once but leaves fileChangeTime unchanged,
        ' so the next timeout still records that write.
        fileUpdated = True
      End If

      If fileUpdated Then
        OnDataChanged(EventArgs.Empty)
      End If
    Catch tae As Threading.ThreadAbortException
      Throw tae
    Catch ex As Exception
    End Try
  End Sub

End Class
