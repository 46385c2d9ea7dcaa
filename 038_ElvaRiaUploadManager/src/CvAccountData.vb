' Keeps one shared online user object; RefreshData disposes the current instance, then installs a
' new one.
Imports ElvaRia.Upload.Components

Friend Class CvAccountData
    Public Shared Property OnlineAccount As New CvHomeUser
    Public Shared Sub RefreshData()
        If CvAccountData.OnlineAccount IsNot Nothing Then
            CvAccountData.OnlineAccount.Dispose()
        End If
        CvAccountData.OnlineAccount = New CvHomeUser

    End Sub

End Class
