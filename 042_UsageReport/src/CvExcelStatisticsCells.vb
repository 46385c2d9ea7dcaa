''' <summary>
''' One row of a statistics range: a record title and its access count.
''' </summary>
Friend Class CvExcelStatisticsCells
    Public Property Title As String
    Public Property AccessCount As Integer
End Class
