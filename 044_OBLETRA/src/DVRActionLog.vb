' Keeps one shared logger holding two trace listeners, a service log and a recording log, each
' backed by a text file named by timestamp. Callers create a log, write through LnLog, Log, LogLn
' or LogException with the listener to use, and then close it. Every write is serialized on one
' shared lock and flushed at once. Creating the service log also hooks the AppDomain's
' unhandled-exception event so such exceptions are written to it, and closing it unhooks that
' handler first.
Imports System
Imports System.IO
Imports System.Diagnostics

Imports OBLETRA.Utility

Public Class DVRActionLog

    Private Shared _logger As DVRActionLog
    Private _ServiceLog As TextWriterTraceListener
    Private _RecordingLog As TextWriterTraceListener
    Private Shared _logSyncObj As Object = New Object()


    Public Property ServiceLog() As TextWriterTraceListener
        Get
            Return _ServiceLog
        End Get
        Set(ByVal value As TextWriterTraceListener)
            _ServiceLog = value
        End Set
    End Property

    Public Property RecordingLog() As TextWriterTraceListener
        Get
            Return _RecordingLog
        End Get
        Set(ByVal value As TextWriterTraceListener)
            _RecordingLog = value
        End Set
    End Property


    ''' <summary>
    ''' Creates the single instance on the first call and returns the same one afterwards.
    ''' </summary>
    Public Shared Function Instance() As DVRActionLog
        If IsNothing(_logger) Then _logger = New DVRActionLog()
        Return _logger
    End Function


    Public Sub CreateServiceLog(ByVal logBaseName As String)
        ServiceLog = CreateLogTextTraceListener(logBaseName)

        ' The handler is added after ServiceLog is set, so an exception raised right away is
        ' recorded.
        AddExceptionHandler()
    End Sub

    Public Sub CloseServiceLog()
        ' The handler is removed before the listener closes; while ServiceLog is Nothing, the
        ' write methods would skip it anyway.
        RemoveExceptionHandler()

        CV247Utility.CloseLogFileAndRemoveFromTraceListener(ServiceLog)
        ServiceLog = Nothing
    End Sub

    Public Sub CreateLog()
        RecordingLog = CreateLogTextTraceListener("DVR_Recording_log")
    End Sub

    Public Sub CloseLog()
        CV247Utility.CloseLogFileAndRemoveFromTraceListener(RecordingLog)
        RecordingLog = Nothing
    End Sub

    Public Sub LogException(ByVal twtl As TextWriterTraceListener, ByVal ex As Exception)
        SyncLock _logSyncObj
            ' A null listener, such as a closed log, or a null exception is silently ignored.
            If Not IsNothing(twtl) AndAlso Not IsNothing(ex) Then
                twtl.WriteLine(ControlChars.CrLf & CV247Utility.Instance().NowTimeString & "Encountered an exception:" & ControlChars.CrLf & ex.ToString())
                twtl.Flush()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Starts the entry with a line break so it stands apart from the previous one; Log adds no
    ''' break and LogLn adds one after the message.
    ''' </summary>
    Public Sub LnLog(ByVal twtl As TextWriterTraceListener, ByVal msg As String)
        SyncLock _logSyncObj
            If Not IsNothing(twtl) AndAlso Not IsNothing(msg) Then
                twtl.WriteLine(ControlChars.CrLf & CV247Utility.Instance().NowTimeString & msg)
                twtl.Flush()
            End If
        End SyncLock
    End Sub

    Public Sub Log(ByVal twtl As TextWriterTraceListener, ByVal msg As String)
        SyncLock _logSyncObj
            If Not IsNothing(twtl) AndAlso Not IsNothing(msg) Then
                twtl.WriteLine(CV247Utility.Instance().NowTimeString & msg)
                twtl.Flush()
            End If
        End SyncLock
    End Sub

    Public Sub LogLn(ByVal twtl As TextWriterTraceListener, ByVal msg As String)
        SyncLock _logSyncObj
            If Not IsNothing(twtl) AndAlso Not IsNothing(msg) Then
                twtl.WriteLine(CV247Utility.Instance().NowTimeString & msg & ControlChars.CrLf)
                twtl.Flush()
            End If
        End SyncLock
    End Sub

#Region "Others"

    Private Sub AddExceptionHandler()
        Dim ad As AppDomain = System.AppDomain.CurrentDomain

        AddHandler ad.UnhandledException, AddressOf WriteUnhandledException
    End Sub

    Private Sub RemoveExceptionHandler()
        Dim ad As AppDomain = System.AppDomain.CurrentDomain

        RemoveHandler ad.UnhandledException, AddressOf WriteUnhandledException
    End Sub

    Private Function CreateLogTextTraceListener(ByVal logBaseName As String) As TextWriterTraceListener
        ' create log folder if not exist
        Dim dvrServiceLogDir As DirectoryInfo = CV247Utility.Instance.GetDVRServiceLogDirectoryInfo()
        If Not dvrServiceLogDir.Exists Then dvrServiceLogDir.Create()

        ' set name of log file
        Dim formatString As String = "yyyy.MM.dd.HH.mm.ss.fff-dddd dd MMMM yyyy"
        ' The format starts with year, month, day, hour, minute, second and milliseconds in fixed
        ' widths, so file names sort by creation time, followed by the weekday and long date; the
        ' base name and .txt are then appended.
        Dim FileName As String = DateTime.Now.ToString(formatString)
        FileName = IO.Path.Combine(dvrServiceLogDir.FullName, FileName & "_" & logBaseName & ".txt")

        Return CV247Utility.CreateLogFileAndAddToTraceListener(FileName)
    End Function

    Private Sub WriteUnhandledException(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        ' Sets the configured culture so the timestamp is formatted the same way as in other log
        ' entries.
        Threading.Thread.CurrentThread.CurrentCulture = CV247Utility.Instance().CVCultureInfo.DotNetCultureInfo

        ' ThreadAbortException is skipped, and objects that are not Exceptions are logged through
        ' ToString.
        If Not TypeOf e.ExceptionObject Is Threading.ThreadAbortException Then
            LnLog(ServiceLog, "An unhandled exception catched.")
            If TypeOf e.ExceptionObject Is Exception Then
                LogException(ServiceLog, e.ExceptionObject)
            Else
                LnLog(ServiceLog, e.ExceptionObject.ToString())
            End If
        End If
    End Sub

#End Region

End Class
