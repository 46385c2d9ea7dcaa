' Builds an MP3 conversion when the context's Strategy flags include MP3, wrapping a graph created
' for the MP3 container in a SimpleGraphVideoConverter. Otherwise it returns Nothing so the
' factory tries its next builder.
Imports CaptureAndConvert.Graphs
Imports CaptureAndConvert
Imports System.IO

Namespace VideoConversion

    ''' <summary>
    ''' A converter converting Mpeg2 into Mp3 audio file with <see cref="ConversionStrategy.MP3"/>
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ToMP3ConverterBuilder
        Implements IVideoConverterBuilder

        Private _events As New Collections.Hashtable

        Public Function CreateConverter(ByVal context As ConversionContext) As IVideoConverter Implements IVideoConverterBuilder.CreateConverter
            ' The bitwise And also matches combined strategies that include MP3.
            If ((context.Strategy And ConversionStrategy.MP3) = ConversionStrategy.MP3) Then
                Dim g As ConvertGraph = CaptureAndConvert.GraphCreator.CreateConvertGraph(context.ApplicationSource, _
                                                        VideoContainerType.MP3, _
                                                        context.SplitPoints, context.UseFrame, context.EnabledSegments, _
                                                        context.GetFirstSourceFile, _
                                                        context.TargetDirectory)
                Return New SimpleGraphVideoConverter(g)
            End If

            Return Nothing
        End Function


        Private Sub Graph_Completed(ByVal sender As Object, ByVal e As EventArgs)
            ' The implicit cast from Object throws if the sender is not a
            ' SimpleGraphVideoConverter; the WMV profile file and its ".temp" sibling are then
            ' deleted.
            Dim converter As SimpleGraphVideoConverter = sender
            File.Delete(Path.ChangeExtension(converter.Graph.WmvProfileFile, "temp"))
            File.Delete(converter.Graph.WmvProfileFile)

        End Sub

    End Class
End Namespace
