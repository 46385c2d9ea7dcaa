' Fetches video metadata for a link through a webplayer API client and reads the machine's current
' proxy, logging failures rather than throwing them. A proxy from GetCurrentProxySettings can be
' handed to GetOnlineVideo, which installs it as the default for web requests before calling the
' client. When the lookup fails, both methods return Nothing.
Imports ElvaRia.Library.Api.Client
Imports ElvaRia.Library.Components.Client
Imports ElvaRia.Upload.Components
Imports ElvaRiaPackageUtil
Imports ElvaRiaPackageUtil.Log
Imports System.Net
Imports System.Web.Services.Protocols

Public Class OnlineUtility

    Public Shared Function GetOnlineVideo(ByVal homeLink As String, ByVal webplayerClient As IWebplayerApiClient, ByVal proxy As IWebProxy) As Video
        Dim video As Video = Nothing

        Try
            Dim trackingCode As String = OnlineLinkUtil.GetTrackingCode(homeLink)

            ' Only a non-empty tracking code together with a client goes ahead; otherwise the
            ' branch below logs which check failed, testing the code first.
            If Not String.IsNullOrEmpty(trackingCode) AndAlso webplayerClient IsNot Nothing Then
                ' This sets the process-wide default, so it affects every later WebRequest in the
                ' application, not only this call.
                WebRequest.DefaultWebProxy = proxy
                video = webplayerClient.GetVideoMetadataByTrackingCode(trackingCode)

            Else
                Dim errorMessage As String = Nothing

                If String.IsNullOrEmpty(trackingCode) Then
                    errorMessage = "Invalid tracking code."
                Else
                    errorMessage = "Uable to get the Webplayer API service."
                End If

                ElvaRiaPackageUtil.Log.LoggerManager(Of GeneralLogger).RecordMessage(Nothing, errorMessage, "{D142B93B-CF26-4684-879D-043C6CC490E2}")

            End If


        Catch ex As Exception
            ElvaRiaPackageUtil.Log.LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{37823478-53B4-4753-8624-C88525484430}")
        End Try

        Return video

    End Function

    Public Shared Function GetCurrentProxySettings() As IWebProxy

        Dim proxy As IWebProxy = Nothing

        Try
            Using cvNet As New ElvaRiaPackageUtil.CvNetEx
                proxy = cvNet.GetCurrentProxy
            End Using

        Catch ex As Exception
            ElvaRiaPackageUtil.Log.LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{16D50F06-65AA-4831-BF70-2657A38FCE0E}")
        End Try

        Return proxy

    End Function

End Class
