''' <summary>
''' Names the domain, machine and user behind a request; the ranking groups requests by User.
''' </summary>
Public Class CvClientDetails
    Public Property Domain As String
    Public Property Machine As String
    Public Property User As String
End Class
