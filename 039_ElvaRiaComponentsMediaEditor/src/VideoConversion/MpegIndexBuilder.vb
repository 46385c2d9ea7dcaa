' Builds an index for an MPEG transport stream by running an indexer graph on the calling thread
' and polling it until it reports it is done, copying progress to any progress monitor in the
' supplied services every 50 ms.
#Region "Imports"

Imports System
Imports System.Threading

Imports CaptureAndConvert
Imports CaptureAndConvert.Graphs

Imports ElvaRia.Components.Configuration

#End Region

Namespace VideoConversion

    Public Class MpegIndexBuilder

        Public Sub New(ByVal filename As String, ByVal targetPath As String)
            _filename = filename
            _targetPath = targetPath
        End Sub

#Region "Member Variables"
        Dim _filename As String = Nothing
        Dim _targetPath As String = Nothing
#End Region

#Region "Public Functions"

        Public Sub Run(ByVal services As System.IServiceProvider)

            Dim monitor As IProgressMonitor = CType(services.GetService(GetType(IProgressMonitor)), IProgressMonitor)
            Dim statusBar As IStatusBarService = CType(services.GetService(GetType(IStatusBarService)), IStatusBarService)

            If statusBar IsNot Nothing Then statusBar.SetStatus("Building index...")

            ' The cast requires GraphCreator to return a TSIndexer for an MPTS container; no split
            ' points or segments are passed.
            Dim indexer As TSIndexer = CType(GraphCreator.CreateConvertGraph(ApplicationSource.PVR, VideoContainerType.MPTS, Nothing, False, Nothing, _filename, Nothing), TSIndexer)
            Try
                indexer.IndexPath = _targetPath

                If monitor IsNot Nothing Then
                    monitor.Minimum = 0
                    monitor.Maximum = 100
                    monitor.Value = 0
                End If
                ' IndexPath and TargetFileExtension are both set before Build.
                indexer.TargetFileExtension = ".inx"
                indexer.Build()
                indexer.Start()
                Dim progress As Integer = 0
                ' Progress is used here as 0 to 100; the loop has no timeout and ends only when
                ' IsIndexDone is true.
                While Not indexer.IsIndexDone
                    progress = CInt(indexer.Progress)
                    If monitor IsNot Nothing Then
                        monitor.Value = progress
                    End If
                    Thread.Sleep(50)
                End While
            Finally
                ' Disposed on every path, including after an exception, which reaches the caller.
                indexer.Dispose()
            End Try
        End Sub

#End Region

    End Class

End Namespace
