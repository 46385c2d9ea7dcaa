' Transcodes one video file into the default DVR capture folder and reports whether it worked.
' TranscodeVideo builds a conversion context and a service container, lets a converter from the
' factory run it, and logs to a file that exists only for that run. A stop request from the
' progress form sets a flag and stops the running converter, and the Finally block uses that flag
' to tell a user cancel from an error. Output from a failed or cancelled run is deleted, and the
' converter is disposed each time. Messages the converter sends through this object as its message
' service go to the general logger.
Imports System.Diagnostics.CodeAnalysis

Imports ElvaRia.Components.MediaEditor.VideoConversion
Imports CaptureAndConvert.Utilities
Imports CaptureAndConvert
Imports CaptureAndConvert.Dialogs
Imports System.Threading

Imports ElvaRia.Components.MediaEditor
Imports ElvaRia.Components.DVRUtility
Imports ElvaRia.MediaStore.Components
Imports ElvaRia.Exchange.Components
Imports ElvaRia.Upload.Components
Imports ElvaRia.Data.Local
Imports ElvaRia.VideoStitcher.Components

Imports System.IO
Imports ElvaRiaPackageUtil
Imports ElvaRia.Options

#Region "VideoTranscoder Class"
Public Class VideoTranscoder
    Inherits MessageBoxService

    ''' <summary>
    ''' Set only while TranscodeVideo runs and cleared in its Finally block, so a stop request
    ''' outside a run only sets the abort flag.
    ''' </summary>
    Private _converter As IVideoConverter = Nothing

    ''' <summary>
    ''' Set by the stop handler and cleared when a conversion starts; it tells a user cancel
    ''' apart from an error.
    ''' </summary>
    Dim userAbortsTranscoding As Boolean = False
    ''' <summary>
    ''' Progress form to show progress of the current operation.
    ''' </summary>
    Private _progressForm As MainForm = Nothing

    ''' <summary>
    ''' Creates a transcoder that reports progress to the given form.
    ''' </summary>
    Sub New(ByVal progressForm As MainForm)
        MyBase.New(progressForm)
        _progressForm = progressForm
        ' The handler is wired once per instance, so every later TranscodeVideo call on this
        ' object can be stopped from the form.
        AddHandler _progressForm.EventUserAbortMerge, AddressOf Me.OnUserAbortMerge

        _progressForm.EnableStopMergeControl(True)
    End Sub

    ''' <summary>
    ''' Returns True only when the converter was not aborted and reported at least one output file.
    ''' outputFile can be set even when False is returned, but that file is deleted. errorMsg is set
    ''' only for failures the user did not cause.
    ''' </summary>
    Public Function TranscodeVideo(ByVal pendingTranscodeVideoFile As String, ByVal fullPathTotranscodeLog As String, ByRef outputFile As String, ByRef errorMsg As String) As Boolean
        Dim result As Boolean = False
        Dim logListener As TextWriterTraceListener = Nothing
        Try
            outputFile = Nothing
            errorMsg = Nothing
            ' Reset here so that a stop from an earlier run is not read as a cancel of this one.
            userAbortsTranscoding = False

            ' add a file logger for the duration of the conversion
            logListener = New TextWriterTraceListener(fullPathTotranscodeLog)
            Logger.AddLogFile(logListener)

            ' setup parameters for Transcode
            Dim context As New ElvaRia.Components.MediaEditor.VideoConversion.ConversionContext()
            context.[Strategy] = ConversionStrategy.Transcoding
            context.ApplicationSource = ApplicationSource.DVR

            ' One source file with no split points and one enabled segment, so the whole file is
            ' converted as a single segment.
            context.SourceFileNames = New String() {pendingTranscodeVideoFile}
            context.UseFrame = False
            context.SplitPoints = New Long() {}
            context.EnabledSegments = New Boolean() {True}
            context.TargetDirectory = DirectShowUtils.Instance().GetFullPathToDefaultCaptureFolder(ApplicationSource.DVR)
            context.IndexPath = DirectShowUtils.Instance().GetFullPathToDefaultCaptureFolder(ApplicationSource.DVR)

            Dim services As New System.ComponentModel.Design.ServiceContainer()
            services.AddService(GetType(ElvaRia.Components.MediaEditor.VideoConversion.ConversionContext), context)
            ' Registering Me as the message service sends converter messages to WriteLine below.
            services.AddService(GetType(IMessageService), Me)

            _converter = VideoConverterFactory.CreateConverter(context)

            ' The progress monitor is optional; if it cannot be created, it is removed and the
            ' conversion runs without progress reporting.
            Try
                If (Not IsNothing(_progressForm)) Then
                    Dim monitor As ElvaRia.Components.MediaEditor.IProgressMonitor = New ElvaRia.Components.MediaEditor.ProgressBarMonitor(_progressForm.prgProgress)
                    services.AddService(GetType(ElvaRia.Components.MediaEditor.IProgressMonitor), monitor)
                End If
            Catch ex As Exception
                services.RemoveService(GetType(ElvaRia.Components.MediaEditor.IProgressMonitor))
            End Try

            _converter.Run(services)

            ' get the output file from converter
            If (Not IsNothing(_converter.OutputFileNames)) AndAlso (_converter.OutputFileNames.Count() > 0) Then
                outputFile = _converter.OutputFileNames(0)
            End If
            ' Example: no abort and one output file gives True; an abort after writing one file
            ' gives False, and that file is deleted in Finally.
            result = Not _converter.Aborted AndAlso (Not IsNothing(_converter.OutputFileNames)) AndAlso (_converter.OutputFileNames.Count() > 0)

            Application.DoEvents()

            Return result
        Catch te As Threading.ThreadAbortException
            Log.LoggerManager(Of GeneralLogger).RecordMessage(te, Nothing, "{46232426-D70C-4393-BD55-3623704B92A9}")
            Return result
        Catch ex As Exception
            Log.LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "")
            Beep()
            Thread.Sleep(200)
            Beep()
            Thread.Sleep(200)
            Beep()
            Return False
        Finally
            ' Runs on every path, including exceptions, and treats either a converter abort or a
            ' False result as failure.
            If (Not IsNothing(_converter) AndAlso _converter.Aborted) OrElse (Not result) Then

                ' A user cancel leaves errorMsg as Nothing, so the caller can tell it apart from
                ' an error.
                If (userAbortsTranscoding) Then
                    Log.LoggerManager(Of GeneralLogger).RecordMessage(Nothing, String.Format("Conversion is aborted by user on file - {0}", pendingTranscodeVideoFile), "{59DF3414-0D37-432B-A83B-F7FF281D1EEE}")
                Else
                    errorMsg = "The conversion is aborted due to error."
                    Log.LoggerManager(Of GeneralLogger).RecordMessage(Nothing, String.Format("Conversion is aborted on file - {0}", pendingTranscodeVideoFile), "{0ADA8F4F-26DC-498F-9B29-0A464F83B4A0}")
                End If

                If (Not IsNothing(_converter) AndAlso (Not IsNothing(_converter.OutputFileNames)) AndAlso (_converter.OutputFileNames.Count() > 0)) Then
                    DeleteTempFiles(_converter.OutputFileNames(0))
                End If

            End If
            ' Disposing and clearing here stops a later stop event from calling Stop on a disposed
            ' converter.
            If (_converter IsNot Nothing) Then
                _converter.Dispose()
                _converter = Nothing
            End If
            ' The conversion's log file is closed and written to no more.
            Logger.CloseLogFileAndRemoveFromTraceListener(logListener)
        End Try
    End Function

    Protected Shared Sub DeleteTempFiles(ByVal filePath As String)
        Try
            If (Not String.IsNullOrEmpty(filePath)) Then
                If (File.Exists(filePath)) Then
                    ' The attributes are reset because File.Delete fails on read-only files; any
                    ' error is logged and not thrown.
                    File.SetAttributes(filePath, FileAttributes.Normal)
                    File.Delete(filePath)
                End If
            End If
        Catch ex As Exception
            Log.LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{C3EDD13B-A14C-45B3-A1CB-7FFB625194EA}")
        End Try
    End Sub

    Protected Sub OnUserAbortMerge(ByVal sender As Object, ByVal e As EventArgs)
        Try
            userAbortsTranscoding = True
            If (Not IsNothing(_converter)) Then Me._converter.Stop()
        Catch ex As Exception
            Log.LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{03A2DE51-6FB3-4F73-9F09-16E1CCA0D43E}")
        End Try
    End Sub

    ''' <summary>
    ''' Converter messages sent through the message service are logged and not shown to the user.
    ''' </summary>
    Public Overrides Sub WriteLine(ByVal text As String)
        Log.LoggerManager(Of GeneralLogger).RecordMessage(Nothing, text, "")
    End Sub
End Class

#End Region
