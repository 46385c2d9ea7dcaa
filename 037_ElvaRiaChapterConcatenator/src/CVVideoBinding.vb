' Keeps one video's title and record together with its merge state for a list of merge items:
' status, failure count, transcode index, error icon, selection flag and transcode log path.
' ToString builds a multi-line summary, HasError treats a set icon as the error flag, and
' FoundTranscodeLog checks the log file on disk.
Imports System.IO
Imports System.Text
Imports ElvaRiaPackageUtil

Public Class CVVideoBinding
    Public Property VideoTitle As String = String.Empty
    Public Property VideoObj As CvdbRecord = Nothing
    Public Property MergeStatus As MergeStates = MergeStates.ReadyForMerge
    Public Property NumbreOfFailures As Integer = 0
    Public Property TranscodeIndex As Integer = 0
    Public Property errorIcon As Image = Nothing
    Public Property Selected As Boolean = True
    Public Property FullPathToTranscodeLog As String = Nothing

    Public Sub New()
    End Sub

    Public Sub New(ByVal vt As String, ByVal vr As CvdbRecord)
        VideoTitle = vt
        VideoObj = vr
    End Sub

    Public Overrides Function ToString() As String
        Dim sb As New StringBuilder()
        sb.Append(String.Format("VideoTitle: {0}{1}", VideoTitle, vbCrLf))
        sb.Append(String.Format("VideoObj: {0}{1}", VideoObj.ID, vbCrLf))
        sb.Append(String.Format("MergeStatus: {0}{1}", MergeStatus.ToString(), vbCrLf))
        sb.Append(String.Format("NumbreOfFailures: {0}", NumbreOfFailures.ToString()))
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' An item counts as failed only through errorIcon, so setting the icon to Nothing also clears
    ''' the error.
    ''' </summary>
    Public Function HasError() As Boolean
        Return Not IsNothing(errorIcon)
    End Function

    ''' <summary>
    ''' A Nothing path short-circuits before File.Exists is called, and any exception raised by the
    ''' check becomes False.
    ''' </summary>
    Public Function FoundTranscodeLog() As Boolean
        Try
            Return Not IsNothing(FullPathToTranscodeLog) AndAlso File.Exists(FullPathToTranscodeLog)
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
