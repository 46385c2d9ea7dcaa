Imports System.IO
Imports System.IO.Pipes
Imports System.Text
Imports System.Threading
Imports AppModule.NamedPipes
Imports OBLETRA
Imports OBLETRA.Utility
Imports Xunit

Namespace OBLETRATests

    ''' <summary>24-7 named-pipe IPC over System.IO.Pipes (byte mode).</summary>
    Public Class PipeTests

        <Fact>
        Public Sub PipeManagerAnswersClientAndRaisesItsMessage()
            Dim name = "CVDVR_RecordingService_Test" & Guid.NewGuid().ToString("N").Substring(0, 8)
            Dim logDir As New DirectoryInfo(Path.Combine(Path.GetTempPath(), name))
            Dim received As String = Nothing
            Dim gotMessage As New ManualResetEvent(False)
            Using manager As New CVPipeManager(name) With {.LogDirectory = logDir}
                AddHandler manager.IPCMsgReceivedEvent, Sub(msg)
                                                            received = msg
                                                            gotMessage.Set()
                                                        End Sub
                manager.Initialize()

                Using client As New ClientPipeConnection(name, ".")
                    client.Connect()
                    client.Write(CV247IPCMessage.OBLETRA_T2S_IPC_CREATED)
                    Assert.Equal("Response to: OBLETRA::IPCCreated", client.Read())
                End Using
                Assert.True(gotMessage.WaitOne(5000))
                Assert.Equal("OBLETRA::IPCCreated", received)
                manager.Stop()
            End Using
            Assert.Contains("New message: OBLETRA::IPCCreated", File.ReadAllText(Path.Combine(logDir.FullName, name & ".log")))
            logDir.Delete(True)
        End Sub

        <Fact>
        Public Sub PipeClientSendsUtf8TextToPipeServer()
            Dim name = "CVPIPE_Test" & Guid.NewGuid().ToString("N").Substring(0, 8)
            Using server As New NamedPipeServerStream(name, PipeDirection.InOut, 1, PipeTransmissionMode.Byte, PipeOptions.Asynchronous)
                Dim reader = Tasks.Task.Run(Function()
                                                server.WaitForConnection()
                                                Using text As New StreamReader(server, Encoding.UTF8)
                                                    Return text.ReadToEnd()
                                                End Using
                                            End Function)

                Call New PipeClient247(1, name).Send("CVDVR::StopCapture#1", 5000)

                Assert.True(reader.Wait(5000))
                Assert.Equal("CVDVR::StopCapture#1", reader.Result)
            End Using
        End Sub

    End Class

End Namespace
