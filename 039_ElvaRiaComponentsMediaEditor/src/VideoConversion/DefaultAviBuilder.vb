' Builds an AVI converter whenever the Avi strategy bit is set, without checking the source
' extension. It creates the conversion graph from the context at build time and wraps it in a
' SimpleGraphVideoConverter.
Option Strict On
Option Explicit On

Namespace VideoConversion
    Public Class DefaultAviBuilder
        Implements IVideoConverterBuilder

        Public Function CreateConverter(ByVal context As ConversionContext) As IVideoConverter Implements IVideoConverterBuilder.CreateConverter
            If (context.Strategy And ConversionStrategy.Avi) <> ConversionStrategy.Avi Then
                Return Nothing
            End If


            Return New SimpleGraphVideoConverter(CaptureAndConvert.GraphCreator.CreateConvertGraph(context.ApplicationSource, CaptureAndConvert.VideoContainerType.Avi, context.SplitPoints, context.UseFrame, context.EnabledSegments, context.GetFirstSourceFile, context.TargetDirectory))
        End Function
    End Class

End Namespace
