''' <summary>
''' Converts between TimeSpan values and text: a fixed hours:minutes:seconds.milliseconds form that
''' ConvertToTimeString writes and ConvertToTimeSpan reads back, and a spelled-out form such as 1
''' Hour 2 Minutes 3 Seconds. Each method logs a failure and returns an empty string or
''' TimeSpan.Zero instead of throwing, except for thread aborts, which are rethrown.
''' </summary>
Friend Class CvConverter
#Region " Methods "
    ''' <summary>
    ''' Uses the Hours component, not TotalHours, so whole days are dropped: 1 day 2 h 3 min 4.5 s
    ''' gives 02:03:04.500.
    ''' </summary>
    Friend Shared Function ConvertToTimeString(ByVal lpTime As TimeSpan) As String
        Dim strTimeString As String = String.Empty
        Try
            strTimeString &= lpTime.Hours.ToString("00") & ":" & _
                             lpTime.Minutes.ToString("00") & ":" & _
                             lpTime.Seconds.ToString("00") & "." & _
                             lpTime.Milliseconds.ToString("000")
            Return strTimeString
        Catch ex As System.Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while converting time span to string.", "{CE8552A4-1D17-43ec-BA47-67B85F2D8E3F}")
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Builds the text from the smallest unit up, prepending each larger one. For 1 h 2 min 3 s the
    ''' seconds step gives 3 Seconds, minutes prepend 2 Minutes, hours prepend 1 Hour, days are
    ''' skipped because TotalDays floors to 0, and the trim yields 1 Hour 2 Minutes 3 Seconds.
    ''' </summary>
    Friend Shared Function ConvertToTimeStringWithText(ByVal lpTime As TimeSpan) As String
        Dim strResult As String = String.Empty
        Try
            ' A negative span fails every one of these checks and comes out as an empty string.
            If lpTime.TotalSeconds >= 0 Then
                ' Milliseconds are shown only when the span is under one second: 250 ms gives 250
                ' Milliseconds and zero gives 0 Minute.
                If Math.Floor(lpTime.TotalSeconds) = 0.0R Then
                    If lpTime.Milliseconds = 0 Then
                        strResult = "0 Minute"
                    ElseIf lpTime.Milliseconds = 1 Then
                        strResult = lpTime.Milliseconds & " Millisecond"
                    Else
                        strResult = lpTime.Milliseconds & " Milliseconds"
                    End If
                ElseIf lpTime.Seconds = 0 Or lpTime.Seconds = 1 Then
                    strResult = lpTime.Seconds & " Second " & strResult
                Else
                    strResult = lpTime.Seconds & " Seconds " & strResult
                End If
            End If

            If lpTime.TotalMinutes >= 0 Then
                If Math.Floor(lpTime.TotalMinutes) <> 0.0R Then
                    If lpTime.Minutes = 0 Or lpTime.Minutes = 1 Then
                        strResult = lpTime.Minutes & " Minute " & strResult
                    Else
                        strResult = lpTime.Minutes & " Minutes " & strResult
                    End If
                End If
            End If

            If lpTime.TotalHours >= 0 Then
                If Math.Floor(lpTime.TotalHours) <> 0.0R Then
                    If lpTime.Hours = 0 Or lpTime.Hours = 1 Then
                        strResult = lpTime.Hours & " Hour " & strResult
                    Else
                        strResult = lpTime.Hours & " Hours " & strResult
                    End If
                End If
            End If

            If lpTime.TotalDays >= 0 Then
                If Math.Floor(lpTime.TotalDays) <> 0.0R Then
                    If lpTime.Days = 0 Or lpTime.Days = 1 Then
                        strResult = lpTime.Days & " Day " & strResult
                    Else
                        strResult = lpTime.Days & " Days " & strResult
                    End If
                End If
            End If

            strResult = strResult.Trim
            Return strResult

        Catch ex As System.Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while converting time span to string with text.", "{FF4A4E0D-5099-4593-A397-8ED38AF392A3}")
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Reads text in the form written by ConvertToTimeString; Nothing or blank text gives
    ''' TimeSpan.Zero.
    ''' </summary>
    Friend Shared Function ConvertToTimeSpan(ByVal lpStrTime As String) As TimeSpan
        If lpStrTime Is Nothing Then
            Return TimeSpan.Zero
        End If

        lpStrTime = lpStrTime.Trim
        If lpStrTime.Length = 0 Then
            Return TimeSpan.Zero
        End If

        Dim intHr As Integer = 0
        Dim intMin As Integer = 0
        Dim intSec As Integer = 0
        Dim intMilliSec As Integer = 0
        Dim tmResult As TimeSpan = TimeSpan.Zero

        Try
            ' Fewer than three parts, or non-numeric parts, throw and end in the handler,
            ' which returns zero. Hours and minutes are read with the current culture; seconds
            ' use the invariant culture to match ConvertToTimeString.
            Dim strSplitTimes() As String = lpStrTime.Split(":")
            intHr = strSplitTimes(0)
            intMin = strSplitTimes(1)
            Dim dblSec As Double = Double.Parse(strSplitTimes(2), System.Globalization.CultureInfo.InvariantCulture)
            intSec = CType(Math.Floor(dblSec), Integer)
            ' Example: 01:02:03.250 gives hours 1, minutes 2, dblSec 3.25, seconds 3 and
            ' milliseconds 250. Parts after the third are ignored, and minutes above 59 carry into
            ' hours through the TimeSpan constructor.
            intMilliSec = CType((dblSec * 1000) - (intSec * 1000), Integer)

            tmResult = New TimeSpan(0, intHr, intMin, intSec, intMilliSec)
            Return tmResult

        Catch ex As System.Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while converting string to time span.", "{642055EA-0A10-453b-8C16-974D237C0AF6}")
            Return TimeSpan.Zero
        End Try
    End Function
#End Region

End Class
