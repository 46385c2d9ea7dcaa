' Builds an MP4 conversion when the context's Strategy flags include MP4, wrapping a graph from
' GraphCreator in a SimpleGraphVideoConverter. Encoder, AVC profile and bitrate settings from the
' context are copied onto the graph, with rules that differ by application source. In every other
' case the method returns Nothing, so VideoConverterFactory moves on to its next builder.
Imports CaptureAndConvert.Graphs
Imports System.IO
Imports CaptureAndConvert
Imports ElvaRia.Components.ProfileManager

Namespace VideoConversion

    ''' <summary>
    ''' Convert file with zero-transcoding MP4 
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ToH264ConverterBuilder
        Implements IVideoConverterBuilder

        ''' <summary>
        ''' Create a new <see cref="IVideoConverter"/> to convert Mpeg2 to Mp4 
        ''' </summary>
        ''' <param name="context"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function CreateConverter(ByVal context As ConversionContext) As IVideoConverter Implements IVideoConverterBuilder.CreateConverter
            ' The bitwise test also matches a Strategy that combines several flags, as long as MP4
            ' is among them.
            If ((context.Strategy And ConversionStrategy.MP4) = ConversionStrategy.MP4) Then
                Dim g As CaptureAndConvert.Graphs.ConvertGraph = CaptureAndConvert.GraphCreator.CreateConvertGraph(context.ApplicationSource, _
                                                        VideoContainerType.MP4, _
                                                        context.SplitPoints, context.UseFrame, context.EnabledSegments, _
                                                        context.GetFirstSourceFile, _
                                                        context.TargetDirectory)

                ' Only Hamlet sources take the context's DecodeSubtitle setting; every other
                ' source keeps the graph's default.
                If (context.ApplicationSource = ApplicationSource.Hamlet) Then
                    g.DecodeSubtitle = context.DecodeSubtitle
                End If

                ' Null and empty both count as no profile. A non-empty value skips this whole
                ' block and reaches Return Nothing, so the graph built above is not returned.
                If String.IsNullOrEmpty(context.GetValue(Of String)("Profile")) Then
                    ' out_profile is never reassigned, so the MP4_768K checks further down always
                    ' pass.
                    Dim out_profile As Profiles = Profiles.MP4_768K
                    If (context.ApplicationSource = ApplicationSource.TILEarn) Then
                        Dim profile As Nullable(Of MP4Profiles) = context.AVCProfile
                        If profile IsNot Nothing Then
                            ' For TILEarn, a requested High profile is ignored and the graph keeps
                            ' its own MP4Profile; any other requested profile is applied.
                            If profile <> MP4Profiles.High Then
                                g.MP4Profile = profile.Value
                            End If
                        End If

                        Dim bitrate As Nullable(Of Integer) = context.GetValue(Of Nullable(Of Integer))("UserVideoBitrateKBPS")
                        If bitrate IsNot Nothing Then
                            ' CUInt throws OverflowException for a negative bitrate, and this
                            ' method does not catch it.
                            g.UserVideoBitrateKBPS = CUInt(bitrate.Value)
                        End If

                        Dim e As Nullable(Of H264Encoder) = context.GetValue(Of Nullable(Of H264Encoder))("H264Encoder")
                        If e IsNot Nothing Then
                            g.H264EncoderInUse = e.Value
                        End If

                    ElseIf (context.ApplicationSource = ApplicationSource.Camtasia OrElse context.ApplicationSource = ApplicationSource.AvcM4a) Then
                        ' Camtasia and AvcM4a fall back to the Haali encoder when the context
                        ' names none, whereas TILEarn keeps the graph's current encoder.
                        Dim ch264Encoder As Nullable(Of H264Encoder) = context.GetValue(Of Nullable(Of H264Encoder))("H264Encoder")
                        If (ch264Encoder IsNot Nothing) Then
                            g.H264EncoderInUse = ch264Encoder.Value
                        Else
                            g.H264EncoderInUse = H264Encoder.Haali
                        End If

                        If out_profile = Profiles.MP4_768K Then
                            Dim profile As Nullable(Of MP4Profiles) = context.AVCProfile
                            If profile IsNot Nothing Then
                                g.MP4Profile = profile.Value
                            End If
                        End If

                    Else
                        ' All remaining sources apply any requested AVC profile as given, High
                        ' included.
                        If out_profile = Profiles.MP4_768K Then
                            Dim profile As Nullable(Of MP4Profiles) = context.AVCProfile
                            If profile IsNot Nothing Then
                                g.MP4Profile = profile.Value
                            End If
                        End If
                    End If

                    Return New SimpleGraphVideoConverter(g)
                End If
            End If
            Return Nothing
        End Function
    End Class

End Namespace
