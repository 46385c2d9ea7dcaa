' Converts a .dvr-ms recording to AVI in one or two passes. The first pass runs the graph built
' from the context. Unless that graph is splicing a single chapter, a second pass re-converts the
' first pass's single output file into the final AVI files. It uses the split points and chapter
' choices the first graph produced, then deletes that intermediate file. Progress is split between
' the passes through a child service container, and Stop ends whichever graph is running.
Option Strict On
Option Explicit On

Imports System.ComponentModel.Design
Imports System.IO

Imports CaptureAndConvert
Imports CaptureAndConvert.Graphs

Namespace VideoConversion
    Public Class Dvrms2AviConverter
        Implements IVideoConverter

        Private IsError As Boolean = False

        Private _context As ConversionContext
        ''' <summary>
        ''' _dvrmsGraph is the first pass and _aviGraph the second. Run creates both, and Dispose
        ''' releases them.
        ''' </summary>
        Private _dvrmsGraph As DVRMS2AVIConvertGraph
        Private _aviGraph As ConvertGraph
        Private _stopRequested As Boolean = False

        Public Sub New(ByVal context As ConversionContext)
            _context = context
        End Sub

        Public Event Completed(ByVal sender As Object, ByVal e As EventArgs) Implements IVideoConverter.Completed
        Public Event FatalError(ByVal sender As Object, ByVal e As EventArgs) Implements IVideoConverter.FatalError

        ''' <summary>
        ''' Set only when Run finishes: to the second pass's outputs, or to the first pass's single
        ''' output.
        ''' </summary>
        Private _outputFileNames As String()

        Public ReadOnly Property OutputFileNames() As String() Implements IVideoConverter.OutputFileNames
            Get
                Return _outputFileNames
            End Get
        End Property

        ''' <summary>
        ''' _aviGraph exists only after a two-pass Run; otherwise InputFile and Aborted use _dvrmsGraph.
        ''' </summary>
        Public ReadOnly Property InputFile() As String Implements IVideoConverter.InputFile
            Get
                If _aviGraph Is Nothing Then
                    Return _dvrmsGraph.SourceFilename
                End If
                Return _aviGraph.SourceFilename
            End Get
        End Property

        Public ReadOnly Property Aborted() As Boolean Implements IVideoConverter.Aborted
            Get
                ' Progress below 1.0 is read as aborted. Before Run builds a graph there is
                ' nothing to abort.
                If _aviGraph Is Nothing Then
                    If _dvrmsGraph Is Nothing Then
                        Return False
                    End If
                    Return _dvrmsGraph.Progress < 1.0
                End If
                Return _aviGraph.Progress < 1.0
            End Get
        End Property

        Public ReadOnly Property HasError() As Boolean Implements IVideoConverter.HasError
            Get
                Return IsError
            End Get
        End Property

        Public ReadOnly Property SubtitleEncoding As SubtitleEncodingType Implements IVideoConverter.SubtitleEncoding
            Get
                Throw New NotImplementedException
            End Get
        End Property

        Public Sub [Stop]() Implements IVideoConverter.Stop
            ' The flag keeps Run from starting the second pass after a stop.
            _stopRequested = True
            GraphExecutor.StopGraph(_dvrmsGraph)
            If _aviGraph IsNot Nothing Then
                GraphExecutor.StopGraph(_aviGraph)
            End If
        End Sub

        Public Sub Run(ByVal services As System.IServiceProvider) Implements IVideoConverter.Run
            ' An exception from either pass sets HasError, raises FatalError and is rethrown, so
            ' Completed is not raised.
            RaiseEvent Start(Me, EventArgs.Empty)
            Try
                Dim statusBar As IStatusBarService = DirectCast(services.GetService(GetType(IStatusBarService)), IStatusBarService)
                Dim monitor As IProgressMonitor = DirectCast(services.GetService(GetType(IProgressMonitor)), IProgressMonitor)
                Dim submonitor As MultiTasksProgressMonitor = Nothing

                ' DirectCast fails unless GraphCreator returns a DVRMS2AVIConvertGraph for this
                ' source, and that failure goes through the Catch below.
                _dvrmsGraph = DirectCast(GraphCreator.CreateConvertGraph(_context.ApplicationSource, VideoContainerType.Avi, _context.SplitPoints, _context.UseFrame, _context.EnabledSegments, _context.GetFirstSourceFile, _context.TargetDirectory), DVRMS2AVIConvertGraph)

                If monitor IsNot Nothing AndAlso _dvrmsGraph.IsOneChapterSplicing = False Then
                    ' Weights 0.8 and 0.2 give the first pass 80% of the progress range. Without a
                    ' monitor, or for single-chapter splicing, the graph reports straight to
                    ' whatever monitor the parent services hold.
                    submonitor = New MultiTasksProgressMonitor(monitor, New Double() {0.8, 0.2})
                End If
                ' The child container shadows the caller's IProgressMonitor with a sub-monitor
                ' without changing the caller's services.
                Dim services2 As New ServiceContainer(services)

                If submonitor IsNot Nothing Then
                    services2.AddService(GetType(IProgressMonitor), submonitor(0))
                End If

                If statusBar IsNot Nothing Then
                    statusBar.SetStatus("Transcoding dvr-ms to avi.")
                End If

                GraphExecutor.RunGraph(_dvrmsGraph, services2)

                ' ServiceContainer.AddService throws for a type already added, so the first
                ' sub-monitor must be removed before the second is added. False keeps the parent's
                ' monitor.
                services2.RemoveService(GetType(IProgressMonitor), False)

                If _dvrmsGraph.IsOneChapterSplicing = False Then

                    If submonitor IsNot Nothing Then
                        services2.AddService(GetType(IProgressMonitor), submonitor(1))
                    End If

                    ' The second pass reads the first pass's output, takes its split points and
                    ' chapter flags, and passes False for UseFrame.
                    _aviGraph = GraphCreator.CreateConvertGraph(_context.ApplicationSource, VideoContainerType.Avi, _dvrmsGraph.DvrMsSplitPoints, False, _dvrmsGraph.DvrMsCreateChapters, _dvrmsGraph.OutputFiles(0), _context.TargetDirectory)
                    ' If Stop came during the first pass, this Return skips the second pass. This
                    ' run then leaves OutputFileNames unset, keeps the intermediate file and
                    ' raises no Completed.
                    If _stopRequested Then Return

                    If statusBar IsNot Nothing Then
                        statusBar.SetStatus("Transcoding avi to avi.")
                    End If

                    GraphExecutor.RunGraph(_aviGraph, services2)
                    ' Clone gives OutputFileNames its own array, apart from the graph's list.
                    _outputFileNames = DirectCast(_aviGraph.OutputFiles.Clone, String())

                    ' The intermediate file is deleted only after the second pass has run without
                    ' throwing.
                    File.Delete(_dvrmsGraph.OutputFiles(0))
                Else
                    ' With single-chapter splicing, the first pass output is already the result.
                    _outputFileNames = New String() {_dvrmsGraph.OutputFiles(0)}
                End If
            Catch ex As Exception
                IsError = True
                RaiseEvent FatalError(Me, New EventArgWrapper(ex))
                Throw
            End Try

            RaiseEvent Completed(Me, EventArgs.Empty)
        End Sub

        Public Event Start(ByVal sender As Object, ByVal e As EventArgs) Implements IVideoConverter.Start

        Private disposedValue As Boolean = False        ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                ' Both graphs are disposed and cleared whatever the disposing flag says, and only
                ' on the first call.
                If _dvrmsGraph IsNot Nothing Then
                    _dvrmsGraph.Dispose()
                    _dvrmsGraph = Nothing
                End If

                If _aviGraph IsNot Nothing Then
                    _aviGraph.Dispose()
                    _aviGraph = Nothing
                End If
            End If

            Me.disposedValue = True
        End Sub

#Region " IDisposable Support "
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code. Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class

End Namespace
