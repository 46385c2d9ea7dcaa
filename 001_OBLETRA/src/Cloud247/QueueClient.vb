Imports System.Net
Imports ElvaRia.Cloud247.QueueClient.DataModels
Imports Newtonsoft.Json
Imports RestSharp

Namespace Global.ElvaRia.Cloud247.QueueClient

    ''' <summary>
    ''' Client of the 24-7 cloud conversion queue at one endpoint: programmes are enqueued with POST "queue" and the
    ''' next requeue item of a region is fetched with GET "requeue/{region}", both as JSON. Transport failures throw;
    ''' the service's refusals come back as False or Nothing.
    ''' </summary>
    Public Class QueueClient

        Private ReadOnly _endpoint As String

        Public Sub New(ByVal endpoint As String)
            If String.IsNullOrEmpty(endpoint) Then Throw New ArgumentException("The cloud queue end point is not set.", "endpoint")
            _endpoint = endpoint
        End Sub

        Public Function Enqueue(ByVal programme As Programme, ByVal captionCompositePageId As Integer, ByVal profiles As ConversionProfile()) As Boolean
            Return Enqueue(programme, captionCompositePageId, Guid.Empty, profiles)
        End Function

        ''' <summary>
        ''' A requeue Guid other than Guid.Empty enqueues the programme again under that requeue item.
        ''' </summary>
        Public Function Enqueue(ByVal programme As Programme, ByVal captionCompositePageId As Integer, ByVal requeueId As Guid, ByVal profiles As ConversionProfile()) As Boolean
            Dim item As New QueueItem With {.Programme = programme,
                                            .CaptionCompositePageId = captionCompositePageId,
                                            .RequeueId = If(requeueId = Guid.Empty, CType(Nothing, Guid?), requeueId),
                                            .ConversionProfiles = If(profiles, New ConversionProfile() {})}
            Dim request As New RestRequest("queue", Method.POST)
            request.AddParameter("application/json", JsonConvert.SerializeObject(item), ParameterType.RequestBody)
            Dim response As IRestResponse = Execute(request)
            Return response.StatusCode = HttpStatusCode.OK OrElse response.StatusCode = HttpStatusCode.Created OrElse response.StatusCode = HttpStatusCode.NoContent
        End Function

        ''' <summary>
        ''' The next item the cloud asks to be converted again for the region, or Nothing when there is none.
        ''' </summary>
        Public Function GetRequeItem(ByVal region As String) As RequeueItem
            Dim request As New RestRequest("requeue/{region}", Method.GET)
            request.AddUrlSegment("region", region)
            Dim response As IRestResponse = Execute(request)
            If response.StatusCode <> HttpStatusCode.OK OrElse String.IsNullOrEmpty(response.Content) Then Return Nothing
            Return JsonConvert.DeserializeObject(Of RequeueItem)(response.Content)
        End Function

        Private Function Execute(ByVal request As RestRequest) As IRestResponse
            Dim response As IRestResponse = New RestClient(_endpoint).Execute(request)
            If response.ResponseStatus <> ResponseStatus.Completed Then
                Throw New WebException("Cloud queue " & _endpoint & " could not be reached: " & response.ErrorMessage, response.ErrorException)
            End If
            Return response
        End Function

        ''' <summary>
        ''' The body of an enqueue request.
        ''' </summary>
        Private Class QueueItem
            Public Property Programme As Programme
            Public Property CaptionCompositePageId As Integer
            Public Property RequeueId As Guid?
            Public Property ConversionProfiles As ConversionProfile()
        End Class
    End Class

End Namespace

Namespace Global.ElvaRia.Cloud247.QueueClient.DataModels

    Public Enum ProgrammeType
        Free
    End Enum

    Public Enum ConversionProfile
        MP4
    End Enum

    ''' <summary>
    ''' A recorded programme the cloud converts, known by its EPG programme ID.
    ''' </summary>
    Public Class Programme
        Public Property ProgramId As String
        Public Property ChannelName As String
        Public Property Title As String
        Public Property StartTime As DateTime
        Public Property StopTime As DateTime
        Public Property Type As ProgrammeType = ProgrammeType.Free
    End Class

    ''' <summary>
    ''' A programme the cloud wants converted again.
    ''' </summary>
    Public Class RequeueItem
        Public Property Id As Guid
        Public Property ProgramId As String
        Public Property ConversionProfile As String
        Public Property ChannelName As String
        Public Property Resolution As String
        Public Property RegionCode As String
        Public Property CaptionCompositePageId As Integer
        Public Property FileName As String
    End Class

End Namespace
