' Provides a shared log file for the DVR service and chooses a conversion strategy for an input
' file. The log writer is created lazily on first use. CreateLogWriter splits the existing log
' into sessions at separator lines and keeps only the newest nine when there are more. It then
' writes a fresh separator and hands the listener to Logger.AddLogFile. The three log methods are
' synchronized shared methods and lock on the same type object as DVRLogger, so creation and
' writes never overlap. Logging errors are swallowed, so logging never throws to the caller.
' GetConversionStrategy decides from the file extension and, for wmv or mp4, from the audio checks
' in DirectShowUtils.
Imports System.IO
Imports System.Collections.Generic
Imports System.Runtime.CompilerServices
Imports CaptureAndConvert
Imports CaptureAndConvert.Utilities
Imports ElvaRia.Components.MediaEditor
Imports ElvaRia.Components.MediaEditor.VideoConversion
Imports OBLETRA.Utility

Public Class DVRUtility

#Region "Member Variables"
        ''' <summary>
        ''' Stays Nothing until the first successful CreateLogWriter; if creation fails, the next
        ''' log call tries again.
        ''' </summary>
        Private Shared _logWriter As System.Diagnostics.TextWriterTraceListener = Nothing
#End Region

#Region "Properties"
    Public Shared ReadOnly Property DVRLogger() As System.Diagnostics.TextWriterTraceListener
            Get
                ' Synchronized shared methods lock on the same type object, so this property and
                ' the log methods serialize against each other.
                SyncLock GetType(DVRUtility)
                    If _logWriter Is Nothing Then
                        CreateLogWriter()
                    End If

                    Return _logWriter
                End SyncLock
            End Get
        End Property
#End Region

#Region "Static Functions"
        Private Shared Sub CreateLogWriter()
            ' The number of older sessions kept, counted by separator groups.
            Const MaxLogCount As Integer = 9
            ' Each session starts with this line of 150 '=' characters; lines are matched against
            ' it exactly to find session boundaries.
            Dim LogSeperator As String = New String("="c, 150)

            Dim LogList As New List(Of List(Of String))

            Dim LogFolderStr As String = OBLETRA.Utility.CV247Utility.Instance().GetDVRServiceLogDirectoryInfo.FullName
            If Not Directory.Exists(LogFolderStr) Then
                Directory.CreateDirectory(LogFolderStr)
            End If
            Dim LogFileName As String = Path.Combine(LogFolderStr, "ElvaRiaDVRLog.txt")
            ' The file is opened, not truncated. After the reader reaches the end of the file, the
            ' stream is positioned at the end, so the writer in the Else branch appends.
            Dim LogFileStream As New FileStream(LogFileName, FileMode.OpenOrCreate, FileAccess.ReadWrite)
            Dim LogFileReader As New StreamReader(LogFileStream)
            Dim line As String = Nothing
            Dim ListUnit As New List(Of String)
            Do
                line = LogFileReader.ReadLine()
                If Not line Is Nothing Then
                    ' A separator starts a new group only when the current group has lines, and it
                    ' belongs to the new group. For example, "a", SEP, "b", SEP, "c" gives ["a"],
                    ' [SEP,"b"], [SEP,"c"].
                    If line = LogSeperator AndAlso ListUnit.Count > 0 Then
                        LogList.Add(ListUnit)
                        ListUnit = New List(Of String)
                    End If
                    ListUnit.Add(line)
                End If
            Loop While Not line Is Nothing
            If ListUnit.Count > 0 Then
                LogList.Add(ListUnit)
            End If
            Dim LogFileWriter As StreamWriter
            If LogList.Count > MaxLogCount Then
                LogFileStream.Close()
                ' FileMode.Create truncates the file, so only the groups written below remain.
                LogFileStream = New FileStream(LogFileName, FileMode.Create, FileAccess.ReadWrite)
                LogFileWriter = New StreamWriter(LogFileStream)
                LogFileWriter.AutoFlush = True

                ' With 12 groups, i runs from 3 to 11, so the 9 newest groups are kept.
                For i As Integer = LogList.Count - MaxLogCount To LogList.Count - 1
                    For Each LineStr As String In LogList(i)
                        LogFileWriter.WriteLine(LineStr)
                    Next
                Next
            Else
                LogFileWriter = New StreamWriter(LogFileStream)
                LogFileWriter.AutoFlush = True
            End If
            ' Marks the start of this session, so the next run counts it as a group.
            LogFileWriter.WriteLine(LogSeperator)

            _logWriter = New System.Diagnostics.TextWriterTraceListener(LogFileWriter)
            Logger.AddLogFile(_logWriter)
        End Sub
        <MethodImpl(MethodImplOptions.Synchronized)> _
        Public Shared Overloads Sub Log(ByVal msg As String)
            Try
                ' Each log method creates the writer itself, so a call that comes before DVRLogger
                ' is ever read still logs.
                If _logWriter Is Nothing Then
                    CreateLogWriter()
                End If

                ' A Nothing message is ignored, and so is the case where writer creation failed.
                If Not IsNothing(msg) AndAlso Not IsNothing(_logWriter) Then
                    _logWriter.WriteLine(String.Format("{0} {1}", DirectShowUtils.Instance().GetNowTime(), msg))
                    _logWriter.Flush()
                End If
            Catch ex As Exception
                '' just ignore if file access exception
            End Try
        End Sub
        <MethodImpl(MethodImplOptions.Synchronized)> _
        Public Shared Overloads Sub LnLog(ByVal msg As String)
            Try
                If _logWriter Is Nothing Then
                    CreateLogWriter()
                End If

                If Not IsNothing(msg) AndAlso Not IsNothing(_logWriter) Then
                    ' LnLog puts a blank line before the entry and LogLn puts one after it, so a
                    ' LnLog at the start of a step and a LogLn at its end frame that step's
                    ' entries.
                    _logWriter.WriteLine(String.Format("{0}{1} {2}", vbCrLf, DirectShowUtils.Instance().GetNowTime(), msg))
                    _logWriter.Flush()
                End If
            Catch ex As Exception
                '' just ignore if file access exception
            End Try
        End Sub
        <MethodImpl(MethodImplOptions.Synchronized)> _
        Public Shared Overloads Sub LogLn(ByVal msg As String)
            Try
                If _logWriter Is Nothing Then
                    CreateLogWriter()
                End If

                If Not IsNothing(msg) AndAlso Not IsNothing(_logWriter) Then
                    _logWriter.WriteLine(String.Format("{0} {1}{2}", DirectShowUtils.Instance().GetNowTime(), msg, vbCrLf))
                    _logWriter.Flush()
                End If
            Catch ex As Exception
                '' just ignore if file access exception
            End Try
        End Sub
        ''' <summary>
        ''' Get conversion strategy based on the video container type and encoder type.
        ''' </summary>
        ''' <param name="inputFilePath">Input video file path</param>
        ''' <returns>conversion strategy</returns>
        ''' <remarks>Other checks can be built in for more complex conversion strategy.  Currently supported special strategy includes:
        ''' 1) audio only DVR files
        ''' </remarks>
        Public Shared Function GetConversionStrategy(ByVal inputFilePath As String) As ConversionStrategy

            ' Stays Default unless one of the container checks below picks a special case.
            Dim strategy As ConversionStrategy = ConversionStrategy.Default
            Try
                If String.IsNullOrEmpty(inputFilePath) Then
                    Return ConversionStrategy.Undefined
                End If

                ' The container type comes only from the file extension.
                Dim containerType As VideoContainerType = DirectShowUtils.Instance().GetSourceVideoContainerType(IO.Path.GetExtension(inputFilePath))
                '' Pure audio DVR files can be divided into two categories
                '' 1. ASF encoded with MMA encoder
                '' 2. MPEG2 in MPEG4 container encoded
                If containerType = VideoContainerType.wmv OrElse containerType = VideoContainerType.mp4 Then
                    Dim audioTypeFromContainer As AudioEncodingType = AudioEncodingType.Undefined
                    ' The file counts as audio if its content holds audio data only, or if its
                    ' container type is an audio type; otherwise wmv and mp4 stay Default. The
                    ' detected audio type is written into audioTypeFromContainer.
                    If DirectShowUtils.Instance.ContainerHasAudioDataOnly(ApplicationSource.ElvaRia247Player, inputFilePath, audioTypeFromContainer) OrElse _
                        DirectShowUtils.Instance.IsAudioContainerType(ApplicationSource.ElvaRia247Player, containerType) Then
                        strategy = ConversionStrategy.Audio
                    End If
                ElseIf containerType = VideoContainerType.m2ts Then
                ' An m2ts file always gets the live video conversion strategy.
                strategy = ConversionStrategy.VideoLiveConversion
                End If
            Catch ex As Exception
                ' Any exception during detection yields Undefined, the same result as an empty
                ' path, and the error is logged.
                strategy = ConversionStrategy.Undefined
                Log(String.Format("Fail to retrieve conversion strategy due to exception: {0}", ex.ToString))
            End Try
            Return strategy

        End Function

#End Region

    End Class
