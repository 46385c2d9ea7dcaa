' Returns a Dvrms2AviSafeModeConverter when the context's first source file and strategy match,
' and Nothing otherwise.
Imports System.IO

Imports ElvaRia.Options
Imports ElvaRia.Components.Configuration

Namespace VideoConversion

    Public Class Dvrms2AviSafeModeBuilder
        Implements IVideoConverterBuilder

        Public Function CreateConverter(ByVal context As ConversionContext) As IVideoConverter Implements IVideoConverterBuilder.CreateConverter
            ' Both the Avi and SafeMode bits must be set, other strategy bits are ignored, and the
            ' extension test is case-insensitive.
            If Path.GetExtension(context.GetFirstSourceFile()).ToLower() = ".dvr-ms" AndAlso (context.Strategy And (ConversionStrategy.Avi Or ConversionStrategy.SafeMode)) = (ConversionStrategy.Avi Or ConversionStrategy.SafeMode) Then
                Return New Dvrms2AviSafeModeConverter(context)

            Else
                Return Nothing
            End If
        End Function
    End Class


End Namespace
