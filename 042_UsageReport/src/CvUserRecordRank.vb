' Collects one user's scores per record ID and turns them into Elements, a list ordered by score
' for the grouping interface. Callers add scores with IncreaseAccessRank, then call SortList;
' Elements changes only when SortList runs.
Imports ElvaRia.Data.Local.Grouping
Public Class CvUserRecordRank
    Implements IObjectSet(Of Integer, CvRecordAccessCountInfo)

    Public Property UserName() As String = String.Empty

    Public Property Elements() As List(Of CvRecordAccessCountInfo) Implements IObjectSet(Of Integer, CvRecordAccessCountInfo).Elements

    ''' <summary>
    ''' Private, so XmlSerializer writes only UserName and Elements; a ranking read back from XML
    ''' has this dictionary empty.
    ''' </summary>
    Private accessRankingList As New Dictionary(Of Integer, Double)

    ''' <summary>
    ''' Repeated calls for one record add up, e.g. 9 then 4.5 leaves 13.5.
    ''' </summary>
    Public Sub IncreaseAccessRank(ByVal recordId As Integer, ByVal rank As Double)
        If Not accessRankingList.ContainsKey(recordId) Then
            accessRankingList.Add(recordId, rank)
        Else
            accessRankingList(recordId) += rank
        End If
    End Sub

    ''' <summary>
    ''' Replaces Elements with a new list, highest total first.
    ''' </summary>
    Public Sub SortList()
        Dim orderedCountInfoList = (From countInfoPair In accessRankingList
                                   Order By countInfoPair.Value Descending
                                   Select New CvRecordAccessCountInfo With {.Key = countInfoPair.Key,
                                                                            .Rank = countInfoPair.Value}).ToList()

        Elements = orderedCountInfoList
    End Sub

End Class
