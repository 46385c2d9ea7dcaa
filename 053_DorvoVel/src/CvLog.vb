' Keeps one shared trace listener that writes to DorvoVelLog.txt. StartLogging creates the Logs
' folder and the listener, then registers it with Trace and the CaptureAndConvert logger.
' RecordMessage appends entries, and StopLogging writes a last entry, then closes and unregisters
' the listener. ResetLog runs stop, clean-up and start in that order, so the file is closed before
' any deletion. Every method swallows all exceptions except ThreadAbortException, so a logging
' failure does not reach the caller.
Option Explicit On
Option Strict On
Option Infer Off

Imports System.IO
Imports System.IO.Path
Imports CaptureAndConvert.Utilities.Logger
Imports ElvaRiaPackageUtil

Friend Class CvLog
    Private Shared cntCulture As System.Globalization.CultureInfo = Nothing
    ''' <summary>
    ''' This stays Nothing until StartLogging succeeds. Any RecordMessage call before then fails
    ''' inside its Try, and the message is dropped.
    ''' </summary>
    Private Shared cntLogWriter As TextWriterTraceListener = Nothing

    Friend Shared Sub StartLogging()
        Dim lsLogDir As String = String.Empty
        Dim lsLogFile As String = String.Empty

        Try
            ': Get Log Directory
            lsLogDir = Combine(AppDomain.CurrentDomain.BaseDirectory, "Logs\")
            If Not Directory.Exists(lsLogDir) Then
                Directory.CreateDirectory(lsLogDir)
            End If

            ': Create Log File
            lsLogFile = lsLogDir & CvConstants.EDITOR_LOG_NAME

            ': The TextWriterTraceListener can be created to accept a filename as a string, stream, or writer.
            cntLogWriter = New TextWriterTraceListener(lsLogFile)

            ': Add the log file to the listener collection
            CaptureAndConvert.Utilities.Logger.AddLogFile(cntLogWriter) 'CaptureAndConvert.dll
            ' Registering with Trace also sends every Trace.Write in the program to this file.
            Trace.Listeners.Add(cntLogWriter)
            ': Automatically flush - call Flush() after every write
            Trace.AutoFlush = True

            ': Log Culture
            cntCulture = Globalization.CultureInfo.CurrentCulture

            RecordMessage(Nothing, "Log started.", "{8FF4B158-50A9-4758-9B56-1AFABDC4D8EC}")
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
        End Try
    End Sub

    Friend Shared Sub StopLogging()
        Try
            If cntLogWriter IsNot Nothing Then
                RecordMessage(Nothing, "Log stopped.", "{3086EFDB-7CF3-4eb0-8128-4CEADA762647}")

                ' The final entry is written before Close, so it reaches the file.
                cntLogWriter.Flush()
                cntLogWriter.Close()

                ' Removing the listener keeps later Trace output away from the closed writer.
                Trace.Listeners.Remove(cntLogWriter)
            End If
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
        End Try
    End Sub

    Friend Shared Sub CleanUpLog()
        Dim lsLogDir As String = String.Empty
        Dim lcLogInfo As FileInfo = Nothing
        Dim lcCvNetEx As ElvaRiaPackageUtil.CvNetEx = Nothing

        Try
            lcCvNetEx = New CvNetEx

            ' This folder comes from CvNetEx, not from the AppDomain base directory that
            ' StartLogging uses.
            lsLogDir = lcCvNetEx.GetLibraryServerExecutableDirPath() & "Logs\"
            lcLogInfo = New FileInfo(lsLogDir & CvConstants.EDITOR_LOG_NAME)
            ' If the file is missing, Length throws, the catch swallows it, and nothing happens.
            If lcLogInfo.Length > CvConstants.MAX_LOG_FILE_SIZE Then
                lcLogInfo.Delete()
            End If
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
        Finally
            If lcCvNetEx IsNot Nothing Then
                lcCvNetEx.Dispose()
            End If
        End Try
    End Sub

    Friend Shared Sub ResetLog()
        ' The file must be closed before CleanUpLog can delete it. The restart then opens a fresh
        ' file.
        StopLogging()
        CleanUpLog()
        StartLogging()
    End Sub


    Friend Shared Sub RecordMessage(ByVal lpEx As Exception, ByVal lpMsg As String, ByVal lpTraceCode As String)
        Dim lsFullMsg As String = String.Empty

        Try
            ' The entry is a timestamp, the message, "Trace Code: ..." and the exception text,
            ' each ending in CrLf; Nothing parts are skipped. WriteLine adds one more break, which
            ' leaves a blank line between entries. The timestamp uses the culture's general
            ' format, not TIME_STAMP_FORMAT.
            lsFullMsg += DateTime.Now.ToString(cntCulture) & ControlChars.CrLf

            If lpMsg IsNot Nothing Then
                lsFullMsg += lpMsg & ControlChars.CrLf
            End If

            If lpTraceCode IsNot Nothing Then
                lsFullMsg += "Trace Code: " & lpTraceCode & ControlChars.CrLf
            End If

            If lpEx IsNot Nothing Then
                lsFullMsg += lpEx.ToString & ControlChars.CrLf
            End If

            cntLogWriter.WriteLine(lsFullMsg)
            ' Trace.AutoFlush applies only to writes made through Trace. This write goes straight
            ' to the listener, so it needs its own Flush.
            cntLogWriter.Flush()
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
        End Try
    End Sub
End Class
