Imports CaptureAndConvert

Namespace VideoConversion

    ''' <summary>
    ''' One conversion job made by <see cref="VideoConverterFactory"/>. Run works synchronously and
    ''' takes its IProgressMonitor, IStatusBarService and IMessageService from the services; Stop
    ''' aborts a running conversion from another thread.
    ''' </summary>
    Public Interface IVideoConverter
        Inherits IDisposable

        Event Start As EventHandler
        Event Completed As EventHandler
        ''' <summary>
        ''' Raised when the conversion fails; HasError is already True then.
        ''' </summary>
        Event FatalError As EventHandler

        ReadOnly Property OutputFileNames() As String()
        ReadOnly Property InputFile() As String
        ''' <summary>
        ''' True when the conversion did not run to its end (stopped or failed).
        ''' </summary>
        ReadOnly Property Aborted() As Boolean
        ReadOnly Property HasError() As Boolean
        <CLSCompliant(False)> _
        ReadOnly Property SubtitleEncoding() As SubtitleEncodingType

        Sub [Stop]()
        Sub Run(ByVal services As IServiceProvider)
    End Interface

    ''' <summary>
    ''' Makes a converter for a context, or returns Nothing when it does not handle the context.
    ''' </summary>
    Public Interface IVideoConverterBuilder
        Function CreateConverter(ByVal context As ConversionContext) As IVideoConverter
    End Interface

End Namespace
