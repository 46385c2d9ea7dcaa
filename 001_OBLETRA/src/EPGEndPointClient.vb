' A single shared client pushes recorded programmes to a queue, pulls requeue items, and asks a
' regional monitor web service which expected programme IDs it lacks. The missing-programme path
' runs GetLocalEPGMissingList, then GetLocalEPGMissingList_Internal (at most two attempts), then
' GetEPGMissingList, which picks the endpoint by data centre, then Post, which sends the JSON
' request. The returned IDs are turned into an alert email and matched back to local EPG entries.
' One shared lock serializes both ReportEPG and every log write. If Logger is never assigned, all
' logging is silently skipped.
Imports ElvaRia.Cloud247.QueueClient
Imports ElvaRia.Cloud247.QueueClient.DataModels
Imports OBLETRA.WMI
Imports CaptureAndConvert.Graphs
Imports System.Threading
Imports OBLETRA.Utility
Imports Newtonsoft.Json
Imports RestSharp
Imports System.Text
Imports System.IO
Imports System.Net

Public Class EPGEndPointClient
    Inherits AbstractService
    ''' <summary>
    ''' Guards ReportEPG and all four log methods. Monitor locks are re-entrant, so the Log calls
    ''' made inside ReportEPG's lock on the same thread do not deadlock.
    ''' </summary>
    Private Shared SendEPGDataSyncObj As New Object
    Private Shared epgEPClient As EPGEndPointClient = Nothing
    Private Shared InstanceSyncObj As New Object
    Protected Property SearchConversionType As ConversionType
    Protected Overridable Property ClassName As String
    Public Property Logger As TextWriterTraceListener

    ''' <summary>
    ''' Lazily creates the single instance under a lock. The constructor is Protected, so outside
    ''' code must come through here.
    ''' </summary>
    Public Shared Function Instance() As EPGEndPointClient
        SyncLock InstanceSyncObj
            If IsNothing(epgEPClient) Then
                epgEPClient = New EPGEndPointClient
            End If
            Return epgEPClient
        End SyncLock
    End Function

    Protected Sub New()
        SearchConversionType = ConversionType.EPG
        ' GetType returns the runtime type, so a subclass gets its own name here.
        ClassName = [GetType]().Name
    End Sub

    ''' <param name="epgData">To push one program to queue</param>
    ''' <param name="captionCompositePageID">To push one program to queue</param>
    ''' <param name="requeueGUID">Requeue from failed folder</param>
    ''' <param name="mp4Profiles">To support MP4 other than MP4_Normal</param>
    Public Function ReportEPG(ByVal epgData As Programme, ByVal captionCompositePageID As Integer, ByVal requeueGUID As Guid, ByVal mp4Profiles As ConversionProfile()) As Boolean

        ' This runs before the lock is taken, so these lines can interleave with other threads'
        ' output.
        LnLog(If(IsNothing(epgData), "ReportEPG ...", "ReportEPG " & epgData.ProgramId & "..."))
        Log("EPG end point: " & CV247Utility.Instance().ReadCloud247EndPointEPG())

        Dim result As Boolean = False

        SyncLock SendEPGDataSyncObj
            Try
                ' When epgData is Nothing, nothing is sent and the method falls through to return
                ' False.
                If Not IsNothing(epgData) Then
                    Dim qc As QueueClient = New QueueClient(CV247Utility.Instance.ReadCloud247EndPointEPG())

                    Log("#: " & epgData.ProgramId.ToString())
                    ' A non-empty GUID selects the requeue overload; Guid.Empty means a fresh
                    ' enqueue.
                    If requeueGUID <> Guid.Empty Then
                        result = qc.Enqueue(epgData, captionCompositePageID, requeueGUID, mp4Profiles)
                    Else
                        result = qc.Enqueue(epgData, captionCompositePageID, mp4Profiles)
                    End If

                    Log("Report result [" & epgData.ProgramId & "]: " & result.ToString())

                    ' The 5-second pause happens while SendEPGDataSyncObj is held, so other
                    ' threads' ReportEPG calls and log writes block for that time as well.
                    Thread.Sleep(5000)

                    LogLn("ReportEPG DONE.")
                    Return result

                End If

            Catch ex As Exception

                ' A failure constructing the queue client or enqueuing is logged and reported as
                ' False rather than thrown.
                LogException(ex)
                result = False

            End Try
        End SyncLock

        Return result

    End Function
    ''' <summary>
    ''' Read requeue item - if any - once, from Cloud
    ''' </summary>
    ''' <returns>requeue item</returns>
    <CLSCompliant(False)>
    Public Function GetEPGRequeueItem(ByVal dcRegion As Cloud247DataCentre) As RequeueItem
        LnLog("GetEPGRequeueItem...")

        Dim qc As QueueClient = New QueueClient(CV247Utility.Instance.ReadCloud247EndPointEPG())
        Dim requeueItem As RequeueItem = Nothing

        ' The enum's name is passed as the region key. Only one item is fetched per call, and a
        ' Nothing reply means none is waiting.
        requeueItem = qc.GetRequeItem(dcRegion.ToString())
        If Not IsNothing(requeueItem) Then
            LnLog("A new RequeueItem: " & vbNewLine & RequeueItemToString(requeueItem))
        Else
            LnLog("No RequeueItem was downloaded at Azure!")
        End If

        Return requeueItem

    End Function

    ''' <summary>
    ''' Read requeue items - if any, once, from Cloud.
    ''' </summary>
    ''' <returns>requeue items list</returns>
    Public Function GetEPGRequeueList(dcRegion As String) As List(Of RequeueItem)
        LnLog("GetEPGRequeueList...")

        Dim qc As QueueClient = New QueueClient(CV247Utility.Instance.ReadCloud247EndPointEPG())
        ' The list is never Nothing; it holds at most one item because only one GetRequeItem call
        ' is made.
        Dim requeueList As List(Of RequeueItem) = New List(Of RequeueItem)()
        Dim requeueItem As RequeueItem = Nothing

        requeueItem = qc.GetRequeItem(dcRegion)
        If Not IsNothing(requeueItem) Then
            LnLog("A new RequeueItem: " & vbNewLine & RequeueItemToString(requeueItem))
            requeueList.Add(requeueItem)
        End If

        Log(String.Format("Total retrieved requeue items: {0}", requeueList.Count.ToString()))
        Return requeueList

    End Function
    ''' <summary>
    ''' Get local EPG MissingList
    ''' </summary>
    ''' <param name="localEPGList">In EPGWrapper.EPGList</param>
    ''' <param name="epgIDArr">in epgData.EPGIDList</param>
    ''' <remarks>channelName is cloud247 compatible station name</remarks>
    ''' <returns>Function returned value is False only when network error</returns>
    Public Function GetLocalEPGMissingList(ByVal localEPGList As List(Of EPG), ByVal epgIDArr As String(), ByVal channelName As String, ByRef epgMissingList As List(Of EPG)) As Boolean
        ' On a network failure it waits 10 seconds and tries once more. A second failure sends an
        ' alert email and returns False. Each attempt replaces epgMissingList with a new list, so
        ' the retry starts clean. True only means the service answered; the list may still be
        ' empty.
        If Not GetLocalEPGMissingList_Internal(localEPGList, epgIDArr, channelName, epgMissingList) Then
            Log("Failed to retrieve missing EPG once!")

            Thread.Sleep(10000)

            If Not GetLocalEPGMissingList_Internal(localEPGList, epgIDArr, channelName, epgMissingList) Then
                Log("Failed to retrieve missing EPG twice! Check email!")

                Dim padonCount As Integer = 20

                Dim body As StringBuilder = New StringBuilder

                ' PadRight(20) widens the label to 20 characters before the tabs so email fields
                ' line up.
                body.Append("Channel:".PadRight(padonCount) & vbTab & vbTab & CV247Utility.Instance.GetCloud247ChannelName(channelName) & vbNewLine & vbNewLine)
                body.Append("Network error!")

                CV247Utility.Instance.ReportCloudAlertEmailEvent(CV247Events.MissingEPGNetworkError, body.ToString(), 0)

                Return False

            End If
        End If

        Return True

    End Function
    ''' <summary>
    ''' Get MissingList
    ''' </summary>
    ''' <param name="localEPGList">In EPGWrapper.EPGList</param>
    ''' <param name="epgIDArr">in epgData.EPGIDList</param>
    ''' <param name="channelName">Cloud247 compatible station name</param>
    ''' <returns>Function returned value is False only when network error</returns>
    Protected Function GetLocalEPGMissingList_Internal(ByVal localEPGList As List(Of EPG), ByVal epgIDArr As String(), ByVal channelName As String, ByRef epgMissingList As List(Of EPG)) As Boolean

        Dim region As Cloud247DataCentre = CV247Utility.Instance.GetCV247Region()
        Dim regionCode As Integer

        Log("region: " & region.ToString)
        regionCode = CV247Utility.Instance.GetCV247RegionCode(region)

        Log("region code: " & regionCode.ToString)
        ' The request carries the numeric region code, the converted channel name and the caller's
        ' IDs; FileName is sent empty.
        Dim epgExpect As EPGExpected = New EPGExpected With {.RegionId = regionCode,
                                                             .ChannelName = CV247Utility.Instance.GetCloud247ChannelName(channelName),
                                                             .FileName = "",
                                                             .ProgramIds = epgIDArr}
        ' Replaced before the request, so after a network failure the caller holds an empty list,
        ' not its previous contents.
        epgMissingList = New List(Of EPG)

        Dim epgMissing As EPGMissing = Nothing

        Dim result As Boolean = GetEPGMissingList(region, epgExpect, epgMissing)

        Log("EPG compare result: " & result.ToString)

        If Not result Then
            Log("network error!")
            Return False

        Else

            ' A reply with no IDs, or no reply body, returns True with the empty list.
            If Not IsNothing(epgMissing) AndAlso Not IsNothing(epgMissing.ProgramIds) AndAlso epgMissing.ProgramIds.Length > 0 Then

                Dim xml247EventWatch As Xml247EventWatch = Nothing
                Dim xml247EventWatchFile As FileInfo = CV247Utility.Instance.GetWatchXMLCloudEmailEvent(CV247Utility.Instance.GetCV247FileWatchDirectory_HL().FullName)

                ' The watch file is optional; without it every missing ID goes into the email.
                If (xml247EventWatchFile.Exists) Then
                    xml247EventWatch = CV247Utility.Instance.ReadXml247EventWatch(xml247EventWatchFile)
                End If

                Dim hasMissing As Boolean = False
                Dim padonCount As Integer = 20
                Dim body As StringBuilder = New StringBuilder

                body.Append(CV247Utility.Instance.GetCloud247ChannelName(channelName) & vbNewLine & vbNewLine)

                For Each item In epgMissing.ProgramIds

                    ' True means include this ID in the email. It becomes False when any watch
                    ' entry's Description contains the ID as a substring. For example, ID "12" is
                    ' suppressed by a description containing "A123", because IndexOf finds "12"
                    ' inside it.
                    Dim reported As Boolean = True

                    If Not IsNothing(xml247EventWatch) Then
                        If Not IsNothing(xml247EventWatch.Find(Function(f) f.Description.IndexOf(item) <> -1)) Then
                            reported = False
                        End If
                    End If

                    If reported Then
                        body.Append("ID:".PadRight(padonCount) & vbTab & vbTab & vbTab & vbTab & item & ", " & vbNewLine)
                        hasMissing = True
                    End If
                Next

                ' The email is sent only when at least one ID was not already present in a watch
                ' description.
                If hasMissing Then
                    CV247Utility.Instance.ReportCloudAlertEmailEvent(CV247Events.MissingEPG, body.ToString(), 0)
                End If

                If epgMissing.ProgramIds.Length > 0 Then
                    Log(String.Format("{0} missing EPG list:", channelName))
                End If

                For Each item In epgMissing.ProgramIds
                    Log("Missing cloud EPG:  " & item)
                Next

                ' IDs the service lists but that are absent from localEPGList are dropped. A
                ' duplicated ID in the reply adds the same local entry twice.
                For Each item In epgMissing.ProgramIds

                    Dim result_Item As EPG = GetEPGMissing(localEPGList, item)

                    If Not IsNothing(result_Item) Then
                        epgMissingList.Add(result_Item)
                    End If
                Next

                ' Uses EPG's default comparer, so the list order comes from EPG's own comparison.
                epgMissingList.Sort()

                Log("Actual number of missing EPG: " & epgMissingList.Count.ToString)

                For Each item In epgMissingList
                    Log("Missing local EPG:  " & item.ID & ", stop time: " & item.StopTime)
                Next

                LogLn("GetLocalEPGMissingList done.")

            End If
        End If

        Return True

    End Function


    Protected Function GetEPGMissing(ByVal localEPGList As List(Of EPG), ByVal epgId As String) As EPG
        ' Case-insensitive match on ID that returns the first hit, or Nothing when there is none.
        Return localEPGList.Find(Function(f) String.Compare(f.ID, epgId, True) = 0)
    End Function

    ''' <summary>
    ''' MissingList
    ''' </summary>
    ''' <param name="epgMissingList">Empty list set with ref able to bypass calling clause empty list</param>
    Public Function GetEPGMissingList(ByVal dcRegion As Cloud247DataCentre, ByVal epgExpectList As EPGExpected, ByRef epgMissingList As EPGMissing) As Boolean
        ' This endpoint is the default for any data centre that is neither UK nor NZ; the checks
        ' below override it for those two.
        Dim cloud247MonitorEndPoint As String = "http://monitor-au.example:6628/"

        If CV247Utility.Instance().IsDataCentre_UK(dcRegion) Then
            cloud247MonitorEndPoint = "http://monitor-uk.example:6629/"
        ElseIf CV247Utility.Instance().IsDataCentre_NZ(dcRegion) Then
            cloud247MonitorEndPoint = "http://monitor-nz.example:6630/"
        End If

        Dim Resource As String = "programs/notfound"

        Log("EPG compare end point: " & cloud247MonitorEndPoint & Resource)

        ' False means a non-200 status or a reply body that could not be deserialized.
        Dim result As Boolean = Post(cloud247MonitorEndPoint, Resource, epgExpectList, epgMissingList, RestSharp.Method.POST)

        Log("EPG compare result: " & result.ToString)

        If Not result Then
            Log("network error!")
        Else
            Dim count As Integer = 0

            ' The count stays 0 when the reply is Nothing or has no IDs.
            If Not IsNothing(epgMissingList) AndAlso Not IsNothing(epgMissingList.ProgramIds) AndAlso epgMissingList.ProgramIds.Length > 0 Then
                count = epgMissingList.ProgramIds.Length
            End If

            LnLog(String.Format("EPG web service returns {0} missing EPG: ", count.ToString))

        End If

        Return result

    End Function

    Public Function Post(ByVal url As String, ByVal resource As String, ByVal epgExpected As EPGExpected, ByRef epgMissing As EPGMissing, Optional ByVal httpMethod As Method = Method.POST) As Boolean
        Dim ResponseSuccess As Boolean
        ' A new RestRequest and RestClient are built on each call. RestSharp serializes
        ' epgExpected as the JSON body.
        Dim request = New RestRequest(resource, httpMethod)
        request.RequestFormat = DataFormat.Json
        request.AddBody(epgExpected)
        Dim response As IRestResponse = New RestClient(url).Execute(request)
        ' Only status 200 counts as success; any other status, including other 2xx codes, is
        ' treated as a failure.
        ResponseSuccess = (response.StatusCode = HttpStatusCode.OK)
        If Not ResponseSuccess Then
            Log("Bad RestResponse.StatusCode: " & CType(response.StatusCode, Integer))
        End If
        ' epgMissing is overwritten from the body whatever the status, so callers must check
        ' the return value first. A body that isn't valid JSON is logged, and the method then
        ' returns False.
        Try
            epgMissing = JsonConvert.DeserializeObject(Of EPGMissing)(response.Content)
        Catch ex As Exception
            LogException(ex)
            epgMissing = Nothing
            ResponseSuccess = False
        End Try

        Return ResponseSuccess
    End Function

    ''' <summary>
    ''' No status check is made. The caller receives whatever RestSharp deserialized from the reply.
    ''' </summary>
    Public Function [Get](Of T As {New, Class})(ByVal url As String, ByVal resource As String, Optional ByVal httpMethod As Method = Method.GET) As List(Of T)
        Dim request = New RestRequest(resource, httpMethod)
        request.RequestFormat = DataFormat.Json
        Dim response As IRestResponse(Of List(Of T)) = New RestClient(url).Execute(Of List(Of T))(request)
        Return response.Data
    End Function


    Private Function RequeueItemToString(ByVal value As RequeueItem) As String

        ' A Nothing item gives an empty string, so the log line still prints its prefix.
        If IsNothing(value) Then
            Return String.Empty
        End If

        Return "Id: ".PadRight(25) & value.Id.ToString & vbNewLine & _
               "ProgramId".PadRight(25) & value.ProgramId & vbNewLine & _
               "ConversionProfile".PadRight(25) & value.ConversionProfile & vbNewLine & _
               "ChannelName".PadRight(25) & value.ChannelName & vbNewLine & _
               "Resolution".PadRight(25) & value.Resolution & vbNewLine & _
               "RegionCode".PadRight(25) & value.RegionCode & vbNewLine & _
               "CaptionCompositePageId".PadRight(25) & value.CaptionCompositePageId & vbNewLine & _
               "FileName".PadRight(25) & value.FileName

    End Function

    ''' <summary>
    ''' Each log method takes the shared lock, prefixes the current time string and flushes
    ''' immediately. It swallows any writer exception, so logging cannot break the calling
    ''' operation.
    ''' </summary>
    Public Sub LogException(ByVal ex As Exception)
        SyncLock SendEPGDataSyncObj

            Try
                If Not IsNothing(ex) AndAlso Not IsNothing(Logger) Then
                    Logger.WriteLine(CV247Utility.Instance().NowTimeString & ex.ToString)
                    Logger.Flush()
                End If

            Catch ex1 As Exception
                'do nothing
            End Try

        End SyncLock

    End Sub

    Public Sub Log(ByVal msg As String)
        SyncLock SendEPGDataSyncObj

            Try
                If Not IsNothing(msg) AndAlso Not IsNothing(Logger) Then
                    Logger.WriteLine(CV247Utility.Instance().NowTimeString & msg)
                    Logger.Flush()
                End If

            Catch ex As Exception
                'do nothing
            End Try

        End SyncLock

    End Sub

    ''' <summary>
    ''' Puts a blank line before the entry. LogLn puts one after, so the pair can frame a section
    ''' such as ReportEPG's start and end.
    ''' </summary>
    Public Sub LnLog(ByVal msg As String)
        SyncLock SendEPGDataSyncObj

            Try
                If Not IsNothing(msg) AndAlso Not IsNothing(Logger) Then
                    Logger.WriteLine(vbNewLine & CV247Utility.Instance().NowTimeString & msg)
                    Logger.Flush()
                End If

            Catch ex As Exception
                'do nothing
            End Try

        End SyncLock

    End Sub

    Public Sub LogLn(ByVal msg As String)
        SyncLock SendEPGDataSyncObj

            Try
                If Not IsNothing(msg) AndAlso Not IsNothing(Logger) Then
                    Logger.WriteLine(CV247Utility.Instance().NowTimeString & msg & vbNewLine)
                    Logger.Flush()
                End If

            Catch ex As Exception
                'do nothing
            End Try

        End SyncLock

    End Sub

End Class
