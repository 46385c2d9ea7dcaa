Imports System.IO

''' <summary>
''' The Podcast Manager's log: each call appends one time-stamped line to PodcastManager.log beside
''' the program. A failure to write is ignored, so logging never stops the caller.
''' </summary>
Public Class Log

    Private Shared ReadOnly SyncRoot As New Object()

    Public Shared ReadOnly Property LogFilePath() As String
        Get
            Return Path.Combine(Application.StartupPath, "PodcastManager.log")
        End Get
    End Property

    Public Shared Sub WriteInfo(ByVal message As String)
        Write("INFO", message)
    End Sub

    Public Shared Sub WriteError(ByVal message As String)
        Write("ERROR", message)
    End Sub

    Private Shared Sub Write(ByVal level As String, ByVal message As String)
        Try
            SyncLock SyncRoot
                File.AppendAllText(LogFilePath, String.Format("{0:yyyy-MM-dd HH:mm:ss} {1} {2}{3}", DateTime.Now, level, message, Environment.NewLine))
            End SyncLock
        Catch
        End Try
    End Sub
End Class
