' Runs one conversion graph to its end and turns its asynchronous completion into a blocking call.
' Each RunGraph call creates a fresh executor whose wait event is released by whichever comes
' first: the graph's complete callback, its failure callback, or a thread-pool watcher that
' reports progress and fails a run whose progress stays unchanged for five minutes. A failure is
' stored and rethrown on the caller's thread. StopGraph stops a graph through a separate executor
' of its own.
#Region "Imports"

Imports System
Imports System.Threading

Imports CaptureAndConvert
Imports CaptureAndConvert.Graphs

Imports ElvaRia.Components.Configuration

#End Region

Namespace VideoConversion

    Public Class GraphExecutor

        Public Sub New()

            MyBase.New()
        End Sub

#Region "Helper Class"

        ''' <summary>
        ''' Released by whichever of completion, failure or stop comes first. ExitProcess then
        ''' clears it, so any later signal does nothing, and the waiter closes it.
        ''' </summary>
        Protected exitEvent As New ManualResetEvent(False)

        ''' <summary>
        ''' Holds the last failure passed to OnGraphFailed; InnerRunGraph throws it once the wait
        ''' ends.
        ''' </summary>
        Private _error As Exception

#End Region

#Region "Public Functions"

        ''' <summary>
        ''' Blocks the caller until the graph completes, fails or stalls; a new executor per call
        ''' gives each run its own event and error.
        ''' </summary>
        <CLSCompliant(False)> _
        Public Shared Sub RunGraph(ByVal graph As ConvertGraph, ByVal services As System.IServiceProvider)
            Dim exeProcessor As New GraphExecutor()
            exeProcessor.InnerRunGraph(graph, services)
        End Sub

        ''' <summary>
        ''' Its ExitProcess sets only this new executor's event, not the one a RunGraph call is
        ''' waiting on.
        ''' </summary>
        <CLSCompliant(False)> _
        Public Shared Sub StopGraph(ByVal graph As ConvertGraph)
            Dim exeProcessor As New GraphExecutor()
            exeProcessor.InnerStopGraph(graph)
        End Sub

#End Region

#Region "Private Functions"

        <CLSCompliant(False)> _
        Private Sub InnerStopGraph(ByVal graph As ConvertGraph)
            graph.Stop()

            ExitProcess()
        End Sub

        <CLSCompliant(False)> _
        Private Sub InnerRunGraph(ByVal graph As ConvertGraph, ByVal services As System.IServiceProvider)
            Dim monitor As IProgressMonitor
            Dim msgSvr As IMessageService
            Dim statusBar As IStatusBarService

            monitor = CType(services.GetService(GetType(IProgressMonitor)), IProgressMonitor)
            msgSvr = CType(services.GetService(GetType(IMessageService)), IMessageService)
            statusBar = CType(services.GetService(GetType(IStatusBarService)), IStatusBarService)

            ' Callbacks are attached before Build and Start so no report from the graph is missed.
            graph.FailureCallback = AddressOf OnGraphFailed
            graph.CompleteCallback = AddressOf OnConversionComplete

            graph.Build()

            ' A graph stopped during Build is never started, and the call returns without waiting
            ' or throwing.
            If graph.IsStopping Then Return

            graph.Start()
            ' The watcher gets the same services on a pool thread while this thread blocks below.
            ThreadPool.QueueUserWorkItem(AddressOf Me.UpdateTranscodingProgress, New DataWrapper(graph, services))
            BlockAndWait()

            ' Rethrowing here carries a failure from a graph or watcher thread to the RunGraph
            ' caller.
            If _error IsNot Nothing Then Throw _error
        End Sub

        ''' <summary>
        ''' Runs on graph or watcher threads; any exception from ExitProcess is swallowed so it
        ''' cannot escape there.
        ''' </summary>
        Private Sub OnGraphFailed(ByVal ex As Exception)
            Try
                _error = ex
                ExitProcess()
            Catch
            End Try
        End Sub

        Private Sub OnConversionComplete()
            Try
                ExitProcess()
            Catch
            End Try
        End Sub

        Private Sub OnTranscodeProgress(ByVal value As Double)
        End Sub

        ''' <summary>
        ''' Wrapped data used as parameter to UpdateTranscodingProgress.
        ''' </summary>
        Private Class DataWrapper
            Public transcodeGgraph As ConvertGraph
            Public svrProvider As IServiceProvider

            Public Sub New(ByVal graph As ConvertGraph, ByVal services As IServiceProvider)
                transcodeGgraph = graph
                svrProvider = services
            End Sub
        End Class

#End Region

#Region "Thread Functions"

        ''' <summary>
        ''' Update the progress of the video procesing.
        ''' </summary>
        Protected Sub UpdateTranscodingProgress(ByVal obj As Object)
            Dim msgSvr As IMessageService = Nothing
            Dim transcodeGgraph As ConvertGraph = Nothing

            Try

                Dim data As DataWrapper = CType(obj, DataWrapper)
                transcodeGgraph = data.transcodeGgraph
                Dim svrProvider As IServiceProvider = data.svrProvider

                Dim monitor As IProgressMonitor = CType(svrProvider.GetService(GetType(IProgressMonitor)), IProgressMonitor)
                msgSvr = CType(svrProvider.GetService(GetType(IMessageService)), IMessageService)

                If msgSvr IsNot Nothing Then msgSvr.WriteLine("Video transcoding graph is started.")

                ' Holds the last reported fraction so output is written only when it changes.
                Dim previousProgress As Double = 0
                If Not monitor Is Nothing Then
                    ' The monitor takes percent, so the 0 to 1 progress is scaled by 100 below;
                    ' e.g. 0.427 shows as 43.
                    monitor.Minimum = 0
                    monitor.Maximum = 100
                End If

                ' This wait for the Running state has no timeout, unlike the loop below, but it
                ' ends once the run has already been released.
                While transcodeGgraph.State <> GraphState.Running AndAlso exitEvent IsNot Nothing
                    Threading.Thread.Sleep(300)
                End While

                If msgSvr IsNot Nothing Then msgSvr.WriteLine("graph state: " + transcodeGgraph.State.ToString())

                Dim previousCheckPointTime As DateTime = DateTime.Now
                ' The stall timer restarts on every progress change, so five minutes at one value
                ' fails the run even while the graph reports Running.
                Dim maxWaitTime As New TimeSpan(0, 5, 0)   ' max wait time - 5 minutes

                ' Polls every 200 ms and stops as soon as the state is anything other than
                ' Running.
                While transcodeGgraph.State = GraphState.Running
                    Threading.Thread.Sleep(200)

                    If transcodeGgraph.Progress <> previousProgress Then
                        If Not monitor Is Nothing Then monitor.Value = CInt(transcodeGgraph.Progress * 100)
                        If msgSvr IsNot Nothing Then msgSvr.WriteLine("Progress " & CInt(transcodeGgraph.Progress * 100))

                        previousProgress = transcodeGgraph.Progress

                        ' reset timer
                        previousCheckPointTime = DateTime.Now
                    Else

                        If DateTime.Now - previousCheckPointTime > maxWaitTime Then
                            If msgSvr IsNot Nothing Then msgSvr.WriteLine("Convert graph has not respond for 5 minutes.")
                            ' Releases RunGraph with a timeout error; the Finally block then stops
                            ' the graph.
                            OnGraphFailed(New Exception("Convert graph has not respond for 5 minutes."))
                            Exit While
                        End If

                    End If
                End While

            Catch ex As Exception
                If Not IsNothing(msgSvr) Then
                    msgSvr.WriteLine(ex.ToString())
                End If

                ' Any exception here, including a failed cast of obj, becomes the run's error.
                OnGraphFailed(ex)

            Finally

                If Not (IsNothing(transcodeGgraph)) Then
                    ' The graph is stopped on every exit from the watcher once it has been read,
                    ' including after normal completion.
                    transcodeGgraph.Stop()
                End If

            End Try
        End Sub

#End Region

#Region "Syncronization"

        Protected Sub BlockAndWait()
            ' A local copy is used because ExitProcess may already have cleared the field; in that
            ' case the event was set earlier and the wait is skipped.
            Dim ev As ManualResetEvent = exitEvent
            If ev IsNot Nothing Then
                ev.WaitOne()
                ev.Close()
            End If
        End Sub

        ''' <summary>
        ''' The event is taken out of the field before Set, so repeated calls do nothing. The
        ''' waiter closes it once released.
        ''' </summary>
        Protected Sub ExitProcess()
            ' The atomic swap lets the complete callback, the failure callback and the watcher
            ' race here while only one of them sets the event.
            Dim ev As ManualResetEvent = Interlocked.Exchange(exitEvent, Nothing)
            If Not IsNothing(ev) Then
                ev.Set()
            End If
        End Sub

#End Region

    End Class

End Namespace
