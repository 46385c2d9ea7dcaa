' Picks the two-pass Dvrms2AviConverter when the Avi strategy bit is set and the lower-cased first
' source extension is .dvr-ms. Unlike DefaultAviBuilder, it leaves graph creation until Run.
Option Strict On
Option Explicit On

Imports CaptureAndConvert

Namespace VideoConversion
    Public Class Dvrms2AviConverterBuilder
        Implements IVideoConverterBuilder

        Public Function CreateConverter(ByVal context As ConversionContext) As IVideoConverter Implements IVideoConverterBuilder.CreateConverter
            If (context.Strategy And ConversionStrategy.Avi) <> ConversionStrategy.Avi Then
                Return Nothing
            End If

            If IO.Path.GetExtension(context.GetFirstSourceFile).ToLower <> ".dvr-ms" Then
                Return Nothing
            End If


            Return New Dvrms2AviConverter(context)
        End Function
    End Class
End Namespace
