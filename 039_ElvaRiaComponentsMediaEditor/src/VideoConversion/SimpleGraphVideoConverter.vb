Imports CaptureAndConvert.Graphs
Imports CaptureAndConvert

Namespace VideoConversion
    ''' <summary>
    ''' A <seealso cref="IVideoConverter"/> which does not require loading profile for execution
    ''' </summary>
    ''' <remarks></remarks>
    Public Class SimpleGraphVideoConverter
        Implements IVideoConverter

        ''' <summary>
        ''' Protected so that derived classes overriding OnError without calling the base can still
        ''' set the flag.
        ''' </summary>
        Protected IsError As Boolean = False

        ''' <summary>
        ''' Initialize a <see cref="SimpleGraphVideoConverter"/> converter
        ''' </summary>
        ''' <param name="graph"></param>
        ''' <remarks></remarks>
        <System.CLSCompliant(False)> _
        Public Sub New(ByVal graph As ConvertGraph)
            ' Rejecting Nothing here means every member that reads _graph can assume it is
            ' present.
            If graph Is Nothing Then
                Throw New ArgumentNullException("graph")
            End If
            _graph = graph
        End Sub

        ''' <summary>
        ''' Obtain the convert graph
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <System.CLSCompliant(False)> _
        Public Overridable ReadOnly Property Graph() As ConvertGraph
            Get
                Return _graph
            End Get
        End Property

        ''' <summary>
        ''' Running the conversion synchronously
        ''' </summary>
        ''' <param name="services">Services</param>
        ''' <remarks></remarks>
        Public Sub Run(ByVal services As IServiceProvider) Implements IVideoConverter.Run
            Me.OnStart(EventArgs.Empty)

            Try
                ' Completed is raised only when RunGraph returns without throwing.
                GraphExecutor.RunGraph(Me.Graph, services)
                Me.OnComplete(EventArgs.Empty)

            Catch ex As Exception
                ' Every exception is wrapped and raised as FatalError instead of being rethrown,
                ' and Completed is not raised in that case. An exception thrown by a Completed
                ' handler also lands here.
                Me.OnError(New EventArgWrapper(ex))
            End Try
        End Sub

        ''' <summary>
        ''' Stopping the conversion
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub [Stop]() Implements IVideoConverter.Stop
            GraphExecutor.StopGraph(Me.Graph)

        End Sub


        Private _graph As CaptureAndConvert.Graphs.ConvertGraph

        ''' <summary>
        ''' Raise Complete event.
        ''' </summary>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Protected Overridable Sub OnComplete(ByVal e As EventArgs)
            RaiseEvent Completed(Me, e)
        End Sub

        ''' <summary>
        ''' Raise Start Event.
        ''' </summary>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Protected Overridable Sub OnStart(ByVal e As EventArgs)
            RaiseEvent Start(Me, e)
        End Sub

        ''' <summary>
        ''' Raise FatalError Event.
        ''' </summary>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Protected Overridable Sub OnError(ByVal e As EventArgs)
            ' The flag is set before the event, so FatalError handlers already see HasError as
            ' True.
            IsError = True
            RaiseEvent FatalError(Me, e)
        End Sub

        ''' <summary>
        ''' Raise when conversion is completed successfully.
        ''' </summary>
        ''' <remarks></remarks>
        Public Event Completed(ByVal sender As Object, ByVal e As EventArgs) Implements IVideoConverter.Completed

        ''' <summary>
        ''' MSG Compress Start
        ''' </summary>
        ''' <remarks></remarks>
        Public Event Start(ByVal sender As Object, ByVal e As System.EventArgs) Implements IVideoConverter.Start

        ''' <summary>
        ''' Error raised.
        ''' </summary>
        ''' <remarks></remarks>
        Public Event FatalError(ByVal sender As Object, ByVal e As EventArgs) Implements IVideoConverter.FatalError

        ''' <summary>
        ''' Obtain the output files.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property OutputFileNames() As String() Implements IVideoConverter.OutputFileNames
            Get
                Return _graph.OutputFiles
            End Get
        End Property

        ''' <summary>
        ''' Obtain the input file.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property InputFile() As String Implements IVideoConverter.InputFile
            Get
                Return _graph.SourceFilename
            End Get
        End Property

        ''' <summary>
        ''' Obtain the subtitle encoding type.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property SubtitleEncoding() As SubtitleEncodingType Implements IVideoConverter.SubtitleEncoding
            Get
                Return _graph.SrcVideoProperty.SubtitleType
            End Get
        End Property

        ''' <summary>
        ''' Obtain whether the video conversion is aborted.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Aborted() As Boolean Implements IVideoConverter.Aborted
            Get
                ' Any graph progress below 1 (full) counts as aborted.
                Return _graph.Progress < 1
            End Get
        End Property

        ''' <summary>
        ''' Whether the video conversion is virtually aborted due to any error.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property HasError() As Boolean Implements IVideoConverter.HasError
            Get
                Return IsError
            End Get
        End Property

#Region "IDisposable Support"
        Private disposedValue As Boolean = False        ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            ' Stops the graph before disposing it. disposedValue makes any later call a no-op.
            If Not Me.disposedValue Then
                If disposing Then
                    _graph.Stop()
                    _graph.Dispose()
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class
End Namespace
