''' <summary>
''' Holds the report filters. By default, user and domain are empty and the dates span the widest
''' range, MinValue to MaxValue. The four-value constructor turns Nothing into an empty string,
''' trims user and domain, and keeps both dates unchanged.
''' </summary>
Class CvReportCriteria
    Public Property UserName() As String = String.Empty
    Public Property Domain() As String = String.Empty
    Public Property DateFrom() As Date = DateTime.MinValue
    Public Property DateTo() As Date = DateTime.MaxValue
    Sub New()

    End Sub

    Sub New(ByVal user As String, ByVal domain As String, ByVal dateFrom As Date, ByVal dateTo As Date)
        Me.New()
        If user Is Nothing Then
            user = String.Empty
        End If
        Me.UserName = user.Trim
        If domain Is Nothing Then
            domain = String.Empty
        End If
        Me.Domain = domain.Trim

        Me.DateFrom = dateFrom
        Me.DateTo = dateTo
    End Sub


End Class
