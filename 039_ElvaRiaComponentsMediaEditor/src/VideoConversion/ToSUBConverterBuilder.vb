' Builds a SUB conversion when the context's Strategy flags include SUB, using a graph created for
' the KEYFRAME container. Otherwise it returns Nothing so the factory tries its next builder.
Imports CaptureAndConvert.Graphs
Imports CaptureAndConvert

Namespace VideoConversion

    ''' <summary>
    ''' A Convert creating SUB file with <see cref="ConversionStrategy.SUB"/>
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ToSUBConverterBuilder
        Implements IVideoConverterBuilder

        Public Function CreateConverter(ByVal context As ConversionContext) As IVideoConverter Implements IVideoConverterBuilder.CreateConverter
            If ((context.Strategy And ConversionStrategy.SUB) = ConversionStrategy.SUB) Then
                ' The graph goes straight into a SimpleGraphVideoConverter, with no settings
                ' changed after creation.
                Return New SimpleGraphVideoConverter(CaptureAndConvert.GraphCreator.CreateConvertGraph(context.ApplicationSource, _
                                                                     VideoContainerType.KEYFRAME, _
                                                                     context.SplitPoints, context.UseFrame, context.EnabledSegments, _
                                                                     context.GetFirstSourceFile, _
                                                                     context.TargetDirectory))
            End If

            Return Nothing
        End Function
    End Class
End Namespace
