' Exchanges UTF-8 text messages between processes over a local named pipe, acting as sender
' through Send and as receiver through Listen. Send opens a new client stream for each message,
' writes it asynchronously, and blocks until the write callback signals AutoEvent or five seconds
' pass. Listen creates a single-instance, message-mode server. Each accepted connection is read to
' the end of its message and raised as PipeMessage, together with the Instance number carried in a
' NamedPipeServerStreamWrapper. The server is then replaced by a new one so the pipe keeps
' accepting clients. Failures are written to Logger instead of being thrown to callers.
Imports System.IO.Pipes
Imports System.Text

Namespace Utility
Public Class PipeClient247


    ''' <summary>
    ''' Signalled by the write callback in Send; being auto-reset, each Set releases one WaitOne and
    ''' then clears itself.
    ''' </summary>
    Public AutoEvent As New Threading.AutoResetEvent(False)
    ''' <summary>
    ''' Shared, so Send calls from every instance in the process are serialized, not only calls on
    ''' one object.
    ''' </summary>
    Private Shared ReadOnly PipSendLock As New Object()

    Public Property PipeName As String
    Public Property TimeOut As Integer
    Public Property Logger As Diagnostics.TextWriterTraceListener
    Public Property Instance As Integer
    Public Property EventSyncInvoke As System.ComponentModel.ISynchronizeInvoke

    Public Sub New(ByVal instance_ As Integer, ByVal name As String)
        PipeName = name
        TimeOut = 1000
        Me.Instance = instance_
    End Sub

    Public Event PipeMessage As DelegateMessage

    ''' <summary>
    ''' Connect waits up to the timeOut argument in milliseconds. A failed connect disposes the
    ''' stream and rethrows, and the outer Catch logs it, so callers never see the exception.
    ''' </summary>
    Public Sub Send(ByVal sendStr As String, Optional ByVal timeOut As Integer = 1000)
        SyncLock PipSendLock
            Try
                Log("PipeClient Send: " & sendStr)
                Dim pipeClient As New NamedPipeClientStream(".", Me.PipeName, PipeDirection.InOut, PipeOptions.Asynchronous)
                Try
                    pipeClient.Connect(timeOut)
                Catch
                    pipeClient.Dispose()
                    Throw
                End Try
                Log("Pipe connection established")

                Dim bytesToWrite As Byte() = Encoding.UTF8.GetBytes(sendStr)
                ' The callback releases the stream on both the success and the failure path, then
                ' sets AutoEvent so the WaitOne below stops blocking.
                pipeClient.BeginWrite(bytesToWrite, 0, bytesToWrite.Length,
                    Sub(resultAsynchWrite As IAsyncResult)
                        Try
                            pipeClient.EndWrite(resultAsynchWrite)
                            pipeClient.Flush()
                            pipeClient.Close()
                            Me.AutoEvent.Set()

                        Catch ex As Exception
                            Me.LogException(ex)
                            pipeClient.Dispose()
                            Me.AutoEvent.Set()
                        End Try

                    End Sub, pipeClient)

                Log("Waiting...")
                ' A False result means the callback did not signal within 5000 ms; this is only
                ' logged, not raised.
                Dim signaled As Boolean = AutoEvent.WaitOne(5000)
                If Not signaled Then
                    Log("Client took too long.")
                Else
                    Log("Send done.")
                End If
            Catch ex As Exception
                LogException(ex)
            End Try
        End SyncLock
    End Sub

    Public Sub Listen()
        Try

            LnLog("Listen...")
            ' Allowing one server instance means only one stream with this name exists at a time,
            ' and message mode lets the reader find message boundaries through IsMessageComplete.
            Dim pipeServer As New NamedPipeServerStream(Me.PipeName, PipeDirection.InOut, 1, PipeTransmissionMode.Message, PipeOptions.Asynchronous)

            ' The wrapper is the async state, giving the callback both the stream to finish and
            ' the Instance number to report.
            pipeServer.BeginWaitForConnection(AddressOf Me.WaitForConnectionCallBack, New NamedPipeServerStreamWrapper With {.Instance = Me.Instance, .PipeServer = pipeServer})

        Catch ex As Exception
            LogException(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Runs on the thread that completes the asynchronous wait, so PipeMessage handlers run on that
    ''' thread too.
    ''' </summary>
    Private Sub WaitForConnectionCallBack(ByVal iar As IAsyncResult)

        LnLog("WaitForConnectionCallBack...")
        Try
            ' If this cast fails, the outer Catch logs it and no replacement server is created
            ' below.
            Dim npssw As NamedPipeServerStreamWrapper = DirectCast(iar.AsyncState, NamedPipeServerStreamWrapper)
            Try
                ' Using disposes this stream before the replacement below is created, which the
                ' one-instance limit on the pipe name requires.
                Using pipeServer As NamedPipeServerStream = npssw.PipeServer
                    Log("npssw.PipeServer is casted")
                    pipeServer.EndWaitForConnection(iar)
                    Dim sMessage As String = Me.ProcessSingleReceivedMessage(pipeServer)

                    LnLog("IPC message received: " & sMessage)
                    Me.RaiseEventPipeMessage(New PipeMessageEventArgs With {.Instance = npssw.Instance, .Reply = sMessage})

                    pipeServer.Close()
                End Using
            Catch ex As Exception
                LogException(ex)
            End Try
            ' This re-arms listening for the next client. It still runs if reading or handling the
            ' message throws.
            Dim pipeServer_ As New System.IO.Pipes.NamedPipeServerStream(Me.PipeName, PipeDirection.InOut, 1, PipeTransmissionMode.Message, PipeOptions.Asynchronous)
            pipeServer_.BeginWaitForConnection(AddressOf Me.WaitForConnectionCallBack, New NamedPipeServerStreamWrapper With {.Instance = npssw.Instance, .PipeServer = pipeServer_})
        Catch ex As Exception
            LogException(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Overridable so a derived class can intercept or extend how a received message is published.
    ''' </summary>
    Protected Overridable Sub RaiseEventPipeMessage(ByVal e As PipeMessageEventArgs)
        RaiseEvent PipeMessage(e)
    End Sub

    ''' <summary>
    ''' Reads five-byte chunks until the message is complete. The Decoder keeps state between
    ''' chunks, so a multi-byte UTF-8 character split across two reads still decodes correctly. Logs
    ''' and returns Nothing when no stream is given.
    ''' </summary>
    Private Function ProcessSingleReceivedMessage(namedPipeServer As NamedPipeServerStream) As String
        LnLog("ProcessSingleReceivedMessage...")
        If namedPipeServer Is Nothing Then
            Me.LogException(New NullReferenceException("namedPipeServer has a null reference!"))
            Return Nothing
        End If

        Dim sbMessage As New StringBuilder
        Dim sText As String = String.Empty
        Dim b(5 - 1) As Byte
        Dim decoder As Decoder = Encoding.UTF8.GetDecoder()
        Do
            ' Read the request from the client.
            namedPipeServer.Read(b, 0, b.Length)
            Dim c(decoder.GetCharCount(b, 0, b.Length) - 1) As Char
            sText = New String(c, 0, decoder.GetChars(b, 0, b.Length, c, 0))
            sbMessage.Append(sText.Trim(vbNullChar))

            ' Replaces the buffer with a new zeroed one of the same five bytes. When a read fills
            ' fewer bytes, the leftover zeros decode to NUL characters that the Trim above
            ' removes. For example, "hello!" arrives as "hello", then "!" plus four zeros, which
            ' trims to "!", giving "hello!".
            ReDim b(b.Length - 1)

        Loop Until namedPipeServer.IsMessageComplete

        Return sbMessage.ToString()
    End Function

    ''' <summary>
    ''' Writes a timestamp-only line before value, separating logical steps in the log.
    ''' </summary>
    Protected Sub LnLog(ByVal value As String)
        Log(vbCrLf)
        Log(value)
    End Sub

    ''' <summary>
    ''' Prefixes the text with the current time string from CV247Utility. Does nothing when Logger
    ''' or value is Nothing.
    ''' </summary>
    Protected Sub Log(ByVal value As String)
        If Me.Logger IsNot Nothing AndAlso value IsNot Nothing Then

            Me.Logger.WriteLine(CV247Utility.Instance().NowTimeString & value)
        End If
    End Sub

    Protected Sub LogException(ByVal ex As Exception)
        If Me.Logger IsNot Nothing AndAlso ex IsNot Nothing Then
            ' The exception's ToString includes its type, message and stack trace.
            Me.Log(ex.ToString())
        End If
    End Sub
End Class

''' <summary>
''' Carries state into WaitForConnectionCallBack; Instance stays -1 unless set.
''' </summary>
Public Class NamedPipeServerStreamWrapper
    Public Instance As Integer = -1
    Public PipeServer As NamedPipeServerStream
End Class

''' <summary>
''' Payload of PipeMessage: Reply holds the decoded message text and Instance the number of the
''' listener that received it.
''' </summary>
Public Class PipeMessageEventArgs
    Inherits EventArgs

    Public Property Instance As Integer
    Public Property Reply As String
End Class
End Namespace
