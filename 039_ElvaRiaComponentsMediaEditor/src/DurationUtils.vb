''' <summary>
''' Formats a whole number of seconds as hours-and-minutes text, rounding leftover seconds of 30 or
''' more up to the next minute and dropping the rest.
''' </summary>
Public Class DurationUtils
    ''' <summary>
    ''' Convert a Seconds to readable format
    ''' </summary>
    ''' <param name="seconds">Seconds</param>
    ''' <returns>Readable format</returns>
    ''' <remarks></remarks>
    Public Shared Function ToReadableDuration(ByVal seconds As Integer) As String
        Dim span As TimeSpan = TimeSpan.FromSeconds(seconds)
        ' Rounds to the nearest minute, so 3690 seconds (1 h 1 min 30 s) becomes 1 h 2 min and
        ' gives "1 Hour 2 Minutes", while 29 seconds gives an empty string.
        If span.Seconds >= 30 Then
            span = span.Add(TimeSpan.FromMinutes(1))
        End If

        Dim result As String = String.Empty

        ' Days fold into the hour count, so 90000 seconds gives "25 Hours".
        Dim totalHour As Integer = span.Days * 24 + span.Hours
        If totalHour > 1 Then
            result = CStr(totalHour) & " Hours"
        ElseIf totalHour = 1 Then
            result = "1 Hour"
        End If

        If span.Minutes > 1 Then
            If result.Length > 0 Then
                result &= " "
            End If

            result &= CStr(span.Minutes) & " Minutes"
        ElseIf span.Minutes = 1 Then
            If result.Length > 0 Then
                result &= " "
            End If

            result &= "1 Minute"
        End If


        Return result

    End Function
End Class
