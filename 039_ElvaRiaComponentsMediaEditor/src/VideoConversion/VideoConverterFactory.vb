Namespace VideoConversion
    ''' <summary>
    ''' A factory for creating new instantce of <see cref="IVideoConverter"/>s
    ''' </summary>
    ''' <remarks></remarks>
    Public Class VideoConverterFactory
        ''' <summary>
        ''' Builders are tried in this order and the first one that returns a converter wins. A
        ''' context with several strategy bits set therefore gets the earliest match; for example,
        ''' M4A is tried before MP3 and MP4. These instances are shared by every call.
        ''' </summary>
        Private Shared _builders() As IVideoConverterBuilder = New IVideoConverterBuilder() { _
        New ToM4AConverterBuilder(), _
        New MP3ConcatenatorBuilder(), _
        New ToMP3ConverterBuilder(), _
        New ToH264ConverterBuilder(), _
        New CompositeWMVBuilder(), _
        New DefaultWmvBuilder, _
        New Dvrms2AviSafeModeBuilder(), _
        New Dvrms2AviConverterBuilder(), _
        New Ts2AviBuilder(), _
        New DefaultAviBuilder(), _
        New ToSRTConverterBuilder(), _
        New ToSUBConverterBuilder()}

        ''' <summary>
        ''' Creates a <see cref="IVideoConverter"/> to factoring the context
        ''' </summary>
        ''' <param name="context">Context</param>
        ''' <returns>A video converter. If no <see cref="IVideoConverter"/> can handle the conversion, an exception is thrown.</returns>
        ''' <remarks></remarks>
        Public Shared Function CreateConverter(ByVal context As ConversionContext) As IVideoConverter

            Dim converter As IVideoConverter

            For Each builder As IVideoConverterBuilder In _builders
                ' A builder returns Nothing when it does not handle the context, and the loop
                ' moves on.
                converter = builder.CreateConverter(context)
                If converter IsNot Nothing Then
                    Return converter
                End If
            Next


            ' Reached only when every builder returned Nothing. The message names the first source
            ' file and the strategy.
            Throw New ApplicationException(String.Format("Cannot create convert graph for {0} with {1} mode", context.GetFirstSourceFile, context.Strategy))
        End Function

    End Class
End Namespace
