' Builds an M4A conversion when the context's Strategy flags include M4A, wrapping a graph created
' for the MP4 container in a SimpleGraphVideoConverter. Otherwise it returns Nothing so the
' factory tries its next builder.
Imports CaptureAndConvert.Graphs
Imports CaptureAndConvert
Imports System.IO

Namespace VideoConversion

    ''' <summary>
    ''' A converter converting Mpeg2 into M4A audio file with <see cref="ConversionStrategy.M4A"/>.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ToM4AConverterBuilder
        Implements IVideoConverterBuilder

        Private _events As New Collections.Hashtable

        Public Function CreateConverter(ByVal context As ConversionContext) As IVideoConverter Implements IVideoConverterBuilder.CreateConverter
            ' The bitwise And also matches combined strategies that include M4A.
            If ((context.Strategy And ConversionStrategy.M4A) = ConversionStrategy.M4A) Then
                ' The MP4 container type carries this audio output, and no further graph settings
                ' are applied.
                Dim g As ConvertGraph = CaptureAndConvert.GraphCreator.CreateConvertGraph(context.ApplicationSource, _
                                                        VideoContainerType.MP4, _
                                                        context.SplitPoints, context.UseFrame, context.EnabledSegments, _
                                                        context.GetFirstSourceFile, _
                                                        context.TargetDirectory)
                Return New SimpleGraphVideoConverter(g)
            End If

            Return Nothing

        End Function


        ''' <summary>
        ''' Deletes the graph's WMV profile file and its ".temp" sibling; the implicit cast throws
        ''' if the sender is not a SimpleGraphVideoConverter.
        ''' </summary>
        Private Sub Graph_Completed(ByVal sender As Object, ByVal e As EventArgs)
            Dim converter As SimpleGraphVideoConverter = sender

            ' clean up the profile file

            File.Delete(Path.ChangeExtension(converter.Graph.WmvProfileFile, "temp"))
            File.Delete(converter.Graph.WmvProfileFile)

        End Sub

    End Class
End Namespace
