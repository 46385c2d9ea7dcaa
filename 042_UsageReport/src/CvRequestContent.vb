''' <summary>
''' Holds fields every request shares; each new instance takes the shared NextID as its ID before
''' the constructor advances it, so IDs run 1, 2, 3 in creation order.
''' </summary>
Public Class CvRequestContent
    Public Shared NextID As Long = 1
    Public Property ID As Long = NextID
    Public Property Command As Integer = 0
    Public Property RequestDate As Date = Date.MinValue
    Public Property RequestTime As Date = Date.MinValue
    Public Property ClientDetails As UsageReport.CvClientDetails = Nothing
    Public Sub New()
        NextID += 1
    End Sub
End Class
