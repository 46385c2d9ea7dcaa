' Builds a subtitle conversion when the context's Strategy flags include SRT, using a graph
' created for the SAMI container and wrapped in a SimpleGraphVideoConverter. Otherwise it returns
' Nothing so the factory tries its next builder.
Imports CaptureAndConvert.Graphs
Imports CaptureAndConvert

Namespace VideoConversion
    ''' <summary>
    ''' A converter converting Dvrms into SRT subtiles file with <see cref="ConversionStrategy.SRT"/>.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ToSRTConverterBuilder
        Implements IVideoConverterBuilder

        Public Function CreateConverter(ByVal context As ConversionContext) As IVideoConverter Implements IVideoConverterBuilder.CreateConverter
            If ((context.Strategy And ConversionStrategy.SRT) = ConversionStrategy.SRT) Then
                Dim g As CaptureAndConvert.Graphs.ConvertGraph = CaptureAndConvert.GraphCreator.CreateConvertGraph(context.ApplicationSource, _
                                                       VideoContainerType.SAMI, _
                                                       context.SplitPoints, context.UseFrame, context.EnabledSegments, _
                                                       context.GetFirstSourceFile, _
                                                       context.TargetDirectory)

                ' The graph is built for SAMI, but its target extension is then replaced with the
                ' SRT constant.
                g.TargetFileExtension = CaptureAndConvert.Constants.FILE_EXTENSION_SRT

                Return New SimpleGraphVideoConverter(g)
            End If

            Return Nothing
        End Function
    End Class
End Namespace
