' Builds a WMV converter only for a .wmv first source file with the WMV strategy bit set. It tries
' the DefaultWmvBuilder converter first and falls back to the WMFBuilder converter.
Namespace VideoConversion
    Public Class CompositeWMVBuilder
        Implements IVideoConverterBuilder

        Public Function CreateConverter(ByVal context As ConversionContext) As IVideoConverter Implements IVideoConverterBuilder.CreateConverter
            If IO.Path.GetExtension(context.GetFirstSourceFile).ToLower <> ".wmv" Then
                Return Nothing
            End If

            If (context.Strategy And ConversionStrategy.WMV) <> ConversionStrategy.WMV Then
                Return Nothing
            End If

            ' Slot order is the order CompositeWMVConverter tries them in. Slot 0 stays Nothing
            ' when the setting disables it, and the composite skips Nothing slots.
            Dim converts As IVideoConverter() = Array.CreateInstance(GetType(IVideoConverter), 2)

            If Not My.MySettings.Default.DisableDShowWMVConvert Then
                converts(0) = (New DefaultWmvBuilder).CreateConverter(context)
            End If

            converts(1) = (New WMFBuilder).CreateConverter(context)
            Return New CompositeWMVConverter(converts)
        End Function
    End Class

End Namespace
