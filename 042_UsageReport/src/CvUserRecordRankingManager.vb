''' <summary>
''' Scores each user's access to library records from binary requests of the last 180 days and
''' caches each ranking as an XML file named from Md5CalcStr of the user name. InitializeRanking
''' refreshes CvRequestData, returns Nothing if its LastWriteTime is not positive, and rewrites
''' files only when that time changed during the refresh. A request scores only if its file ID maps
''' to a record: 9 on the same day, else (180 − rounded days) × 0.03, so 30 days adds 4.5.
''' GetRanking returns Nothing for a missing or unreadable file.
''' </summary>
Public Class CvUserRecordRankingManager
    Private Const RANKING_FILE_EXTENSION As String = ".xml"
    Public Shared Property RankingDirPath As String = $"{System.IO.Path.GetTempPath()}ElvaRia\UsageReport\Ranking\"

    Private Shared rankBase As Double = 0
    Private Shared calculatePeriod As Long = 180
    Private Shared calculatePeriodInTick As Long = 864000000000 * calculatePeriod
    Private Shared cal As New ElvaRiaPackageUtil.CvCalculator()

    Public Shared Function InitializeRanking() As List(Of CvUserRecordRank)
        Dim previousLastWriteTime = CvRequestData.LastWriteTime
        CvRequestData.Refresh()
        If CvRequestData.LastWriteTime <= 0 Then
            Return Nothing
        End If

        Dim ranking = GetRankingList

        If previousLastWriteTime <> CvRequestData.LastWriteTime Then
            If Not IO.Directory.Exists(RankingDirPath) Then
                IO.Directory.CreateDirectory(RankingDirPath)
            End If
            SaveRankingList(ranking)
        End If

        Return ranking
    End Function

    Public Shared Function GetRanking(ByVal username As String) As CvUserRecordRank
        Dim rankPath = GetRankingFilePath(username)

        If Not IO.File.Exists(rankPath) Then
            Return Nothing
        End If

        Dim xs As New Xml.Serialization.XmlSerializer(GetType(CvUserRecordRank))
        Using fs = New IO.FileStream(rankPath, IO.FileMode.Open, IO.FileAccess.Read)
            Using sr = New IO.StreamReader(fs)
                Try
                    Return CType(xs.Deserialize(sr), CvUserRecordRank)
                Catch ex As Exception
                    ' keep quiet
                End Try
            End Using
        End Using
        Return Nothing
    End Function


    Public Shared Sub CleanRankingDirecotry()
        Try
            If Not IO.Directory.Exists(RankingDirPath) Then
                Exit Sub
            End If
            Dim rankFiles = IO.Directory.GetFiles(RankingDirPath, $"*{RANKING_FILE_EXTENSION}")
            For Each rankFile In rankFiles
                Try
                    IO.File.Delete(rankFile)
                Catch ex As Exception
                    ' Keep quiet
                End Try
            Next
        Catch ex As Exception
            ' Keep quiet
        End Try
    End Sub

    Private Shared Function GetRankingFilePath(ByVal username As String) As String
        Dim md5Name = cal.Md5CalcStr(username)
        Return $"{RankingDirPath}{md5Name}{RANKING_FILE_EXTENSION}"
    End Function

    Private Shared Function GetRankingList() As List(Of CvUserRecordRank)
        Dim now As Date = Date.Now
        Dim lastCalculatePeriod As New Date(now.Ticks - calculatePeriodInTick)

        Dim requestSortedList = (From binaryRequest As CvBinaryRequest In CvRequestData.BinaryRequest
                              Where binaryRequest.RequestDate >= lastCalculatePeriod AndAlso
                              Not binaryRequest.BinaryFile Is Nothing AndAlso
                              Not binaryRequest.ClientDetails Is Nothing AndAlso
                              Not String.IsNullOrEmpty(binaryRequest.ClientDetails.User)
                              Order By binaryRequest.ClientDetails.User
                              Select binaryRequest)

        Dim userRecordRankingDic As New Dictionary(Of String, CvUserRecordRank)
        For Each binaryRequest As CvBinaryRequest In requestSortedList
            Dim command = binaryRequest.Command
            Dim id = 0
            Dim fileId = binaryRequest.BinaryFile.ID
            Dim userName = binaryRequest.ClientDetails.User
            Dim userRank As CvUserRecordRank = Nothing

            If Not userRecordRankingDic.ContainsKey(userName) Then
                userRank = New CvUserRecordRank With {.UserName = userName}
                userRecordRankingDic.Add(userName, userRank)
            Else
                userRank = userRecordRankingDic(userName)
            End If

            If command = BinaryRequests.AudioChapter Then
                If CvLibraryData.AudioChapterList.ContainsKey(fileId) Then
                    id = CvLibraryData.AudioChapterList(fileId).RecordID
                End If
            ElseIf command = BinaryRequests.ImageFile Then
                If CvLibraryData.ImageFileList.ContainsKey(fileId) Then
                    id = CvLibraryData.ImageFileList(fileId).RecordID
                End If
            ElseIf command = BinaryRequests.LearningObjectFile Then
                If CvLibraryData.LearningObjectList.ContainsKey(fileId) Then
                    id = CvLibraryData.LearningObjectList(fileId).RecordID
                End If
            ElseIf command = BinaryRequests.ResourceFile Then
                If CvLibraryData.ResourceList.ContainsKey(fileId) Then
                    id = CvLibraryData.ResourceList(fileId).RecordID
                End If
            ElseIf command = BinaryRequests.VideoChapter Then
                If CvLibraryData.VideoChapterList.ContainsKey(fileId) Then
                    id = CvLibraryData.VideoChapterList(fileId).RecordID
                End If
            End If

            If id > 0 Then
                Dim daysDiff = (now - binaryRequest.RequestDate).TotalDays
                userRank.IncreaseAccessRank(id, GetRankValue(CInt(daysDiff)))
            End If
        Next

        For Each userRank In userRecordRankingDic.Values
            userRank.SortList()
        Next

        Return userRecordRankingDic.Values.ToList
    End Function
    Private Shared Sub SaveRankingList(ByVal rankingList As List(Of CvUserRecordRank))
        Dim xs As New Xml.Serialization.XmlSerializer(GetType(CvUserRecordRank))
        For Each userRanking In rankingList
            Dim rankPath = GetRankingFilePath(userRanking.UserName)
            Using fs = New IO.FileStream(rankPath, IO.FileMode.Create, IO.FileAccess.ReadWrite)
                Using sw = New IO.StreamWriter(fs)
                    xs.Serialize(sw, userRanking)
                End Using
            End Using
        Next
    End Sub

    Private Shared Function GetRankValue(ByVal dateDiff As Integer) As Double
        Dim val As Double = (calculatePeriod - dateDiff) * 0.03
        If dateDiff = 0 Then
            val = calculatePeriod * 0.05
        Else
            If calculatePeriod >= dateDiff Then
                val = (calculatePeriod - dateDiff) * 0.03
            Else
                val = 0
            End If
        End If
        Return rankBase + val
    End Function
End Class
