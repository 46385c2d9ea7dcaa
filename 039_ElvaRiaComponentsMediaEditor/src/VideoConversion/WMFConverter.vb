Imports CaptureAndConvert
Imports CaptureAndConvert.Graphs
Imports System.IO
Imports System.Threading

Namespace VideoConversion

    <System.CLSCompliant(False)> _
    Public Class WMFConverter
        Implements IVideoConverter

        ''' <summary>
        ''' Initialized a new WMF converter
        ''' </summary>
        ''' <param name="application">ElvaRia application used to obtain a source file.</param>
        ''' <param name="sourcefile">Source file.</param>
        ''' <param name="splitPoints">User split points.</param>
        ''' <param name="enabledSegments">Enabled user splits.</param>
        ''' <param name="useFrame">A value indicate whether user splits is enabled.</param>
        ''' <param name="profile">Profile file.</param>
        ''' <param name="targetPath">Output path.</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal application As ApplicationSource, ByVal sourcefile As String, ByVal splitPoints() As Long, ByVal enabledSegments() As Boolean, ByVal useFrame As Boolean, ByVal profile As String, ByVal targetPath As String)
            _compressor = New WMVRecompressor(application, splitPoints, enabledSegments, sourcefile, targetPath)
        End Sub

        Private _compressor As WMVRecompressor

        ''' <summary>
        ''' Whether the video conversion is done. This is modified by <see cref="Compressor_Completed"/>.
        ''' </summary>
        ''' <remarks><seealso cref="Compressor_Completed"/></remarks>
        Private _isCompleted As Boolean = False

        Private IsError As Boolean = False

        ''' <summary>
        ''' MSG Compress completed
        ''' </summary>
        ''' <remarks></remarks>
        Public Event Completed(ByVal sender As Object, ByVal e As EventArgs) Implements IVideoConverter.Completed

        ''' <summary>
        ''' Error raised.
        ''' </summary>
        ''' <remarks></remarks>
        Public Event FatalError(ByVal sender As Object, ByVal e As EventArgs) Implements IVideoConverter.FatalError

        ''' <summary>
        ''' Obtain the output files. All of them are <c>*.wmv</c> files.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property OutputFileNames() As String() Implements IVideoConverter.OutputFileNames
            Get
                Return _compressor.OutputFiles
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
                Return _compressor.SourceFilename
            End Get
        End Property

        ''' <summary>
        ''' Obtain whether the video conversion is aborted.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks><seealso cref="Compressor_Completed"/></remarks>
        Public ReadOnly Property Aborted() As Boolean Implements IVideoConverter.Aborted
            Get
                ' Any compressor progress short of 1 (full) counts as aborted.
                Return _compressor.Progress < 1
            End Get
        End Property

        ''' <summary>
        ''' Obtain whether the video conversion has virtually aborted due to error.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property HasError() As Boolean Implements IVideoConverter.HasError
            Get
                Return IsError
            End Get
        End Property

        ''' <summary>
        ''' Stop the video conversion.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub [Stop]() Implements IVideoConverter.Stop
            _compressor.Stop()
        End Sub

        ''' <summary>
        ''' Start the video converion.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Run(ByVal services As System.IServiceProvider) Implements IVideoConverter.Run
            ' GetService returns Nothing for an unregistered service, which is why the progress
            ' monitor is checked before every use.
            Dim m_progressReporter As IProgressMonitor = services.GetService(GetType(IProgressMonitor))
            Dim m_messenger As IMessageService = services.GetService(GetType(IMessageService))

            ' Start is raised before the Try. Exceptions thrown by Configure or Start are not
            ' caught here, so they skip FatalError but still pass through the Finally below.
            OnStart(EventArgs.Empty)
            Try
                _compressor.Configure()

                ' handling conversion progress after complete
                _compressor.CompleteCallback = AddressOf Compressor_Completed

                If m_progressReporter IsNot Nothing Then

                    ' Progress is reported on a 0 to 100 percent scale.
                    m_progressReporter.Minimum = 0
                    m_progressReporter.Maximum = 100
                    m_progressReporter.Value = 0

                End If

                _compressor.Start()
                Try
                    Dim isFinished As Boolean = False
                    Dim percent As Integer

                    While isFinished = False
                        ' Polls every 300 ms. Run returns only after the completion callback has
                        ' fired, and there is no timeout.
                        Thread.Sleep(300)

                        ' Progress is a fraction from 0 to 1, so 0.456 becomes 46. Math.Round
                        ' rounds halves to even, so 0.125 becomes 12.
                        percent = System.Math.Round(_compressor.Progress * 100)

                        If m_progressReporter IsNot Nothing Then
                            m_progressReporter.Value = percent
                        End If


                        ' Uses the same lock as Compressor_Completed, so the flag written by the
                        ' callback is read under that lock.
                        SyncLock Me
                            isFinished = _isCompleted
                        End SyncLock
                    End While

                Catch ex As Exception
                    ' The compressor is stopped before FatalError is raised. The exception is not
                    ' passed to handlers and is not rethrown, so Run returns normally.
                    _compressor.Stop()
                    Me.OnError(EventArgs.Empty)
                End Try
            Finally
                ' Completed is raised on every exit path, even after FatalError, so handlers must
                ' check HasError to tell success from failure.
                OnComplete(EventArgs.Empty)
            End Try
        End Sub

        ''' <summary>
        ''' Flag _isCompleted.
        ''' </summary>
        ''' <remarks><seealso cref="_isCompleted"/></remarks>
        Private Sub Compressor_Completed()
            ' Invoked by the compressor when it finishes. It only sets the flag that ends the
            ' polling loop in Run.
            SyncLock Me
                _isCompleted = True
            End SyncLock
        End Sub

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
            ' The flag is set before the event is raised, so handlers already see HasError as
            ' True.
            IsError = True
            RaiseEvent FatalError(Me, e)
        End Sub

        ''' <summary>
        ''' MSG Compress Start
        ''' </summary>
        ''' <remarks></remarks>
        Public Event Start(ByVal sender As Object, ByVal e As System.EventArgs) Implements IVideoConverter.Start

#Region "IVideoConverter Members"


        Public ReadOnly Property SubtitleEncoding() As SubtitleEncodingType Implements IVideoConverter.SubtitleEncoding
            Get
                ' Nothing converts to the enum's zero value.
                Return Nothing
            End Get
        End Property

#End Region

#Region "IDisposable Support"
        Private disposedValue As Boolean = False        ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

#Region " IDisposable Support "
        ' Do not change or add Overridable to these methods.
        ' Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

#End Region

    End Class
End Namespace
