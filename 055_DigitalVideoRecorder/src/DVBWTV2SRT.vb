' Converts a recorded WTV file by building a ConvertGraph from GraphCreator and blocking the
' caller until the graph reports completion or failure. Start creates the output folder, builds
' the graph, attaches the failure, event and completion callbacks, starts it, and then waits in
' BlockAndWait on exitEvent. Both the failure and the completion callback release that wait
' through ExitProcess. A failure is kept in _conversionFailure and rethrown by Start once the wait
' ends. The graph's own logging is torn down after the wait, or in Start's handler if the wait was
' never reached. All logging is forwarded to the shared DVRUtility log.
Imports ElvaRia.Components.MediaEditor.VideoConversion
Imports System.IO
Imports System.IO.File
Imports OBLETRA.Utility
Imports CaptureAndConvert
Imports CaptureAndConvert.Graphs
Imports CaptureAndConvert.Utilities

Public Class DVBWTV2SRT

#Region "Member Variables"
    ''' <summary>
    ''' Held only between Start and the end of the wait; the callbacks below are attached to it.
    ''' </summary>
    Private _convertGraph As ConvertGraph
    ''' <summary>
    ''' Written by the failure callback before it releases the wait, and read by Start after the
    ''' wait, so Start can tell failure from completion.
    ''' </summary>
    Private _conversionFailure As Exception
    ''' <summary>
    ''' Guards exitEvent so that ExitProcess can never Set the event while BlockAndWait is closing
    ''' it.
    ''' </summary>
    Private ReadOnly _exitLock As New Object()
#End Region

#Region "Properties"
    Private _InputWTVFileFullPath As String
    Public Property InputWTVFileFullPath() As String
        Get
            Return _InputWTVFileFullPath
        End Get
        Set(ByVal value As String)
            _InputWTVFileFullPath = value
        End Set
    End Property

    Private _OutputSRTFileFullPath As String
    Public Property OutputSRTFileFullPath() As String
        Get
            Return _OutputSRTFileFullPath
        End Get
        Set(ByVal value As String)
            _OutputSRTFileFullPath = value
        End Set
    End Property

    Private _SplicePoints() As Long
    Public Property SplicePoints() As Long()
        Get
            Return _SplicePoints
        End Get
        Set(ByVal value As Long())
            _SplicePoints = value
        End Set
    End Property

    Private _DesiredChapters() As Boolean
    Public Property DesiredChapters() As Boolean()
        Get
            Return _DesiredChapters
        End Get
        Set(ByVal value As Boolean())
            _DesiredChapters = value
        End Set
    End Property

    Private _IsAlertService As Boolean = False
    Public Property IsAlertService() As Boolean
        Get
            Return _IsAlertService
        End Get
        Set(ByVal value As Boolean)
            _IsAlertService = value
        End Set
    End Property

    Private _CVLogger As System.Diagnostics.TextWriterTraceListener
    Public Overloads Property CVLogger() As System.Diagnostics.TextWriterTraceListener
        Get
            Return _CVLogger
        End Get
        Set(ByVal value As System.Diagnostics.TextWriterTraceListener)
            _CVLogger = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Only logs the settings, so the properties must be assigned first; SplicePoints and
    ''' DesiredChapters must not be Nothing, because the string helpers loop over them with For
    ''' Each.
    ''' </summary>
    Public Sub Init()
        LnLog("Init...")
        Log("Source WTV file: " & InputWTVFileFullPath & vbCrLf & "Output SRT file: " & OutputSRTFileFullPath & vbCrLf & _
            "Splice points: " & GetSplicePointsString(SplicePoints) & vbCrLf & "Desired chapters: " & GetDesiredChaptersString(DesiredChapters))
        LogLn("Init done.")
    End Sub

    Public Sub Start()
        Dim waited As Boolean = False
        Try
            LnLog("Start...")
            ' The destination is the output file's folder with a trailing backslash, e.g.
            ' "C:\out\a.srt" gives "C:\out\".
            Dim destinationDir As String = Path.GetDirectoryName(OutputSRTFileFullPath) & "\"
            If Not Directory.Exists(destinationDir) Then
                Directory.CreateDirectory(destinationDir)
            End If
            ' WTV is normally sourced from set-top-box TV recording.
            _convertGraph = GraphCreator.CreateConvertGraph(CaptureAndConvert.ApplicationSource.ElvaRia247Player, CaptureAndConvert.VideoContainerType.wtv, SplicePoints, False, DesiredChapters, InputWTVFileFullPath, destinationDir)
            _convertGraph.Build()

            ' The callbacks are attached before the graph is started, so a failure or completion
            ' raised by Start is not missed.
            _convertGraph.FailureCallback = New OnFailure(AddressOf OnConversionFailure)
            _convertGraph.EventCallback = New OnEvent(AddressOf OnConversionEvent)
            _convertGraph.CompleteCallback = New OnComplete(AddressOf OnConversionComplete)
            _convertGraph.Start()
            ' Set before the wait because BlockAndWait does the cleanup itself; the handler below
            ' cleans up only when the exception came before the wait.
            waited = True
            BlockAndWait()
            If _conversionFailure IsNot Nothing Then
                ' The graph's exception becomes the InnerException, so callers see both the
                ' wrapper message and the original cause.
                Throw New Exception("Conversion failed.", _conversionFailure)
            End If
            LogLn("Start done.")
        Catch ex As Exception
            LnLog("Encountered an excpetion in Start." & vbCrLf & ex.ToString())
            If Not waited Then
                Logger.Remove247CaptureLogFile()
                CV247Utility.Instance().Dispose()
                CV247Utility.CloseLogFileAndRemoveFromTraceListener(CVLogger)
                CVLogger = Nothing
            End If
            ' A bare Throw rethrows the caught exception with its stack trace kept.
            Throw
        End Try
    End Sub

    Private Sub OnConversionFailure(ByVal ex As Exception)
        Try
            LnLog("OnConversionFailure...")
            Log(ex.ToString())
            ' This is stored before ExitProcess so the value is already set when Start wakes up
            ' and checks it.
            _conversionFailure = ex
            ' Failure releases the wait in the same way as completion; Start then throws
            ' with the recorded failure.
            ExitProcess()
            LogLn("OnConversionFailure DONE.")
        Catch threadEx As System.Threading.ThreadAbortException
            '' Seems we should do nothing for ThreadAbortException!  Otherwise the exception is left unhandled and application will exit!
        Catch excep As Exception
            Log(excep.ToString())
        End Try
    End Sub
    ''' <summary>
    ''' Graph events are accepted but ignored; only failure and completion affect the wait.
    ''' </summary>
    Private Sub OnConversionEvent(ByVal code As Integer, ByVal param1 As Integer, ByVal param2 As Integer)
    End Sub
    Private Sub OnConversionComplete()
        Try
            LnLog("OnConversionComplete...")
            ExitProcess()
            LogLn("OnConversionComplete DONE.")
        Catch excep As Exception
            Log(excep.ToString())
        End Try
    End Sub

    Public Sub BlockAndWait()
        LnLog("BlockAndWait...")
        ' There is no timeout, so Start returns only after a callback calls ExitProcess.
        exitEvent.WaitOne()
        SyncLock _exitLock
            ' Because the event is cleared here, each instance can wait only once, and later
            ' ExitProcess calls find Nothing.
            exitEvent.Close()
            exitEvent = Nothing
        End SyncLock
        LogLn("BlockAndWait DONE.")

        ' This cleanup runs after both success and failure, which is why Start skips it once
        ' waited is True.
        Logger.Remove247CaptureLogFile()
        CV247Utility.Instance().Dispose()
        CV247Utility.CloseLogFileAndRemoveFromTraceListener(CVLogger)
        CVLogger = Nothing
    End Sub

    ''' <summary>
    ''' A manual-reset event that starts unsignaled and stays signaled once Set, so a callback that
    ''' fires before the wait begins still releases it.
    ''' </summary>
    Protected exitEvent As New System.Threading.ManualResetEvent(False)
    ''' <summary>
    ''' Set under a lock; BlockAndWait closes and clears it after the wait, so a later call
    ''' finds Nothing and does nothing.
    ''' </summary>
    Public Overridable Sub ExitProcess()
        SyncLock _exitLock
            If Not IsNothing(exitEvent) Then
                exitEvent.Set()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Joins the values with colons, e.g. {100, 250} gives "100:250"; an empty array gives an empty
    ''' string.
    ''' </summary>
    Public Function GetSplicePointsString(ByVal spList() As Long) As String
        Dim strSP As String = String.Empty
        For Each sp As Long In spList
            strSP &= sp & ":"
        Next
        If Not String.IsNullOrEmpty(strSP) Then
            ' Removes the trailing colon left by the loop.
            strSP = strSP.Substring(0, strSP.Length - 1)
        End If
        Return strSP
    End Function
    Public Function GetDesiredChaptersString(ByVal dcList() As Boolean) As String
        Dim strDC As String = String.Empty
        ' Each Boolean is concatenated as its text form, so {True, False} gives "True:False".
        For Each dc As Boolean In dcList
            strDC &= dc & ":"
        Next
        If Not String.IsNullOrEmpty(strDC) Then
            strDC = strDC.Substring(0, strDC.Length - 1)
        End If
        Return strDC
    End Function

    '' Implement non-static functions as semi-static
    Public Overloads Sub Log(ByVal msg As String)
        DVRUtility.Log(msg)
    End Sub
    Public Overloads Sub LnLog(ByVal msg As String)
        DVRUtility.LnLog(msg)
    End Sub
    Public Overloads Sub LogLn(ByVal msg As String)
        DVRUtility.LogLn(msg)
    End Sub

    ''' <summary>
    ''' Builds a bracketed prefix from the current long time, then the short date in the current
    ''' culture, followed by a space.
    ''' </summary>
    Private Function NowTimeString() As String
        Return "[" & Now.ToLongTimeString() & ", " & Now.ToShortDateString() & "] "
    End Function

End Class
