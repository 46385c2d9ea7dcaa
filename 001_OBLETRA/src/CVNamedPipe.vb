' Runs a named-pipe server on its own background thread: each pass of the loop waits for a client,
' reads one message, writes a reply, disconnects, and then passes the message to the CVPipeManager
' given to the constructor. The constructor builds the connection and the thread, Start launches
' the thread, and Close stops the loop and then disposes. Dispose disconnects the pipe, waits
' briefly, and aborts the listener thread if it is still alive. Log output from every instance
' goes through one shared lock, with a timestamp prefix.
Imports System.Threading
Imports AppModule.NamedPipes

Public Class CVNamedPipe
    Implements IDisposable

    ''' <summary>
    ''' Set at the end of every Dispose call; once it is True, CheckIfDisposed makes Connect, Close,
    ''' Start and the listener throw ObjectDisposedException.
    ''' </summary>
    Private disposedValue As Boolean = False        ' To detect redundant calls
    Friend _pipeThread As Thread = Nothing
    Friend _pipeConnection As ServerPipeConnection = Nothing
    ''' <summary>
    ''' Loop flag for PipeListener, cleared only by Close and read on the listener thread.
    ''' </summary>
    Friend Listen As Boolean = True
    Private _logger As System.Diagnostics.TextWriterTraceListener = Nothing
    ''' <summary>
    ''' Shared across instances, so writes from several pipes using the same listener do not
    ''' interleave.
    ''' </summary>
    Private Shared logSyncLockObj As Object = New Object
    Private _pipeManager As CVPipeManager

    Private Property pipeManager() As CVPipeManager
        Get
            Return _pipeManager
        End Get
        Set(ByVal value As CVPipeManager)
            _pipeManager = value
        End Set
    End Property

    Public Sub New(ByVal name As String, ByVal outBuffer As UInteger, ByVal inBuffer As UInteger, ByVal maxReadBytes As Integer, ByVal secure As Boolean, ByVal logger As System.Diagnostics.TextWriterTraceListener, ByVal pm As CVPipeManager)
        _pipeConnection = New AppModule.NamedPipes.ServerPipeConnection(name, outBuffer, inBuffer, maxReadBytes, secure)
        ' The thread is only created here and nothing runs until Start; the connection must exist
        ' first because the thread name uses its native handle.
        _pipeThread = CaptureAndConvert.Utilities.ThreadFactory.CreateThread(New ThreadStart(AddressOf PipeListener))
        _pipeThread.IsBackground = True
        _pipeThread.Name = "Pipe Thread " + _pipeConnection.NativeHandle.ToString
        _logger = logger
        Me.pipeManager = pm
    End Sub

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        LnLog("Pipe:Dispose...")
        If Not Me.disposedValue Then
            Log("Dispose pipe connection...")
            If Not IsNothing(_pipeConnection) Then
                _pipeConnection.Disconnect()
                _pipeConnection.Dispose()
            End If


            ' A half-second pause between closing the pipe and checking the thread, during which a
            ' listener woken by the disconnect can finish without being aborted.
            System.Threading.Thread.Sleep(500)

            Log("Pipe connection is disposed")

            If Not IsNothing(_pipeThread) Then
                If (_pipeThread.IsAlive) Then
                    Log("_pipeThread is alive.")
                    Try
                        Log("Aborting _pipeThread...")
                        _pipeThread.Abort()
                    Catch tae As Threading.ThreadAbortException

                    Catch tse As Threading.ThreadStateException

                    Catch ex As Exception
                        LnLog("Encountered an exception in aborting _pipeThread thread.")
                    End Try
                    Log("_pipeThread is aborted.")
                End If
            End If
            LogLn("Pipe:Dispose done.")
        End If

        ' Set outside the If, so a repeated Dispose only writes its first log line and returns.
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    Private Sub CheckIfDisposed()
        If disposedValue = True Then
            Throw New ObjectDisposedException("NamedPipe")
        End If
    End Sub

    Private Sub Connect()
        Log("Wait for client to connect...")
        CheckIfDisposed()
        ' Pipe server connection begins.
        _pipeConnection.Connect()
        LnLog("Client connected.")
    End Sub

    Public Sub Close()
        LnLog("Pipe:Close...")
        System.Threading.Thread.Sleep(100)
        ' A second Close throws here, unlike a second Dispose, because this check runs before
        ' anything else.
        CheckIfDisposed()
        Listen = False
        Me.Dispose()
        LogLn("Pipe:Close done.")
    End Sub

    Private Sub PipeListener()
        Try
            LnLog("Pipe:PipeListener...")
            CheckIfDisposed()
            While Listen
                LnLog("Loop...")
                If (Listen = True) Then
                    Connect()
                End If

                ' Rechecked after the blocking Connect returns, so a client that connects after
                ' Close cleared the flag gets no reply.
                If Listen = False Then
                    Exit While
                End If

                Dim message As String = _pipeConnection.Read()
                ' A whitespace-only message gets an error reply instead of an echo, but both kinds
                ' are still passed to the manager below.
                If Not message.Trim.Equals("") Then
                    Log("New message: " + message)
                    _pipeConnection.Write("Response to: " + message)

                Else
                    _pipeConnection.Write("Error: bad request")
                    LnLog("Error: bad request")
                End If
                Log("Disconnecting client...")
                _pipeConnection.Disconnect()
                Log("Client disconnected.")
                ' The manager is notified only after the client is disconnected, so the client
                ' already has its reply when the message is processed.
                pipeManager.NotifyIPCMessage(message)
                Log("Event raised.")
            End While
        Catch ex As Threading.ThreadAbortException

        Catch ex As Exception
            LogException(ex)
        Finally
            LnLog("Exit PipeListener.")
        End Try
    End Sub

    Friend Sub Start()
        CheckIfDisposed()
        ' A thread can be started only once, so a second Start throws ThreadStateException.
        _pipeThread.Start()
    End Sub

#Region "Logging"


    ''' <summary>
    ''' Every logging method holds the shared lock, skips a missing logger or Nothing input, and
    ''' swallows write errors so that logging never throws to its caller.
    ''' </summary>
    Public Sub LogException(ByVal ex As Exception)

        SyncLock logSyncLockObj
            If Not IsNothing(_logger) AndAlso Not IsNothing(ex) Then
                Try
                    _logger.WriteLine(OBLETRA.Utility.CV247Utility.Instance().NowTimeString + ex.ToString)
                    _logger.Flush()
                Catch ex2 As Exception
                End Try
            End If
        End SyncLock
    End Sub

    Public Sub Log(ByVal msg As String)
        SyncLock logSyncLockObj
            If Not IsNothing(_logger) AndAlso Not IsNothing(msg) Then
                Try
                    _logger.WriteLine(OBLETRA.Utility.CV247Utility.Instance().NowTimeString + msg)
                    _logger.Flush()
                Catch ex As Exception
                End Try
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' LnLog writes a blank line before the entry and LogLn one after it, which brackets each Pipe:
    ''' operation in the log.
    ''' </summary>
    Public Sub LnLog(ByVal msg As String)
        SyncLock logSyncLockObj
            If Not IsNothing(_logger) AndAlso Not IsNothing(msg) Then
                Try
                    _logger.WriteLine(vbCrLf + OBLETRA.Utility.CV247Utility.Instance().NowTimeString + msg)
                    _logger.Flush()
                Catch ex As Exception
                End Try
            End If
        End SyncLock
    End Sub

    Public Sub LogLn(ByVal msg As String)
        SyncLock logSyncLockObj
            If Not IsNothing(_logger) AndAlso Not IsNothing(msg) Then
                Try
                    _logger.WriteLine(OBLETRA.Utility.CV247Utility.Instance().NowTimeString + msg + vbCrLf)
                    _logger.Flush()
                Catch ex As Exception
                End Try
            End If
        End SyncLock
    End Sub

#End Region

End Class
