' Handles subtitle work for recorded video. It runs an external converter that turns SUB subtitle
' files into SRT, and it cuts one SRT file into pieces at the same points used to cut the video.
' ConvertSUBToSRT starts the converter for each output file, polls the converter's log for
' percentage lines, raises UpdateConversionProgress, and then deletes the consumed SUB and IDX
' files. Run loads a document, Split divides it into consecutive time windows with times rebased
' to each window's start, and the chosen pieces are saved. The shared Log helpers write
' timestamped lines to the console and to the shared Logger, swallowing any error.
Imports System.Collections.Generic
Imports System.Linq
Imports System.IO
Imports Microsoft.VisualBasic
Imports System.Text.RegularExpressions
Imports System.Diagnostics
Imports System.Threading
Imports CaptureAndConvert
Imports CaptureAndConvert.Utilities

Namespace Srt
    Public Class SrtSlicer
        Public Delegate Sub DelegateConversionProgress(ByVal progress As Integer)
        ''' <summary>
        ''' Raised from GetConversionProgress with the latest percentage parsed from the converter
        ''' log.
        ''' </summary>
        Public Event UpdateConversionProgress As DelegateConversionProgress
        ''' <summary>
        ''' Folder, relative to the application base directory, used when no log path is given.
        ''' </summary>
        Private Const CVDVR_LOG_FOLDER As String = "Logs\ElvaRia DVR Service"

        Public Property ConversionProgress As Integer
        ''' <summary>
        ''' Shared by every instance and by the shared methods; when it is Nothing, the Log helpers
        ''' write only to the console.
        ''' </summary>
        Public Shared Property Logger As Diagnostics.TextWriterTraceListener
        Public Shared Property WriteToConsole As Boolean = False

        Public Sub New()
            ConversionProgress = 0
        End Sub

        ''' <summary>
        ''' Processes each output name in order, looking for a SUB file with the same base name.
        ''' Returns True only if every converter that was started exited with code 0; missing or
        ''' empty SUB files are skipped without counting as failures. Any exception is logged and
        ''' returns False at once, leaving later chapters unprocessed.
        ''' </summary>
        Public Function ConvertSUBToSRT(ByVal pageID As Integer, ByVal outputFilenames As IList(Of String), ByVal fullPathToLogFile As String) As Boolean
            Try
                Dim returnedFailed As Boolean = False
                Dim loggingDirectoryInfo As DirectoryInfo = Nothing
                ' With no log path, old converter logs in the default folder are deleted first,
                ' unless DirectShowUtils.appSrc is ApplicationSource.TranscodeManager. Each delete
                ' failure is ignored.
                If IsNothing(fullPathToLogFile) Then
                    loggingDirectoryInfo = GetDVRServiceLogDirectoryInfo()
                    Dim deleteFiles As FileInfo() = loggingDirectoryInfo.GetFiles("*" & "_sub2srt_log.txt")
                    For Each f In deleteFiles
                        If DirectShowUtils.appSrc <> ApplicationSource.TranscodeManager Then
                            Try
                                f.Delete()
                            Catch ex As Exception
                            End Try
                        End If
                    Next
                Else
                    loggingDirectoryInfo = New DirectoryInfo(Path.GetDirectoryName(fullPathToLogFile))
                End If

                ' With several outputs and a single log path, each chapter gets its own numbered
                ' log beside that path.
                Dim fullPathToLogFileContainsMultiChapters As Boolean = outputFilenames.Count > 1
                For index As Integer = 1 To outputFilenames.Count

                    Dim inputSubFile As FileInfo = Nothing

                    ' The Finally below runs even on Continue For, so skipped SUB files are
                    ' deleted as well.
                    Try
                        'After conversion, we'll keep only the SRT file. So the SUB file is deleted to save some disk space.
                        inputSubFile = New FileInfo(Path.ChangeExtension(outputFilenames(index - 1), CaptureAndConvert.Constants.FILE_EXTENSION_SUB))
                        Log("Input SUB file: " + inputSubFile.FullName)
                        If Not inputSubFile.Exists Then
                            Log("Could not find SUB file!")
                            Continue For
                        End If
                        Log("Input SUB file size: " + inputSubFile.Length.ToString())
                        If inputSubFile.Length = 0 Then
                            Log("Skip zero-sized SUB file.")
                            Continue For
                        End If

                        Dim newFullPathToLogFile As String = fullPathToLogFile
                        If IsNothing(fullPathToLogFile) Then
                            ' For example, output "movie.ts" gives "movie_sub2srt_log.txt" in the
                            ' default folder.
                            newFullPathToLogFile = Path.Combine(loggingDirectoryInfo.FullName, Path.GetFileNameWithoutExtension(outputFilenames(index - 1)) & "_sub2srt_log.txt")
                        Else
                            If fullPathToLogFileContainsMultiChapters Then
                                ' For example, log "conv.txt" with the second output gives
                                ' "conv_2.txt" in the same folder.
                                newFullPathToLogFile = Path.GetFileNameWithoutExtension(fullPathToLogFile) & "_" & index.ToString & ".txt"
                                newFullPathToLogFile = Path.Combine(loggingDirectoryInfo.FullName, newFullPathToLogFile)
                            End If
                        End If
                        Using dvbSubtitleToSrt As Process = CreateDVBSubtitleToSRTProcess(inputSubFile, pageID, newFullPathToLogFile)
                            dvbSubtitleToSrt.Start()
                            Dim sub2srtLogFileInfo As New FileInfo(newFullPathToLogFile)
                            'Wait for the finished state:
                            While Not dvbSubtitleToSrt.HasExited
                                dvbSubtitleToSrt.WaitForExit(1000)
                                GetConversionProgress(sub2srtLogFileInfo)
                            End While
                            ' If the last reading was not 100, waits two seconds while pumping UI
                            ' messages, then reads the log once more to pick up a late final
                            ' percentage.
                            If Me.ConversionProgress <> 100 Then
                                System.Windows.Forms.Application.DoEvents()
                                System.Threading.Thread.Sleep(2000)
                                GetConversionProgress(sub2srtLogFileInfo)
                            End If
                            If dvbSubtitleToSrt.HasExited Then
                                If dvbSubtitleToSrt.ExitCode <> 0 Then returnedFailed = True
                                Log("Converter status: " + If(dvbSubtitleToSrt.ExitCode = 0, "Success", "Failure : " & dvbSubtitleToSrt.ExitCode.ToString))
                            End If
                        End Using
                    Catch ex As Exception
                        LogException(ex)
                        ConvertSUBToSRT = False
                        Exit Function
                    Finally
                        ' The SUB file and its matching IDX file are deleted after each attempt,
                        ' whether it succeeded, failed or was skipped, so only the SRT output
                        ' remains.
                        If Not IsNothing(inputSubFile) Then
                            inputSubFile.Delete()
                            Dim inputIDXFile As New FileInfo(Path.ChangeExtension(inputSubFile.FullName, CaptureAndConvert.Constants.FILE_EXTENSION_IDX))
                            If inputIDXFile.Exists Then
                                inputIDXFile.Delete()
                            End If
                        End If
                    End Try
                Next
                Return Not returnedFailed
            Catch ex As Exception
                LogException(ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Reads a copy of the log (same name plus "_tmp.txt") rather than the file the converter
        ''' is writing, and takes the last "progress: NN% complete" entry. For example, a last entry
        ''' of "progress: 42% complete" yields "42%" from GetProgressList and sets
        ''' ConversionProgress to 42. Any error resets progress to 0, and the copy is deleted in
        ''' every case.
        ''' </summary>
        Private Sub GetConversionProgress(ByVal sub2srtLogfileInfo As FileInfo)
            If sub2srtLogfileInfo.Exists Then
                Dim tmpLogfile As String = Path.Combine(sub2srtLogfileInfo.DirectoryName, sub2srtLogfileInfo.Name & "_tmp.txt")

                Dim tmpLogfileInfo As New FileInfo(tmpLogfile)
                Try
                    sub2srtLogfileInfo.CopyTo(tmpLogfile, True)
                    Using sr As New StreamReader(tmpLogfileInfo.FullName)
                        Dim content As String = sr.ReadToEnd()
                        Dim progressList As IList(Of String) = GetProgressList(content)
                        If Not IsNothing(progressList) AndAlso progressList.Count > 0 Then
                            Me.ConversionProgress = CInt(progressList.Last.Substring(0, progressList.Last.IndexOf("%")))
                            Log(String.Format("SUB2SRT ConversionProgress: {0}%", ConversionProgress.ToString))
                            RaiseEvent UpdateConversionProgress(Me.ConversionProgress)
                        End If
                    End Using
                Catch ex As Exception
                    Me.ConversionProgress = 0
                    LogException(ex)
                Finally
                    If (tmpLogfileInfo.Exists) Then tmpLogfileInfo.Delete()
                End Try

            End If
        End Sub

        ''' <summary>
        ''' Returns the captured percentages with their "%" sign, in the order they appear; the list
        ''' is empty when nothing matches.
        ''' </summary>
        Private Function GetProgressList(ByVal data As String) As List(Of String)
            Dim progressList As New List(Of String)()
            For Each mi As Match In Regex.Matches(data, "progress: (?<percentage>\d{1,3}%) complete")
                progressList.Add(mi.Groups("percentage").Value)
            Next
            Return progressList
        End Function

        Private Function GetDVRServiceLogDirectoryInfo() As DirectoryInfo
            Return New DirectoryInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, CVDVR_LOG_FOLDER))
        End Function

        ''' <summary>
        ''' Builds the converter process but does not start it; the caller starts and disposes it.
        ''' The page ID is passed in hex, so 888 becomes "/P0x378". It is followed by the quoted
        ''' input SUB path, the output SRT path (same base name with the SRT extension) and the log
        ''' path.
        ''' </summary>
        Protected Function CreateDVBSubtitleToSRTProcess(ByVal fullPathToInputSubFile As FileInfo, ByVal pageID As Integer, ByVal fullPathToLogFile As String) As Process
            LnLog("CreateDVBSubtitleToSRTProcess...")
            Dim exeName As String = """.\CuneiForm\CVDVBSub2SRT.exe"""
            Dim exeFolder As String = Path.GetDirectoryName(".\CuneiForm\CVDVBSub2SRT.exe")
            Dim outputSrtFilename As String = Path.ChangeExtension(fullPathToInputSubFile.FullName, CaptureAndConvert.Constants.FILE_EXTENSION_SRT)
            Dim args As String = String.Format(" /P0x{0:x}  ""{1}"" ""{2}"" ""{3}""", pageID, fullPathToInputSubFile, outputSrtFilename, fullPathToLogFile)
            Dim dvbSubtitleToSrt As New Process()
            dvbSubtitleToSrt.StartInfo.FileName = exeName
            dvbSubtitleToSrt.StartInfo.Arguments = args
            dvbSubtitleToSrt.StartInfo.WorkingDirectory = exeFolder
            ' Runs the converter directly rather than through the shell, without opening a console
            ' window.
            dvbSubtitleToSrt.StartInfo.UseShellExecute = False
            dvbSubtitleToSrt.StartInfo.CreateNoWindow = True
            dvbSubtitleToSrt.EnableRaisingEvents = False
            Log("Process name: " + exeName)
            Log("Process arguments: " + args)
            Return dvbSubtitleToSrt
        End Function
        ''' <summary>
        ''' Splices an .srt with a set of split points. These points are the same as is used for video/audio slicing
        ''' </summary>
        ''' Consider for 100 second Video the splits were at 23 seconds and at 42 seconds.
        ''' in this case the array will have the following values (as ticks):
        ''' [
        '''    0  = '00:00:23.000'
        '''    1  = '00:00:42.000'
        ''' ]
        ''' <param name="desiredSegments">Desired Segment array. If you want to delete second segment. pass {1, 0, 0}</param>
        Public Shared Sub Run(ByVal source As String, ByVal splitPoints() As Long, ByVal desiredSegments() As Boolean, ByVal outputNames() As String)
            ' Split points arrive as ticks at 10,000,000 per second, so 230000000 is 23 s. Split
            ' yields one more piece than there are points, and pieces flagged True in
            ' desiredSegments are saved in order to successive outputNames, stopping when the
            ' names run out. Example: with points at 23 s and 42 s, flags {True, False, True} and
            ' names {"a","b"}, the 0–23 s piece goes to "a" and the piece after 42 s goes to "b".
            ' A missing source file is only logged.
            LnLog("SrtSplicer:Run...")
            Log("source .srt file: " + source)
            ' The upper bound is Length - 1, so this array has exactly one TimeSpan per split
            ' point.
            Dim tSplitPoints(splitPoints.Length - 1) As TimeSpan
            For i As Integer = 0 To splitPoints.Length - 1
                tSplitPoints(i) = New TimeSpan(splitPoints(i))
            Next
            If (File.Exists(source)) Then
                Log("srt file is found.")
                Dim srt As New SrtDocument()
                srt.Load(source)
                Log("srt file is loaded.")
                Dim result() As SrtDocument = Split(srt, tSplitPoints)
                Log("number of spliced srt file: " + result.Count.ToString())
                Dim j As Integer = 0
                For i As Integer = 0 To desiredSegments.Length - 1
                    If (j >= outputNames.Length) Then
                        Exit For
                    End If
                    If (desiredSegments(i)) Then
                        result(i).Save(outputNames(j))
                        j += 1
                    End If
                Next
            Else
                LnLog("srt file is not found.")
            End If
        End Sub

        Public Shared Function Split(ByVal source As SrtDocument, ByVal splitPoints() As TimeSpan) As SrtDocument()
            ' Walks the segments once with a shared enumerator, so segments must be sorted by
            ' StartTime and split points must be ascending. Window i runs from the previous point
            ' (or zero) up to point i (or TimeSpan.MaxValue for the last window). A segment
            ' belongs to the window in which it starts and is rebased by that window's start; a
            ' segment that starts before a split but ends after it stays whole in the earlier
            ' window. Example: segments at 10, 30 and 50 s with points at 23 and 42 s start at 10
            ' s, 7 s and 8 s in the three pieces.
            LnLog("SrtSplicer:Split...")
            Dim result(splitPoints.Length) As SrtDocument
            Dim enumerator As IEnumerator(Of SrtSegment) = source.Segments.GetEnumerator()
            Dim fin As Boolean = Not enumerator.MoveNext()
            For i As Integer = 0 To splitPoints.Length
                Dim startTime As TimeSpan = If(i > 0, splitPoints(i - 1), TimeSpan.Zero)
                Dim endTime As TimeSpan = If(i < splitPoints.Length, splitPoints(i), TimeSpan.MaxValue)
                Dim dest As New SrtDocument()
                result(i) = dest

                ' An empty source gives an empty document for every window.
                If Not fin Then
                    Dim index As Integer = 0
                    Dim srtSegment As SrtSegment
                    Do
                        srtSegment = enumerator.Current

                        ' A segment starting at or after endTime is not consumed; the enumerator
                        ' stays on it, so the next window begins with that segment.
                        If (srtSegment.StartTime < endTime) Then
                            ' Indexes restart at 0 in each piece, and the SrtSegment constructor
                            ' copies the subtitle lines.
                            dest.Segments.Add(New SrtSegment(index, (srtSegment.StartTime - startTime), (srtSegment.EndTime - startTime), srtSegment.Subtitles))
                            index += 1
                            fin = Not enumerator.MoveNext()
                        End If
                    Loop Until (fin OrElse srtSegment.StartTime >= endTime)
                End If
            Next

            Return result
        End Function

        ''' <summary>
        ''' Errors from the console, the logger or the timestamp are swallowed, so logging never
        ''' interrupts the caller.
        ''' </summary>
        Public Shared Sub Log(msg As String)
            Try
                If WriteToConsole Then
                    Console.WriteLine(String.Format("{0} {1}", DirectShowUtils.Instance().GetNowTime(), msg))
                    Console.Out.Flush()
                End If
                If Not IsNothing(msg) AndAlso Not IsNothing(Logger) Then
                    Logger.WriteLine(String.Format("{0} {1}", DirectShowUtils.Instance().GetNowTime(), msg))
                    Logger.Flush()
                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Same as Log, but with a blank line before the entry.
        ''' </summary>
        Public Shared Sub LnLog(msg As String)
            Try
                If WriteToConsole Then
                    Console.WriteLine(String.Format("{0}{1} {2}", vbCrLf, DirectShowUtils.Instance().GetNowTime(), msg))
                    Console.Out.Flush()
                End If
                If Not IsNothing(msg) AndAlso Not IsNothing(Logger) Then
                    Logger.WriteLine(String.Format("{0}{1} {2}", vbCrLf, DirectShowUtils.Instance().GetNowTime(), msg))
                    Logger.Flush()
                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Same as Log, but with a blank line after the entry.
        ''' </summary>
        Public Shared Sub LogLn(msg As String)
            Try
                If WriteToConsole Then
                    Console.WriteLine(String.Format("{0} {1}{2}", DirectShowUtils.Instance().GetNowTime(), msg, vbCrLf))
                    Console.Out.Flush()
                End If
                If Not IsNothing(msg) AndAlso Not IsNothing(Logger) Then
                    Logger.WriteLine(String.Format("{0} {1}{2}", DirectShowUtils.Instance().GetNowTime(), msg, vbCrLf))
                    Logger.Flush()
                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Writes the full exception text. When Logger is Nothing, the resulting error is caught
        ''' after the console output has already been written.
        ''' </summary>
        Private Shared Sub LogException(ex As Exception)
            Try
                If Not IsNothing(ex) Then
                    If WriteToConsole Then
                        Console.WriteLine(ex.ToString())
                        Console.Out.Flush()
                    End If
                    Logger.WriteLine(ex.ToString())
                    Logger.Flush()
                End If
            Catch ex2 As Exception
            End Try
        End Sub
    End Class
End Namespace
