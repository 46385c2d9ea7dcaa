' Wraps several converters and runs them in array order until one finishes without throwing, so
' later entries act as fallbacks and Nothing entries are skipped. A failure is swallowed while a
' later non-null converter remains. The last one's exception ends the run with HasError set and
' FatalError raised. Completed is raised after success and after error alike, and Run itself does
' not throw. The file-name, input and abort properties and Stop forward to whichever converter Run
' last picked.
Option Strict On
Option Explicit On

Imports CaptureAndConvert

Namespace VideoConversion
    Public Class CompositeWMVConverter
        Implements IVideoConverter

        Private _converters As IVideoConverter()
        ''' <summary>
        ''' Only Run sets this, so before Run it is Nothing and the forwarding members need Run to
        ''' have started. Afterwards it holds the converter that succeeded or the last one tried.
        ''' </summary>
        Private _runningConverter As IVideoConverter
        Private IsError As Boolean = False

        Public Sub New(ByVal converters As IVideoConverter())
            _converters = converters
        End Sub

        Public Event Completed(ByVal sender As Object, ByVal e As EventArgs) Implements IVideoConverter.Completed
        Public Event FatalError(ByVal sender As Object, ByVal e As EventArgs) Implements IVideoConverter.FatalError

        Public ReadOnly Property OutputFileNames() As String() Implements IVideoConverter.OutputFileNames
            Get
                Return _runningConverter.OutputFileNames
            End Get
        End Property

        Public ReadOnly Property InputFile() As String Implements IVideoConverter.InputFile
            Get
                Return _runningConverter.InputFile
            End Get
        End Property

        Public ReadOnly Property Aborted() As Boolean Implements IVideoConverter.Aborted
            Get
                Return _runningConverter.Aborted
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

        ''' <summary>
        ''' Example: for {A, Nothing}, IsLast(0) is True, so A's exception is rethrown instead of
        ''' skipped.
        ''' </summary>
        Private Function IsLast(ByVal index As Integer) As Boolean
            For i As Integer = index + 1 To _converters.Length - 1
                If _converters(i) IsNot Nothing Then
                    Return False
                End If
            Next

            Return True
        End Function

        Public Sub [Stop]() Implements IVideoConverter.Stop
            _runningConverter.Stop()
        End Sub

        Public Sub Run(ByVal services As System.IServiceProvider) Implements IVideoConverter.Run
            Dim done As Boolean = False

            OnStart(EventArgs.Empty)

            Try
                Dim i As Integer = 0

                While i < _converters.Length AndAlso Not done
                    _runningConverter = _converters(i)

                    If _runningConverter IsNot Nothing Then
                        Try
                            _runningConverter.Run(services)
                            ' A Run that returns normally counts as success, even if that
                            ' converter set its own HasError.
                            done = True
                        Catch ex As Exception
                            If IsLast(i) Then
                                Throw
                            End If
                        End Try
                    End If

                    i += 1
                End While

            Catch ex As Exception
                ' The exception is absorbed here, so callers learn of it only through HasError and
                ' FatalError.
                OnError(EventArgs.Empty)
            Finally
                ' On failure Completed follows FatalError, so handlers of Completed should check
                ' HasError.
                OnComplete(EventArgs.Empty)
            End Try

        End Sub

        Protected Overridable Sub OnComplete(ByVal e As EventArgs)
            RaiseEvent Completed(Me, e)
        End Sub

        Protected Overridable Sub OnStart(ByVal e As EventArgs)
            RaiseEvent Start(Me, e)
        End Sub

        Protected Overridable Sub OnError(ByVal e As EventArgs)
            IsError = True
            RaiseEvent FatalError(Me, e)
        End Sub

        Public Event Start(ByVal sender As Object, ByVal e As EventArgs) Implements IVideoConverter.Start

        Private disposedValue As Boolean = False        ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    ' Disposes every non-null inner converter, and disposedValue makes repeat
                    ' calls do nothing.
                    For Each c As IVideoConverter In _converters
                        If c IsNot Nothing Then
                            c.Dispose()
                        End If
                    Next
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
