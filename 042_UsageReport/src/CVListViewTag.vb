''' <summary>
''' Plain holder for one list item's data; SubObjects starts as an empty ArrayList and Expanded
''' starts False.
''' </summary>
Friend Class CVListViewTag
    Public ID As String
    Public Title As String
    Public SubObjects As New ArrayList
    Public Count As Integer
    Public Expanded As Boolean = False
End Class
