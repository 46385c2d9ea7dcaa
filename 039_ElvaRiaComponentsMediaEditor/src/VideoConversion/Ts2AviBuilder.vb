Imports System.ComponentModel.Design
Imports System.IO
Imports CaptureAndConvert

Namespace VideoConversion

    ''' <summary>
    ''' Handles only .ts sources with the Avi flag set, returning Nothing otherwise. The extension is
    ''' compared case-insensitively.
    ''' </summary>
    Public Class Ts2AviBuilder
        Implements IVideoConverterBuilder

        Public Function CreateConverter(ByVal context As ConversionContext) As IVideoConverter Implements IVideoConverterBuilder.CreateConverter
            If (context.Strategy And ConversionStrategy.Avi) <> ConversionStrategy.Avi Then
                Return Nothing
            End If

            If Path.GetExtension(context.GetFirstSourceFile).ToLower <> Constants.FILE_EXTENSION_TS Then
                Return Nothing
            End If

            Return New Ts2AviConverter(context)
        End Function
    End Class

    ''' <summary>
    ''' Converts a transport stream to avi. When the context names an IndexPath, the stream's .inx
    ''' index is built there first (a quarter of the progress), then the avi graph runs.
    ''' </summary>
    Public Class Ts2AviConverter
        Inherits SimpleGraphVideoConverter
        Implements IVideoConverter

        Private _context As ConversionContext

        Public Sub New(ByVal context As ConversionContext)
            MyBase.New(GraphCreator.CreateConvertGraph(context.ApplicationSource, VideoContainerType.Avi, context.SplitPoints, context.UseFrame, context.EnabledSegments, context.GetFirstSourceFile, context.TargetDirectory))
            _context = context
        End Sub

        Public Shadows Sub Run(ByVal services As IServiceProvider) Implements IVideoConverter.Run
            Dim services2 As New ServiceContainer(services)

            If Not String.IsNullOrEmpty(_context.IndexPath) Then
                Dim monitor As IProgressMonitor = CType(services.GetService(GetType(IProgressMonitor)), IProgressMonitor)
                Dim tok As MultiTasksProgressMonitor = Nothing
                If monitor IsNot Nothing Then
                    tok = New MultiTasksProgressMonitor(monitor, New Double() {0.25, 0.75})
                    services2.AddService(GetType(IProgressMonitor), tok(0))
                End If

                Call New MpegIndexBuilder(_context.GetFirstSourceFile, _context.IndexPath).Run(services2)

                If tok IsNot Nothing Then
                    services2.RemoveService(GetType(IProgressMonitor), False)
                    services2.AddService(GetType(IProgressMonitor), tok(1))
                End If
            End If

            MyBase.Run(services2)
        End Sub
    End Class

End Namespace
