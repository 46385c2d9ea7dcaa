' Reads the request log line by line and turns each pipe-separated line into a detail, binary or
' search request record, appended to the shared lists on CvRequestData. ParseRequest drives the
' loop and hands each line to AnalyseLineContent. AnalyseLineContent reads the leading command
' number and picks one of three field layouts. Each layout method then uses the shared helpers to
' split the client field, read the binary file name, and parse date and time. The date and time
' parsers try the current culture first and fall back to hand-written digit scanners, so odd
' formats still give a value. Malformed lines and fields are swallowed, so a bad line is skipped
' or its field is left at the default rather than stopping the run.
Imports System.IO
Imports System.Globalization
Friend Class CvRequestDataParser

    ''' <summary>
    ''' Entry point; CvLibraryServerInfo.RequestLogFilePath must point at an existing log before
    ''' this is called, because FileMode.Open throws outside the loop's Try, and that exception
    ''' reaches the caller.
    ''' </summary>
    Public Shared Sub ParseRequest()
        ' FileShare.ReadWrite lets the log be read while another process still holds it open for
        ' writing.
        Using SteamContent As New FileStream(CvLibraryServerInfo.RequestLogFilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Using Reader As New IO.StreamReader(SteamContent)
                Do
                    Try
                        Dim content As String = Reader.ReadLine()
                        If (content Is Nothing) Then
                            Exit Do
                        Else
                            AnalyseLineContent(content)
                        End If
                    Catch exThread As System.Threading.ThreadAbortException
                        Throw exThread
                    Catch ex As Exception
                        If (SteamContent.Position = SteamContent.Length) Then
                            Exit Do
                        End If
                        Continue Do
                    End Try
                Loop
            End Using
        End Using
    End Sub
#Region "AnalyseLineContent"

    ''' <summary>
    ''' Expects fields as command|...; field 0 must parse as an integer, and the command decides
    ''' which layout reads the remaining fields.
    ''' </summary>
    Private Shared Sub AnalyseLineContent(ByVal lineContent As String)
        Dim CommandIndex As Integer = 0
        Dim split() As Char = {"|"c}
        Dim parameters() As String = Nothing

        Try
            If (String.IsNullOrEmpty(lineContent)) Then
                Exit Sub
            End If
            ' For example, "7|12|user|d|t" splits into five fields, with "7" as the command; empty
            ' fields between adjacent pipes are kept as empty strings.
            parameters = lineContent.Split(split)
            If (parameters Is Nothing OrElse parameters.Length < 1) Then
                Exit Sub
            End If
            If Not (Integer.TryParse(parameters(0), CommandIndex)) Then
                Exit Sub
            End If
            ' Command constants are grouped by layout: detail lookups carry a record ID, binary
            ' fetches carry a file name, and searches carry keywords.
            Select Case CommandIndex
                Case CvConstants.SVC_REQUEST_AUDIO_DETAILS_CMD, CvConstants.SVC_REQUEST_IMAGE_COLLECTION_CMD, CvConstants.SVC_REQUEST_VIDEO_DETAILS_CMD, CvConstants.SVC_REQUEST_LESSON_DETAILS_CMD, CvConstants.SVC_REQUEST_LEARNING_OBJECT_CMD
                    AnalyseDetailsRequestContent(parameters)
                Case CvConstants.SVC_REQUEST_AUDIO_CHAPTER_BINARY_CMD, CvConstants.SVC_REQUEST_IMAGE_BINARY_CMD, CvConstants.SVC_REQUEST_VIDEO_CHAPTER_BINARY_CMD, CvConstants.SVC_REQUEST_RESOURCE_BNIARY_CMD, CvConstants.SVC_REQUEST_LEARNING_OBJECT_BINARY_CMD
                    AnalyseBinaryRequestContent(parameters)
                Case CvConstants.SVC_REQUEST_SEARCH_ADVANCED_CMD, CvConstants.SVC_REQUEST_SEARCH_CMD
                    AnalyseSearchRequestContent(parameters)
                Case 4
                Case 5
                Case 17
                Case 18
                Case 19
                Case 20
                Case 21
            End Select
        Catch exThread As System.Threading.ThreadAbortException
            Throw exThread
        Catch ex As Exception

        End Try
    End Sub

#Region "AnalyseDetailsRequestContent"
    ''' <summary>
    ''' Layout: 0 command, 1 record ID, 2 client, 3 date, 4 time; lines with fewer than five fields
    ''' add nothing, and extra fields are ignored.
    ''' </summary>
    Private Shared Sub AnalyseDetailsRequestContent(ByVal para() As String)

        If (para.Length >= 5) Then
            Dim command As Integer = Nothing
            Dim recordID As Integer = Nothing
            Dim requestDate As Date = Nothing
            Dim requestTime As Date = Nothing
            Dim clientDetails As CvClientDetails = Nothing
            ' Both the command and the record ID must be integers, or the line is dropped; client,
            ' date and time never reject a line and fall back to Nothing or Date.MinValue.
            If (Integer.TryParse(para(0), command)) AndAlso (Integer.TryParse(para(1), recordID)) Then
                clientDetails = GetClientDetails(para(2))
                requestDate = ParseDate(para(3))
                requestTime = ParseTime(para(4))
                Dim detailRequest As New CvDetailRequest
                With detailRequest
                    .Command = command
                    .ClientDetails = clientDetails
                    .RequestDate = requestDate
                    .RequestTime = requestTime
                    .RecordID = recordID
                End With
                CvRequestData.DetailRequest.Add(detailRequest)
            End If
        End If

    End Sub
#End Region
#Region "AnalyseBinaryRequestContent"
    ''' <summary>
    ''' Layout: 0 command, 1 file name, 2 client, 3 date, 4 time; an empty file name drops the line.
    ''' </summary>
    Private Shared Sub AnalyseBinaryRequestContent(ByVal para() As String)

        If (para.Length >= 5) Then
            Dim command As Integer = Nothing
            Dim requestDate As Date = Nothing
            Dim requestTime As Date = Nothing
            Dim clientDetails As CvClientDetails
            Dim binaryFile As CvBinaryFileInfo = Nothing
            If (Integer.TryParse(para(0), command)) Then
                If (Not String.IsNullOrEmpty(para(1))) Then
                    ' A file name whose base is not an integer gives Nothing here, yet the request
                    ' is still recorded, with BinaryFile set to Nothing.
                    binaryFile = GetBinaryFileInfo(para(1))
                    clientDetails = GetClientDetails(para(2))
                    requestDate = ParseDate(para(3))
                    requestTime = ParseTime(para(4))
                    Dim binaryRequest As New CvBinaryRequest
                    With binaryRequest
                        .Command = command
                        .ClientDetails = clientDetails
                        .RequestDate = requestDate
                        .RequestTime = requestTime
                        .BinaryFile = binaryFile
                    End With
                    CvRequestData.BinaryRequest.Add(binaryRequest)
                End If
            End If
        End If

    End Sub
#End Region
#Region "AnalyseSearchRequestContent"
    ''' <summary>
    ''' Field 1 is not read; keywords come from field 2, client from 3, date from 4 and time from 5.
    ''' </summary>
    Private Shared Sub AnalyseSearchRequestContent(ByVal para() As String)

        If (para.Length >= 5) Then
            Dim command As Integer = Nothing
            Dim Keywords As String = Nothing
            Dim requestDate As Date = Nothing
            Dim requestTime As Date = Nothing
            Dim clientDetails As CvClientDetails
            If (Integer.TryParse(para(0), command)) Then


                ' Keywords are stored as the raw field text with no splitting or trimming.
                Keywords = para(2)
                clientDetails = GetClientDetails(para(3))
                requestDate = ParseDate(para(4))
                requestTime = ParseTime(para(5))
                Dim searchRequest As New CvSearchRequest
                With searchRequest
                    .Command = command
                    .ClientDetails = clientDetails
                    .RequestDate = requestDate
                    .RequestTime = requestTime

                    .KeyWords = Keywords
                End With
                CvRequestData.SearchRequest.Add(searchRequest)


            End If
        End If

    End Sub
#End Region
#Region "GetClientDetails"

    ''' <summary>
    ''' Returns Nothing for an empty field; otherwise splits on backslash or @, so "DOM\bob@PC1"
    ''' gives domain DOM, user bob and machine PC1, while "bob@PC1" gives user and machine only.
    ''' </summary>
    Private Shared Function GetClientDetails(ByVal clientDetailString As String) As CvClientDetails
        If String.IsNullOrEmpty(clientDetailString) Then
            Return Nothing
        Else
            Dim split() As Char = {"\"c, "@"c}
            Dim parameters() As String
            Dim user As String = Nothing
            Dim machine As String = Nothing
            Dim domain As String = Nothing
            parameters = clientDetailString.Split(split)
            Try
                If Not (parameters Is Nothing) AndAlso parameters.Length > 0 Then
                    If parameters.Length = 1 Then
                        user = parameters(0)
                    ElseIf parameters.Length = 2 Then
                        user = parameters(0)
                        machine = parameters(1)
                    Else
                        ' Three or more parts are always read as domain, user, machine; any parts
                        ' past the third are ignored.
                        domain = parameters(0)
                        user = parameters(1)
                        machine = parameters(2)
                    End If

                End If
            Catch exThread As System.Threading.ThreadAbortException
                Throw exThread
            Catch ex As Exception
                ' If splitting fails, the whole text is kept as the domain so the client is not
                ' lost.
                domain = clientDetailString
            End Try
            Return New CvClientDetails With {.Domain = domain, .Machine = machine, .User = user}
        End If
    End Function
#End Region
#Region "GetBinaryFileInfo"

    ''' <summary>
    ''' Expects a numeric base name, so "123.mp3" gives ID 123 and Extension ".mp3" (the dot is
    ''' included); a non-numeric base such as "intro.mp3" returns Nothing.
    ''' </summary>
    Private Shared Function GetBinaryFileInfo(ByVal fileName As String) As CvBinaryFileInfo
        If String.IsNullOrEmpty(fileName) Then
            Return Nothing
        Else
            Dim ID As Integer = Nothing
            Dim extension As String
            If Not Integer.TryParse(Path.GetFileNameWithoutExtension(fileName), ID) Then
                Return Nothing
            End If
            extension = Path.GetExtension(fileName)
            Return New CvBinaryFileInfo With {.ID = ID, .Extension = extension}
        End If
    End Function
#End Region


#End Region
#Region "ParseTime Function"

    ''' <summary>
    ''' Never throws apart from a thread abort; any failure gives Date.MinValue.
    ''' </summary>
    Private Shared Function ParseTime(ByVal timeString As String) As Date
        Dim time As Date = Nothing

        Try
            ' A failed TryParse leaves time at Date.MinValue before the fallback overwrites it.
            If Not Date.TryParse(timeString, CultureInfo.CurrentCulture, DateTimeStyles.AssumeLocal, time) Then
                time = TryToParseTime(timeString)
            End If
            Return time
        Catch exThread As System.Threading.ThreadAbortException
            Throw exThread
        Catch ex As Exception
            Return Date.MinValue
        End Try
    End Function

    ''' <summary>
    ''' Scans characters with a two-state flag: digits before the first non-digit, non-space
    ''' character form the hour, and digits after it form the minutes.
    ''' </summary>
    Private Shared Function TryToParseTime(ByVal timeString As String) As Date
        Dim GetHour As Boolean = False
        Dim GetMinute As Boolean = False
        Dim Hour As Integer = 0
        Dim Minute As Integer = 0
        Dim HourString As String = String.Empty
        Dim MinuteString As String = String.Empty
        Dim timeResult As Date = Nothing
        GetHour = True
        GetMinute = False

        Dim arr() As Char = timeString.ToCharArray()
        For Each c As Char In arr
            If Not Char.IsWhiteSpace(c) Then
                If (Char.IsNumber(c)) Then
                    If (GetHour) Then
                        HourString &= c.ToString()
                    ElseIf (GetMinute) Then
                        MinuteString &= c.ToString()
                    End If
                Else
                    ' The first separator switches from hour to minutes. The second stops
                    ' collecting, and any digits after it are ignored. The third ends the scan, so
                    ' "7.30 PM" reads hour 7 and minute 30, then stops at "M".
                    If (GetHour) Then
                        GetHour = False
                        GetMinute = True
                    Else
                        If Not GetMinute Then
                            Exit For
                        End If
                        GetHour = False
                        GetMinute = False
                    End If
                End If
            End If
        Next
        Dim flagHour As Boolean = Integer.TryParse(HourString, Hour)
        Dim flagMinute As Boolean = Integer.TryParse(MinuteString, Minute)
        ' Both hour and minute must have digits, or the result stays at the default date value
        ' (midnight, 1 January, year 1).
        If (flagHour And flagMinute) Then
            ' A "P" or "p" anywhere in the text counts as afternoon except for hour 12, so "7.30
            ' PM" becomes 19:30; there is no special handling for 12 AM.
            If (timeString.IndexOf("P") >= 0 Or timeString.IndexOf("p") >= 0) AndAlso Hour <> 12 Then
                Hour = Hour + 12
            End If
            ' Hours past 23 wrap around, so a PM hour of 13 becomes 25 and then 1.
            If (Hour >= 24) Then
                Hour = Hour Mod 24
            End If
            If (Minute >= 60) Then
                Minute = Minute Mod 24
            End If
            If Hour < 0 Then
                Hour = 0
            End If
            If Minute < 0 Then
                Minute = 0
            End If

            ' Only the time of day matters; the date part is fixed at 1 January, year 1, and
            ' seconds are always zero.
            timeResult = New Date(1, 1, 1, Hour, Minute, 0)
        End If
        Return timeResult
    End Function
#End Region
#Region "ParseDate Function"

    ''' <summary>
    ''' Same pattern as ParseTime: culture parse first, then the digit scanner, and Date.MinValue if
    ''' the scanner throws.
    ''' </summary>
    Private Shared Function ParseDate(ByVal dataString As String) As Date
        Dim da As Date = Nothing
        Try
            If Not Date.TryParse(dataString, CultureInfo.CurrentCulture, DateTimeStyles.AssumeLocal, da) Then
                da = TryToParseDate(dataString)
            End If
            Return da
        Catch exThread As System.Threading.ThreadAbortException
            Throw exThread
        Catch ex As Exception
            Return Date.MinValue
        End Try
    End Function

    ''' <summary>
    ''' Collects up to three digit groups split by non-digit, non-space characters into Num1, Num2
    ''' and Num3, then decides afterwards which group is the day, month or year.
    ''' </summary>
    Private Shared Function TryToParseDate(ByVal dateString As String) As Date
        Dim GetYear As Boolean = False
        Dim GetMonth As Boolean = False
        Dim GetDay As Boolean = False

        Dim Num1 As Integer = 0
        Dim Num2 As Integer = 0
        Dim Num3 As Integer = 0

        Dim Num1String As String = String.Empty
        Dim Num2String As String = String.Empty
        Dim Num3String As String = String.Empty
        Dim DayResult As Date = Nothing

        GetYear = True
        GetMonth = False
        GetDay = False

        Dim arr() As Char = dateString.ToCharArray()
        For Each c As Char In arr
            If Not Char.IsWhiteSpace(c) Then
                If (Char.IsNumber(c)) Then
                    If (GetYear) Then
                        Num1String &= c.ToString()
                    ElseIf (GetMonth) Then
                        Num2String &= c.ToString()
                    ElseIf (GetDay) Then
                        Num3String &= c.ToString()
                    End If
                Else
                    ' Separators step through the groups: the first moves to group 2, the second
                    ' to group 3, the third stops collecting, and the fourth ends the scan.
                    If (GetYear) Then
                        GetYear = False
                        GetMonth = True
                        GetDay = False
                    ElseIf (GetMonth) Then
                        GetYear = False
                        GetMonth = False
                        GetDay = True
                    Else
                        If Not GetDay Then
                            Exit For
                        End If
                        GetYear = False
                        GetMonth = False
                        GetDay = False
                    End If

                End If
            End If
        Next
        ' Any empty group returns the default date value, Date.MinValue.
        Dim Flag1 As Boolean = Integer.TryParse(Num1String, Num1)
        If Not Flag1 Then
            Return Nothing
        End If
        Dim Flag2 As Boolean = Integer.TryParse(Num2String, Num2)
        If Not Flag2 Then
            Return Nothing
        End If
        Dim Flag3 As Boolean = Integer.TryParse(Num3String, Num3)
        If Not Flag3 Then
            Return Nothing
        End If

        ' Tried in order: day-month-year, then month-day-year, then year-month-day. For groups 3,
        ' 14, X the first test fails because 14 is not a month, so the second reads month 3, day
        ' 14 and year X.
        If (Num1 >= 1 And Num1 <= 31) And (Num2 >= 1 And Num2 <= 12) Then
            ' The range checks do not check month lengths or the year range, so a day past the
            ' month's end or a year of 0 throws here; ParseDate catches this and returns
            ' Date.MinValue.
            DayResult = New Date(Num3, Num2, Num1)
        ElseIf (Num1 >= 1 And Num1 <= 12) And (Num2 >= 1 And Num2 <= 31) Then
            DayResult = New Date(Num3, Num1, Num2)
        ElseIf (Num2 >= 1 And Num2 <= 12) And (Num3 >= 1 And Num3 <= 31) Then
            DayResult = New Date(Num1, Num2, Num3)
        End If

        ' If no layout fits, DayResult keeps its default value, Date.MinValue.
        Return DayResult

    End Function
#End Region


End Class
