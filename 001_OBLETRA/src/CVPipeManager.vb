Imports System.IO

''' <summary>
''' Runs one CVNamedPipe server on the given pipe name and raises IPCMsgReceivedEvent for every message a client
''' sends. Construct it, set LogDirectory, then call Initialize; Stop closes the pipe.
''' </summary>
Public Class CVPipeManager
    Implements IDisposable

    Private Const OUT_BUFFER As UInteger = 512
    Private Const IN_BUFFER As UInteger = 512
    Private Const MAX_READ_BYTES As Integer = 5000

    Private _pipe As CVNamedPipe = Nothing
    Private _logger As TextWriterTraceListener = Nothing
    Private disposedValue As Boolean = False

    Public Event IPCMsgReceivedEvent(ByVal msg As String)

    Public ReadOnly Property PipeName As String

    ''' <summary>
    ''' Where the pipe's log file (named after the pipe) is written; Nothing writes no log.
    ''' </summary>
    Public Property LogDirectory As DirectoryInfo

    Public Sub New(ByVal name As String)
        PipeName = name
    End Sub

    ''' <summary>
    ''' Creates the pipe server and starts its listening thread.
    ''' </summary>
    Public Sub Initialize()
        If Not IsNothing(LogDirectory) Then
            If Not LogDirectory.Exists Then LogDirectory.Create()
            _logger = New TextWriterTraceListener(Path.Combine(LogDirectory.FullName, PipeName & ".log"))
        End If
        _pipe = New CVNamedPipe(PipeName, OUT_BUFFER, IN_BUFFER, MAX_READ_BYTES, False, _logger, Me)
        _pipe.Start()
    End Sub

    ''' <summary>
    ''' Called by the pipe server with each message it received.
    ''' </summary>
    Public Sub NotifyIPCMessage(ByVal msg As String)
        RaiseEvent IPCMsgReceivedEvent(msg)
    End Sub

    Public Sub [Stop]()
        If Not IsNothing(_pipe) Then
            _pipe.Close()
            _pipe = Nothing
        End If
    End Sub

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not disposedValue AndAlso disposing Then
            [Stop]()
            If Not IsNothing(_logger) Then
                _logger.Close()
                _logger = Nothing
            End If
        End If
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
