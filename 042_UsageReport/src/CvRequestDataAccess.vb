' Builds usage-report data from the detail, binary and search requests held in CvRequestData. Each
' kind is filtered against the shared Criteria (inclusive date range, optional user, optional
' domain), and request record or file IDs are joined against the catalogues in CvLibraryData. Each
' request kind has one GetFiltered method that builds its filter query once and keeps it in a
' shared cache. Assigning Criteria clears all three caches, and Criteria must be assigned before
' any filtered query is enumerated. Public methods narrow the cached sequence by command, join it
' to catalogue keys and shape the rows into the nested info classes; the domain and client name
' lists read unfiltered data.
Imports ElvaRiaPackageUtil
Imports ElvaRia

Friend Class CvRequestDataAccess

#Region "Private Members"

    ''' <summary>
    ''' Backing value for Criteria. The filter lambdas read it through the Criteria property when
    ''' they are enumerated, so a Nothing value fails as soon as a filtered sequence is walked.
    ''' </summary>
    Private Shared filterCriteria As CvReportCriteria
    ''' <summary>
    ''' Cached filter queries, one per request kind, built on first use by the matching GetFiltered
    ''' method and reset to Nothing whenever Criteria is assigned. They hold deferred queries rather
    ''' than lists, so every enumeration rescans the request data in CvRequestData.
    ''' </summary>
    Private Shared detailRequestCache As IEnumerable(Of CvDetailRequest)
    Private Shared binaryRequestCache As IEnumerable(Of CvBinaryRequest)
    Private Shared searchRequestCache As IEnumerable(Of CvSearchRequest)

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Returns every distinct client domain seen in any detail, binary or search request, ignoring
    ''' Criteria entirely. Requests with no ClientDetails or an empty domain contribute nothing, and
    ''' the names come back sorted.
    ''' </summary>
    Public Shared Function GetClientDomainList() As List(Of DomainNameInfo)

        Dim clientDomainList As New List(Of String)
        Dim result As IEnumerable(Of String) = Nothing

        result = _
            From detailRequest In CvRequestData.DetailRequest _
            Where detailRequest.ClientDetails IsNot Nothing AndAlso Not String.IsNullOrEmpty(detailRequest.ClientDetails.Domain) _
            Select detailRequest.ClientDetails.Domain
        ' ToList runs each query immediately, so the three sources are copied into one flat list
        ' that may hold the same domain many times.
        clientDomainList.AddRange(result.ToList)

        result = _
            From binaryRequest In CvRequestData.BinaryRequest _
            Where binaryRequest.ClientDetails IsNot Nothing AndAlso Not String.IsNullOrEmpty(binaryRequest.ClientDetails.Domain) _
            Select binaryRequest.ClientDetails.Domain
        clientDomainList.AddRange(result.ToList)

        result = _
            From searchRequest In CvRequestData.SearchRequest _
            Where searchRequest.ClientDetails IsNot Nothing AndAlso Not String.IsNullOrEmpty(searchRequest.ClientDetails.Domain) _
            Select searchRequest.ClientDetails.Domain
        clientDomainList.AddRange(result.ToList)

        Dim domainNameListResult As IEnumerable(Of DomainNameInfo) = Nothing
        ' Sorting before Distinct keeps the output ordered, because Distinct keeps the first
        ' occurrence of each value in input order. For example, corp, lab, corp becomes corp, lab.
        domainNameListResult = _
            (From clientDomain In (From name In clientDomainList Order By name).Distinct _
             Select New DomainNameInfo With {.Name = clientDomain})

        If domainNameListResult Is Nothing Then Return New List(Of DomainNameInfo)
        Return domainNameListResult.ToList
    End Function

    ''' <summary>
    ''' Returns the distinct User values of every request that has ClientDetails, sorted and wrapped
    ''' in ClientNameInfo, again without applying Criteria. Unlike the domain list, empty or Nothing
    ''' user values are not filtered out, so they can appear as an entry.
    ''' </summary>
    Public Shared Function GetClientNameList() As List(Of ClientNameInfo)

        Dim result As IEnumerable(Of CvClientDetails)
        Dim clientNameList As New List(Of String)

        result = _
            From detailRequest In CvRequestData.DetailRequest _
            Where detailRequest.ClientDetails IsNot Nothing _
            Select detailRequest.ClientDetails
        ' The same helper is applied to each request kind in turn, so all names accumulate in one
        ' list before de-duplication.
        AddClientNameToList(result, clientNameList)

        result = _
            From binaryRequest In CvRequestData.BinaryRequest _
            Where binaryRequest.ClientDetails IsNot Nothing _
            Select binaryRequest.ClientDetails
        AddClientNameToList(result, clientNameList)

        result = _
            From searchRequest In CvRequestData.SearchRequest _
            Where searchRequest.ClientDetails IsNot Nothing _
            Select searchRequest.ClientDetails
        AddClientNameToList(result, clientNameList)

        Dim clientResult As IEnumerable(Of ClientNameInfo) = Nothing
        ' Sort then Distinct, as in the domain list; a user present in all three request kinds
        ' still yields a single ClientNameInfo.
        clientResult = _
            (From clientName In (From name In clientNameList Order By name).Distinct _
             Select New ClientNameInfo With {.FullName = clientName})

        If clientResult Is Nothing Then Return New List(Of ClientNameInfo)
        Return clientResult.ToList
    End Function

    ''' <summary>
    ''' Appends the User of each client detail to the caller's list as-is, duplicates and Nothing
    ''' included; de-duplication is left to GetClientNameList.
    ''' </summary>
    Private Shared Sub AddClientNameToList(ByVal result As IEnumerable(Of CvClientDetails), ByVal clientNameList As List(Of String))

        For Each clientDetail In result
            Dim clientName As String = Nothing
            clientName = clientDetail.User
            clientNameList.Add(clientName)
        Next
    End Sub

    ''' <summary>
    ''' Returns the catalogued records that had a detail request of the given type inside the
    ''' Criteria window and that also had at least one binary request for an attached file of the
    ''' matching kind. The records come back sorted by title and then ID, or as an empty list when
    ''' nothing qualifies.
    ''' </summary>
    Public Shared Function GetRecordRequestList(ByVal requestType As DetailRequests) As List(Of CvdbRecord)

        Dim requestList As IEnumerable(Of CvdbRecord) = Nothing
        Dim filteredDetailRequestList As IEnumerable(Of CvDetailRequest) = GetFilteredDetailRequest(requestType)
        Dim result As IEnumerable(Of CvDetailRequest) = Nothing
        Dim recordIdResult As IEnumerable(Of Integer) = Nothing

        ' The join keeps only requests whose RecordID is a key of CvLibraryData.RecordList,
        ' dropping requests for records absent from the catalogue.
        result = _
            From detailRequest In filteredDetailRequestList _
            Join recordId In CvLibraryData.RecordList.Keys _
            On detailRequest.RecordID Equals recordId _
            Select detailRequest

        ' A record opened by several requests yields one ID; for example, requests for records 5,
        ' 5 and 7 give 5 and 7.
        recordIdResult = _
            (From detailRequest In result Select detailRequest.RecordID).Distinct

        ' Passes the surviving IDs on so that only records with some attached-file activity
        ' remain; a Nothing result for an unhandled type becomes an empty list below.
        requestList = GetDetailRequestWithBinaryRequest(requestType, recordIdResult)

        If requestList Is Nothing Then Return New List(Of CvdbRecord)
        Return requestList.ToList
    End Function

    ''' <summary>
    ''' Returns every Lesson detail request inside the Criteria window whose RecordID is a key of
    ''' CvLibraryData.LessonList. It keeps one entry per request, so repeat views of the same lesson
    ''' all appear.
    ''' </summary>
    Public Shared Function GetLessonDetailRequestList() As List(Of CvDetailRequest)

        Dim result As IEnumerable(Of CvDetailRequest) = Nothing
        Dim filteredDetailRequestList As IEnumerable(Of CvDetailRequest) = GetFilteredDetailRequest(DetailRequests.Lesson)

        result = _
            From detailRequest In filteredDetailRequestList _
            Join lessonId In CvLibraryData.LessonList.Keys _
            On detailRequest.RecordID Equals lessonId _
            Select detailRequest

        If result Is Nothing Then Return New List(Of CvDetailRequest)
        Return result.ToList
    End Function

    ''' <summary>
    ''' Pairs each qualifying record from GetRecordRequestList with the attached files of that
    ''' record that were requested, each file carrying its access count. The detail type picks the
    ''' binary command used to count file requests.
    ''' </summary>
    Public Shared Function GetRecordRequestInfoList(ByVal requestType As DetailRequests) As List(Of RecordRequestInfo)

        Dim attachedFileRequestList As List(Of AttachedFileRequestInfo) = Nothing

        If requestType = DetailRequests.Audio Then
            attachedFileRequestList = GetAttachedFileRequest(BinaryRequests.AudioChapter)
        ElseIf requestType = DetailRequests.ImageCollection Then
            attachedFileRequestList = GetAttachedFileRequest(BinaryRequests.ImageFile)
        ElseIf requestType = DetailRequests.LearningObject Then
            attachedFileRequestList = GetAttachedFileRequest(BinaryRequests.LearningObjectFile)
        ElseIf requestType = DetailRequests.Video Then
            attachedFileRequestList = GetAttachedFileRequest(BinaryRequests.VideoChapter)
        Else
            ' Detail types without a matching file kind get no chapters. GetRecordRequestList also
            ' yields no records for them, so the result is empty.
            attachedFileRequestList = New List(Of AttachedFileRequestInfo)
        End If

        ' Records arrive sorted by title then ID, and result keeps that order.
        Dim recordRequestList As List(Of CvdbRecord) = GetRecordRequestList(requestType)

        Dim result As New List(Of RecordRequestInfo)

        For Each record As CvdbRecord In recordRequestList
            Dim recordId As Integer = record.ID
            Dim chapterList As List(Of AttachedFileRequestInfo)
            Dim attachedFileResult As IEnumerable(Of AttachedFileRequestInfo) = Nothing
            ' Selects the counted files belonging to this record, ordered by file ID. For example,
            ' files 12 and 9 of record 5 appear as 9 then 12, and a record whose files were never
            ' counted gets an empty ChapterList.
            attachedFileResult = _
                From fileRequestInfo In attachedFileRequestList _
                Where fileRequestInfo.AttachedFile IsNot Nothing AndAlso fileRequestInfo.AttachedFile.RecordID = recordId _
                Order By fileRequestInfo.AttachedFile.ID _
                Select fileRequestInfo
            If attachedFileResult Is Nothing Then
                chapterList = New List(Of AttachedFileRequestInfo)
            Else
                chapterList = attachedFileResult.ToList
            End If
            result.Add(New RecordRequestInfo With {.Record = record, .ChapterList = chapterList})
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns the most recent Lesson request in the Criteria window together with its lesson, or
    ''' Nothing when there are none.
    ''' </summary>
    Public Shared Function GetLastLessonRequestInfo() As LessonDetailRequestInfo

        Dim result As LessonDetailRequestInfo = Nothing
        Dim resultDetailRequest As CvDetailRequest = GetLastLessonRequest()
        If resultDetailRequest IsNot Nothing Then
            ' The lookup by RecordID succeeds because GetLessonDetailRequestList only keeps
            ' requests whose RecordID is a key of LessonList.
            result = New LessonDetailRequestInfo With _
                {.Lesson = CvLibraryData.LessonList(resultDetailRequest.RecordID), _
                 .RequestInfo = resultDetailRequest}
        End If
        Return result
    End Function

    ''' <summary>
    ''' Groups the filtered binary requests for one record's attached files by client account. Each
    ''' group's requests are sorted by file ID, and the groups are sorted by domain and then user
    ''' name. The record's package type chooses both the binary command and the catalogue of files
    ''' to match against.
    ''' </summary>
    Public Shared Function GetRecordBinaryRequestGroupByUser(ByVal recordId As Integer) As IEnumerable(Of UserBinaryRequestInfo)

        Dim filteredRecord As CvdbRecord = CvLibraryData.RecordList(recordId)
        Dim requestType As BinaryRequests = Nothing

        Dim attachedFileList As IEnumerable(Of ICvdbChapter) = Nothing
        If filteredRecord.Package_Type = ClkPackage.ObjectType.Audio Then
            requestType = BinaryRequests.AudioChapter
            attachedFileList = _
                From clkAudio In CvLibraryData.AudioChapterList.Values _
                Where clkAudio.RecordID = filteredRecord.ID _
                Select CType(clkAudio, ICvdbChapter)
        ElseIf filteredRecord.Package_Type = ClkPackage.ObjectType.Image Then
            requestType = BinaryRequests.ImageFile
            attachedFileList = _
                From clkImage In CvLibraryData.ImageFileList.Values _
                Where clkImage.RecordID = filteredRecord.ID _
                Select CType(clkImage, ICvdbChapter)
        ElseIf filteredRecord.Package_Type = ClkPackage.ObjectType.Interactive Then
            requestType = BinaryRequests.LearningObjectFile
            attachedFileList = _
                From clkLo In CvLibraryData.LearningObjectList.Values _
                Where clkLo.RecordID = filteredRecord.ID _
                Select CType(clkLo, ICvdbChapter)
        ElseIf filteredRecord.Package_Type = ClkPackage.ObjectType.Video Then
            ' A video record that is also listed in the discovery library is matched against
            ' discovery chapters with ResourceFile requests, not against module video chapters.
            If Not CvLibraryData.DiscoveryLibrary.RecordList.ContainsKey(filteredRecord.ID) Then
                requestType = BinaryRequests.VideoChapter
                attachedFileList = _
                    From clkChapter In CvLibraryData.VideoChapterList.Values _
                    Where clkChapter.RecordID = filteredRecord.ID _
                    Select CType(clkChapter, ICvdbChapter)
            Else
                requestType = BinaryRequests.ResourceFile
                attachedFileList = _
                    From clkResource In CvLibraryData.DiscoveryLibrary.ChapterList.Values _
                    Where clkResource.RecordID = filteredRecord.ID _
                    Select CType(clkResource, ICvdbChapter)
            End If
        End If

        Dim filteredBinaryRequestList As IEnumerable(Of CvBinaryRequest) = GetFilteredBinaryRequest()
        Dim binaryRequest As IEnumerable(Of CvBinaryRequest) = Nothing

        ' Keeps requests of the chosen command that have client details and whose file ID is one
        ' of this record's files. BinaryFile is non-null here because GetFilteredBinaryRequest
        ' already drops requests without one.
        binaryRequest = _
            From binaryRequestInfo In filteredBinaryRequestList _
            Where binaryRequestInfo.Command = requestType AndAlso binaryRequestInfo.ClientDetails IsNot Nothing _
            Join attachedFile In attachedFileList _
            On binaryRequestInfo.BinaryFile.ID Equals attachedFile.ID _
            Select binaryRequestInfo

        Dim userBinaryRequestDictionary As New Dictionary(Of String, UserBinaryRequestInfo)
        For Each binaryRequestInfo As CvBinaryRequest In binaryRequest

            ' The key is domain and user joined by a backslash and lower-cased, so CORP\JDoe and
            ' corp\jdoe fall into the same group.
            Dim userKey As String = String.Format("{0}\{1}", binaryRequestInfo.ClientDetails.Domain, binaryRequestInfo.ClientDetails.User).ToLower
            Dim userBinaryRequest As UserBinaryRequestInfo = Nothing
            If userBinaryRequestDictionary.ContainsKey(userKey) Then
                userBinaryRequest = userBinaryRequestDictionary(userKey)
            Else
                ' A fresh CvClientDetails is built for the group, taking domain and user text from
                ' the first request seen for that key, so the group keeps that request's casing.
                Dim clientDetails As New CvClientDetails With _
                    {.Domain = binaryRequestInfo.ClientDetails.Domain, _
                    .User = binaryRequestInfo.ClientDetails.User}
                userBinaryRequest = New UserBinaryRequestInfo With _
                    {.User = clientDetails, _
                    .RequestInfoList = New List(Of CvBinaryRequest)}
                userBinaryRequestDictionary.Add(userKey, userBinaryRequest)
            End If
            userBinaryRequest.RequestInfoList.Add(binaryRequestInfo)
        Next

        ' Requests are appended in source order, so each list is re-sorted by file ID once all
        ' groups are complete.
        For Each userBinaryRequest As UserBinaryRequestInfo In userBinaryRequestDictionary.Values
            userBinaryRequest.RequestInfoList = _
                (From request In userBinaryRequest.RequestInfoList Order By request.BinaryFile.ID).ToList
        Next

        ' Groups are ordered by the stored domain and then user text; the result is materialised
        ' as a list despite the IEnumerable return type.
        Dim userResult As IEnumerable(Of UserBinaryRequestInfo) = _
        From userBinaryRequest In userBinaryRequestDictionary.Values _
        Order By userBinaryRequest.User.Domain, userBinaryRequest.User.User _
        Select userBinaryRequest

        Return userResult.ToList
    End Function


    ''' <summary>
    ''' Finds the newest request for each file kind (audio, image, learning object, module video,
    ''' discovery resource), attaches the owning record and returns the single newest of those
    ''' candidates, or Nothing when no kind has a request.
    ''' </summary>
    Public Shared Function GetLastRecordBinaryRequestInfo() As RecordBinaryRequestInfo

        Dim result As New List(Of RecordBinaryRequestInfo)
        Dim resultBinaryRequest As CvBinaryRequest = Nothing

        resultBinaryRequest = GetLastBinaryRequest(BinaryRequests.AudioChapter)
        If resultBinaryRequest IsNot Nothing Then
            ' The indexer lookup is backed by GetBinaryRequest, which keeps only requests whose
            ' file ID is a key of AudioChapterList; the image, learning object and video branches
            ' rely on the same guarantee.
            Dim audio As ClkPackage.Audio = CvLibraryData.AudioChapterList(resultBinaryRequest.BinaryFile.ID)
            Dim recordRequestInfo As RecordBinaryRequestInfo = Nothing
            recordRequestInfo = New RecordBinaryRequestInfo With _
                {.RequestInfo = resultBinaryRequest, _
                 .Record = CvLibraryData.RecordList(audio.RecordID)}
            result.Add(recordRequestInfo)
        End If

        resultBinaryRequest = GetLastBinaryRequest(BinaryRequests.ImageFile)
        If resultBinaryRequest IsNot Nothing Then
            Dim image As ClkPackage.Image = CvLibraryData.ImageFileList(resultBinaryRequest.BinaryFile.ID)
            Dim recordRequestInfo As RecordBinaryRequestInfo = Nothing
            recordRequestInfo = New RecordBinaryRequestInfo With _
                {.RequestInfo = resultBinaryRequest, _
                 .Record = CvLibraryData.RecordList(image.RecordID)}
            result.Add(recordRequestInfo)
        End If

        resultBinaryRequest = GetLastBinaryRequest(BinaryRequests.LearningObjectFile)
        If resultBinaryRequest IsNot Nothing Then
            Dim lo As ClkPackage.LearningObject = CvLibraryData.LearningObjectList(resultBinaryRequest.BinaryFile.ID)
            Dim recordRequestInfo As RecordBinaryRequestInfo = Nothing
            recordRequestInfo = New RecordBinaryRequestInfo With _
                {.RequestInfo = resultBinaryRequest, _
                 .Record = CvLibraryData.RecordList(lo.RecordID)}
            result.Add(recordRequestInfo)
        End If

        resultBinaryRequest = GetLastBinaryRequest(BinaryRequests.VideoChapter)
        If resultBinaryRequest IsNot Nothing Then
            Dim chapter As ClkPackage.Chapter = CvLibraryData.VideoChapterList(resultBinaryRequest.BinaryFile.ID)
            Dim recordRequestInfo As RecordBinaryRequestInfo = Nothing
            recordRequestInfo = New RecordBinaryRequestInfo With _
                {.RequestInfo = resultBinaryRequest, _
                 .Record = CvLibraryData.RecordList(chapter.RecordID)}
            result.Add(recordRequestInfo)
        End If

        ' Discovery resources resolve their record through DiscoveryLibrary.RecordList rather than
        ' the main RecordList. GetLastDiscoveryRequest only returns requests whose file is in
        ' DiscoveryLibrary.ChapterList, so the chapter lookup finds it.
        resultBinaryRequest = GetLastDiscoveryRequest()
        If resultBinaryRequest IsNot Nothing Then
            Dim resource As ClkPackage.Resource = CvLibraryData.DiscoveryLibrary.ChapterList(resultBinaryRequest.BinaryFile.ID)
            Dim recordRequestInfo As RecordBinaryRequestInfo = Nothing
            recordRequestInfo = New RecordBinaryRequestInfo With _
                {.RequestInfo = resultBinaryRequest, _
                 .Record = CvLibraryData.DiscoveryLibrary.RecordList(resource.RecordID)}
            result.Add(recordRequestInfo)
        End If

        ' Recency is the sum of date ticks and time ticks, where a larger sum is later. OrderBy is
        ' stable, so on an exact tie the candidate added first wins, for example audio ahead of
        ' image.
        Return (From recordRequestInfo As RecordBinaryRequestInfo In result _
                Order By recordRequestInfo.RequestInfo.RequestDate.Ticks + recordRequestInfo.RequestInfo.RequestTime.Ticks Descending).FirstOrDefault
    End Function
#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Builds or returns the cached detail-request filter. The date range is inclusive at both
    ''' ends, the user and domain filters apply only when set, and the query is deferred until a
    ''' caller enumerates it.
    ''' </summary>
    Private Shared Function GetFilteredDetailRequest() As IEnumerable(Of CvDetailRequest)

        If detailRequestCache IsNot Nothing Then Return detailRequestCache
        Dim periodFilteredList As IEnumerable(Of CvDetailRequest) = Nothing
        periodFilteredList = _
            From detailRequest In CvRequestData.DetailRequest _
            Where detailRequest.RequestDate >= Criteria.DateFrom _
            AndAlso detailRequest.RequestDate <= Criteria.DateTo() _
            Select detailRequest

        Dim userNameFilteredList As IEnumerable(Of CvDetailRequest) = Nothing
        ' An empty user name, or "ALL USERS" in any letter case, disables the user filter. When
        ' the filter is active, requests without ClientDetails are dropped.
        If Not String.IsNullOrEmpty(Criteria.UserName) AndAlso String.Compare(Criteria.UserName, "ALL USERS", True) <> 0 Then
            userNameFilteredList = _
                From detailRequest In periodFilteredList _
                Where detailRequest.ClientDetails IsNot Nothing AndAlso detailRequest.ClientDetails.User = Criteria.UserName _
                Select detailRequest
        Else
            userNameFilteredList = periodFilteredList
        End If

        Dim domainFilteredList As IEnumerable(Of CvDetailRequest) = Nothing
        ' The domain filter works the same way, using "ALL DOMAINS" as its wildcard, and is
        ' chained after the user filter so both must match.
        If Not String.IsNullOrEmpty(Criteria.Domain) AndAlso String.Compare(Criteria.Domain, "ALL DOMAINS", True) <> 0 Then
            domainFilteredList = _
                From detailRequest In userNameFilteredList _
                Where detailRequest.ClientDetails IsNot Nothing AndAlso detailRequest.ClientDetails.Domain = Criteria.Domain _
                Select detailRequest
        Else
            domainFilteredList = userNameFilteredList
        End If

        ' Stored so later calls reuse the same query until Criteria is reassigned.
        detailRequestCache = domainFilteredList
        Return detailRequestCache
    End Function

    ''' <summary>
    ''' Narrows the cached, criteria-filtered detail requests to one command type; the result stays
    ''' deferred.
    ''' </summary>
    Private Shared Function GetFilteredDetailRequest(ByVal requestType As DetailRequests) As IEnumerable(Of CvDetailRequest)

        Dim filteredDetailRequestList As IEnumerable(Of CvDetailRequest) = Nothing
        filteredDetailRequestList = _
            From detailRequest In GetFilteredDetailRequest() _
            Where detailRequest.Command = requestType _
            Select detailRequest

        Return filteredDetailRequestList
    End Function

    ''' <summary>
    ''' From candidate record IDs, keeps those that own at least one attached file of the matching
    ''' kind that has a filtered binary request. The matching records are returned sorted by title
    ''' then ID. Detail types other than Audio, ImageCollection, LearningObject and Video leave the
    ''' result as Nothing.
    ''' </summary>
    Private Shared Function GetDetailRequestWithBinaryRequest(ByVal requestType As DetailRequests, ByVal recordIdResult As IEnumerable(Of Integer)) As IEnumerable(Of CvdbRecord)

        Dim resultList As IEnumerable(Of CvdbRecord) = Nothing
        Dim attachedFileResult As IEnumerable(Of ICvdbChapter) = Nothing
        Dim requestDataList As IEnumerable(Of CvBinaryRequest) = GetFilteredBinaryRequest()
        If requestType = DetailRequests.Audio Then

            ' Joining requests to the audio catalogue yields the requested audio chapters. Repeats
            ' do not matter below because only the existence of a match per record is tested.
            attachedFileResult = _
                From binaryDataRequest In requestDataList _
                Where binaryDataRequest.Command = BinaryRequests.AudioChapter AndAlso binaryDataRequest.BinaryFile IsNot Nothing _
                Join clkAudio In CvLibraryData.AudioChapterList.Values _
                On binaryDataRequest.BinaryFile.ID Equals clkAudio.ID _
                Distinct _
                Select CType(clkAudio, ICvdbChapter)

        ElseIf requestType = DetailRequests.ImageCollection Then

            attachedFileResult = _
                From binaryDataRequest In requestDataList _
                Where binaryDataRequest.Command = BinaryRequests.ImageFile AndAlso binaryDataRequest.BinaryFile IsNot Nothing _
                Join clkImage In CvLibraryData.ImageFileList.Values _
                On binaryDataRequest.BinaryFile.ID Equals clkImage.ID _
                Distinct _
                Select CType(clkImage, ICvdbChapter)

        ElseIf requestType = DetailRequests.LearningObject Then

            attachedFileResult = _
                From binaryDataRequest In requestDataList _
                Where binaryDataRequest.Command = BinaryRequests.LearningObjectFile AndAlso binaryDataRequest.BinaryFile IsNot Nothing _
                Join clkLo In CvLibraryData.LearningObjectList.Values _
                On binaryDataRequest.BinaryFile.ID Equals clkLo.ID _
                Distinct _
                Select CType(clkLo, ICvdbChapter)

        ElseIf requestType = DetailRequests.Video Then
            Dim videoFileResult As IEnumerable(Of ICvdbChapter) = Nothing

            ' Video records count both module video chapters and discovery resource chapters, so
            ' two sets are built and merged.
            videoFileResult = _
                From binaryDataRequest In requestDataList _
                Where binaryDataRequest.Command = BinaryRequests.VideoChapter AndAlso binaryDataRequest.BinaryFile IsNot Nothing _
                Join clkChapter In CvLibraryData.VideoChapterList.Values _
                On binaryDataRequest.BinaryFile.ID Equals clkChapter.ID _
                Distinct _
                Select CType(clkChapter, ICvdbChapter)

            Dim resourceFileResult As IEnumerable(Of ICvdbChapter) = Nothing

            resourceFileResult = _
                From binaryDataRequest In requestDataList _
                Where binaryDataRequest.Command = BinaryRequests.ResourceFile AndAlso binaryDataRequest.BinaryFile IsNot Nothing _
                Join clkResource In CvLibraryData.DiscoveryLibrary.ChapterList.Values _
                On binaryDataRequest.BinaryFile.ID Equals clkResource.ID _
                Distinct _
                Select CType(clkResource, ICvdbChapter)

            If resourceFileResult IsNot Nothing Then
                ' ToList materialises both sets and combines them into one chapter list used for
                ' the record match below.
                Dim chapterList As List(Of ICvdbChapter) = videoFileResult.ToList
                chapterList.AddRange(resourceFileResult.ToList)
                attachedFileResult = chapterList
            Else
                attachedFileResult = videoFileResult
            End If
        End If

        If attachedFileResult IsNot Nothing Then
            ' The group join counts the requested chapters that each candidate record owns, and
            ' Count > 0 keeps only records with at least one. For example, with candidates 5 and 7
            ' and requested chapters only under record 5, just record 5 is joined to the catalogue
            ' and returned.
            resultList = _
                From recordId In recordIdResult _
                Group Join clkAttached In attachedFileResult _
                On recordId Equals clkAttached.RecordID _
                Into Count() _
                Where Count > 0 _
                Join record In CvLibraryData.RecordList.Values _
                On recordId Equals record.ID _
                Order By record.Title, record.ID _
                Select record
        End If

        Return resultList
    End Function

    ''' <summary>
    ''' Returns the newest Lesson request, or Nothing when the list is empty.
    ''' </summary>
    Private Shared Function GetLastLessonRequest() As CvDetailRequest

        Dim result As IEnumerable(Of CvDetailRequest) = Nothing
        Dim requestList As List(Of CvDetailRequest) = GetLessonDetailRequestList()

        ' Sorts by date ticks, then time ticks, then request ID, all descending, so the ID breaks
        ' ties between requests logged at the same moment.
        result = _
            (From detailRequest In requestList _
             Order By detailRequest.RequestDate.Ticks Descending, detailRequest.RequestTime.Ticks Descending, detailRequest.ID Descending _
             Select detailRequest)

        If result Is Nothing Then Return Nothing
        Return result.FirstOrDefault
    End Function


#End Region

#Region "Public For Binary Request"


    ''' <summary>
    ''' Returns filtered binary requests of one command whose file ID is a key of the catalogue
    ''' matching that command. Any other command leaves result as Nothing, which becomes an empty
    ''' list.
    ''' </summary>
    Public Shared Function GetBinaryRequest(ByVal requestType As BinaryRequests) As List(Of CvBinaryRequest)

        Dim result As IEnumerable(Of CvBinaryRequest) = Nothing
        Dim filteredBinaryRequest As IEnumerable(Of CvBinaryRequest) = Nothing
        filteredBinaryRequest = _
            From binaryRequest In GetFilteredBinaryRequest Where binaryRequest.Command = requestType

        Dim binaryRequestList As IEnumerable(Of CvBinaryRequest) = Nothing
        binaryRequestList = _
            From binaryDataRequest In filteredBinaryRequest _
            Select binaryDataRequest

        If requestType = BinaryRequests.AudioChapter Then

            result = _
                From binaryDataRequest In binaryRequestList _
                Join audioId In CvLibraryData.AudioChapterList.Keys _
                On binaryDataRequest.BinaryFile.ID Equals audioId _
                Select binaryDataRequest

        ElseIf requestType = BinaryRequests.ImageFile Then

            result = _
                From binaryDataRequest In binaryRequestList _
                Join imageId In CvLibraryData.ImageFileList.Keys _
                On binaryDataRequest.BinaryFile.ID Equals imageId _
                Select binaryDataRequest

        ElseIf requestType = BinaryRequests.LearningObjectFile Then

            result = _
                From binaryDataRequest In binaryRequestList _
                Join loId In CvLibraryData.LearningObjectList.Keys _
                On binaryDataRequest.BinaryFile.ID Equals loId _
                Select binaryDataRequest

        ElseIf requestType = BinaryRequests.VideoChapter Then

            result = _
                From binaryDataRequest In binaryRequestList _
                Join chapterId In CvLibraryData.VideoChapterList.Keys _
                On binaryDataRequest.BinaryFile.ID Equals chapterId _
                Select binaryDataRequest

        ElseIf requestType = BinaryRequests.ResourceFile Then

            ' ResourceFile requests are checked against CvLibraryData.ResourceList here, whereas
            ' GetDiscoveryBinaryRequest checks them against the discovery library's chapters.
            result = _
                From binaryDataRequest In binaryRequestList _
                Join resourceId In CvLibraryData.ResourceList.Keys _
                On binaryDataRequest.BinaryFile.ID Equals resourceId _
                Select binaryDataRequest
        End If

        If result Is Nothing Then Return New List(Of CvBinaryRequest)
        Return result.ToList
    End Function

    ''' <summary>
    ''' Returns filtered ResourceFile requests whose file ID is a key of
    ''' DiscoveryLibrary.ChapterList.
    ''' </summary>
    Public Shared Function GetDiscoveryBinaryRequest() As List(Of CvBinaryRequest)

        Dim result As IEnumerable(Of CvBinaryRequest) = Nothing
        Dim filteredBinaryRequest As IEnumerable(Of CvBinaryRequest) = GetFilteredBinaryRequest()
        Dim discoveryRequest As IEnumerable(Of CvBinaryRequest) = _
            From binaryRequest In filteredBinaryRequest _
            Where binaryRequest.Command = BinaryRequests.ResourceFile _
            Select binaryRequest

        result = _
            From binaryDataRequest In discoveryRequest _
            Join resourceId In CvLibraryData.DiscoveryLibrary.ChapterList.Keys _
            On binaryDataRequest.BinaryFile.ID Equals resourceId _
            Select binaryDataRequest

        If result Is Nothing Then Return New List(Of CvBinaryRequest)
        Return result.ToList
    End Function

    ''' <summary>
    ''' Counts requests per attached file for one file kind. Each file of the matching catalogue
    ''' that was requested at least once becomes an AttachedFileRequestInfo whose AccessCount is its
    ''' number of filtered requests. Commands without a branch, including ResourceFile, give an
    ''' empty list.
    ''' </summary>
    Public Shared Function GetAttachedFileRequest(ByVal requestType As BinaryRequests) As List(Of AttachedFileRequestInfo)

        Dim filteredBinaryRequest As IEnumerable(Of CvBinaryRequest) = GetBinaryRequest(requestType)
        Dim result As IEnumerable(Of AttachedFileRequestInfo) = Nothing

        If requestType = BinaryRequests.AudioChapter Then

            ' The group join runs from the catalogue side, so Count is the number of requests for
            ' each file; for example, a chapter requested three times gets AccessCount 3, and
            ' unrequested files are dropped by Count > 0.
            result = _
                From clkAudio In CvLibraryData.AudioChapterList.Values _
                Group Join binaryRequestInfo In filteredBinaryRequest _
                On clkAudio.ID Equals binaryRequestInfo.BinaryFile.ID _
                Into Count() _
                Where Count > 0 _
                Select New AttachedFileRequestInfo With _
                    {.AttachedFile = clkAudio, _
                     .AccessCount = Count}
        ElseIf requestType = BinaryRequests.ImageFile Then
            result = _
                From clkImage In CvLibraryData.ImageFileList.Values _
                Group Join binaryRequestInfo In filteredBinaryRequest _
                On clkImage.ID Equals binaryRequestInfo.BinaryFile.ID _
                Into Count() _
                Where Count > 0 _
                Select New AttachedFileRequestInfo With _
                    {.AttachedFile = clkImage, _
                     .AccessCount = Count}
        ElseIf requestType = BinaryRequests.LearningObjectFile Then
            result = _
                From clkLo In CvLibraryData.LearningObjectList.Values _
                Group Join binaryRequestInfo In filteredBinaryRequest _
                On clkLo.ID Equals binaryRequestInfo.BinaryFile.ID _
                Into Count() _
                Where Count > 0 _
                Select New AttachedFileRequestInfo With _
                    {.AttachedFile = clkLo, _
                     .AccessCount = Count}
        ElseIf requestType = BinaryRequests.VideoChapter Then

            Dim moduleResult As IEnumerable(Of AttachedFileRequestInfo) = Nothing
            ' Module video chapters are counted against the VideoChapter requests fetched at the
            ' start of the method.
            moduleResult = _
                From clkChapter In CvLibraryData.VideoChapterList.Values _
                Group Join binaryRequestInfo In filteredBinaryRequest _
                On clkChapter.ID Equals binaryRequestInfo.BinaryFile.ID _
                Into Count() _
                Where Count > 0 _
                Select New AttachedFileRequestInfo With _
                    {.AttachedFile = clkChapter, _
                     .AccessCount = Count}

            Dim filteredDiscoveryRequest As IEnumerable(Of CvBinaryRequest) = Nothing
            ' Discovery resources are counted separately against ResourceFile requests for
            ' discovery chapters, so one video report covers both sources.
            filteredDiscoveryRequest = GetDiscoveryBinaryRequest()

            Dim discoveryResult As IEnumerable(Of AttachedFileRequestInfo) = Nothing
            discoveryResult = _
                From clkResource In CvLibraryData.DiscoveryLibrary.ChapterList.Values _
                Group Join binaryRequestInfo In filteredDiscoveryRequest _
                On clkResource.ID Equals binaryRequestInfo.BinaryFile.ID _
                Into Count() _
                Where Count > 0 _
                Select New AttachedFileRequestInfo With _
                    {.AttachedFile = clkResource, _
                     .AccessCount = Count}

            If discoveryResult IsNot Nothing Then
                ' Both counted sets are materialised and concatenated; module chapters come first,
                ' followed by discovery resources.
                Dim attachedFileResult As List(Of AttachedFileRequestInfo) = moduleResult.ToList
                attachedFileResult.AddRange(discoveryResult.ToList)
                result = attachedFileResult
            Else
                result = moduleResult
            End If
        End If

        If result Is Nothing Then Return New List(Of AttachedFileRequestInfo)
        Return result.ToList
    End Function

    ''' <summary>
    ''' Returns the newest request of one binary command whose file is in its catalogue, ordered as
    ''' in GetLastLessonRequest, or Nothing when there are none.
    ''' </summary>
    Private Shared Function GetLastBinaryRequest(ByVal requestType As BinaryRequests) As CvBinaryRequest
        Dim result As IEnumerable(Of CvBinaryRequest) = Nothing
        Dim requestList As List(Of CvBinaryRequest) = GetBinaryRequest(requestType)

        result = _
            (From request In requestList _
             Order By request.RequestDate.Ticks Descending, request.RequestTime.Ticks Descending, request.ID Descending _
             Select request)

        If result Is Nothing Then Return Nothing
        Return result.FirstOrDefault
    End Function

    ''' <summary>
    ''' Returns the newest ResourceFile request whose file is both a ResourceList key, through
    ''' GetBinaryRequest, and a discovery library chapter, or Nothing when no request qualifies.
    ''' </summary>
    Private Shared Function GetLastDiscoveryRequest() As CvBinaryRequest
        Dim result As IEnumerable(Of CvBinaryRequest) = Nothing
        Dim requestList As List(Of CvBinaryRequest) = GetBinaryRequest(BinaryRequests.ResourceFile)

        result = _
            (From binaryRequest In requestList _
            Join resource In CvLibraryData.DiscoveryLibrary.ChapterList.Values _
            On binaryRequest.BinaryFile.ID Equals resource.ID _
            Order By binaryRequest.RequestDate.Ticks Descending, binaryRequest.RequestTime.Ticks Descending, binaryRequest.ID Descending _
            Select binaryRequest)

        If result Is Nothing Then Return Nothing
        Return result.FirstOrDefault
    End Function


#End Region

#Region "Private For Binary Request"

    ''' <summary>
    ''' Builds or returns the cached binary-request filter, following the same pattern as the detail
    ''' filter.
    ''' </summary>
    Private Shared Function GetFilteredBinaryRequest() As IEnumerable(Of CvBinaryRequest)

        If binaryRequestCache IsNot Nothing Then Return binaryRequestCache
        Dim periodFilteredList As IEnumerable(Of CvBinaryRequest) = Nothing
        ' Requests without a BinaryFile are excluded here. Every join on BinaryFile.ID in this
        ' class reads from this sequence and relies on that.
        periodFilteredList = _
            From binaryDataRequest In CvRequestData.BinaryRequest _
            Where (binaryDataRequest.BinaryFile IsNot Nothing) _
                AndAlso (binaryDataRequest.RequestDate >= Criteria.DateFrom) _
                AndAlso (binaryDataRequest.RequestDate <= Criteria.DateTo) _
            Select binaryDataRequest

        Dim userNameFilteredList As IEnumerable(Of CvBinaryRequest) = Nothing
        ' User and domain filters are skipped for empty values or the ALL USERS / ALL DOMAINS
        ' wildcards, compared case-insensitively.
        If Not String.IsNullOrEmpty(Criteria.UserName) AndAlso String.Compare(Criteria.UserName, "ALL USERS", True) <> 0 Then
            userNameFilteredList = _
                From binaryDataRequest In periodFilteredList _
                Where (binaryDataRequest.ClientDetails IsNot Nothing) AndAlso (binaryDataRequest.ClientDetails.User = Criteria.UserName) _
                Select binaryDataRequest
        Else
            userNameFilteredList = periodFilteredList
        End If

        Dim domainFilteredList As IEnumerable(Of CvBinaryRequest) = Nothing
        If Not String.IsNullOrEmpty(Criteria.Domain) AndAlso String.Compare(Criteria.Domain, "ALL DOMAINS", True) <> 0 Then
            domainFilteredList = _
                From binaryDataRequest In userNameFilteredList _
                Where (binaryDataRequest.ClientDetails IsNot Nothing) AndAlso (binaryDataRequest.ClientDetails.Domain = Criteria.Domain) _
                Select binaryDataRequest
        Else
            domainFilteredList = userNameFilteredList
        End If

        binaryRequestCache = domainFilteredList
        Return binaryRequestCache
    End Function
#End Region

#Region "Public for Search"

    ''' <summary>
    ''' Returns the criteria-filtered search requests of one command as a list, empty when none
    ''' match.
    ''' </summary>
    Public Shared Function GetSearchRequest(ByVal requestType As SearchRequests) As List(Of CvSearchRequest)

        Dim result As IEnumerable(Of CvSearchRequest) = Nothing
        Dim filteredSearchRequest As IEnumerable(Of CvSearchRequest) = Nothing
        filteredSearchRequest = _
            From searchRequest In GetFilteredSearchRequest Where searchRequest.Command = requestType

        result = _
            From searchDataRequest In filteredSearchRequest _
            Select searchDataRequest

        If result Is Nothing Then Return New List(Of CvSearchRequest)
        Return result.ToList
    End Function

#End Region

#Region "Private for Search"

    ''' <summary>
    ''' Builds or returns the cached search-request filter, using the same date, user and domain
    ''' rules as the detail and binary filters.
    ''' </summary>
    Private Shared Function GetFilteredSearchRequest() As IEnumerable(Of CvSearchRequest)

        If searchRequestCache IsNot Nothing Then Return searchRequestCache
        Dim periodFilteredList As IEnumerable(Of CvSearchRequest) = Nothing
        periodFilteredList = _
            From searchRequest In CvRequestData.SearchRequest _
            Where (searchRequest.RequestDate >= Criteria.DateFrom) _
            AndAlso (searchRequest.RequestDate <= Criteria.DateTo) _
            Select searchRequest

        Dim userNameFilteredList As IEnumerable(Of CvSearchRequest) = Nothing
        If Not String.IsNullOrEmpty(Criteria.UserName) AndAlso String.Compare(Criteria.UserName, "ALL USERS", True) <> 0 Then
            userNameFilteredList = _
                From searchRequest In periodFilteredList _
                Where (searchRequest.ClientDetails IsNot Nothing) _
                AndAlso (searchRequest.ClientDetails.User = Criteria.UserName) _
                Select searchRequest
        Else
            userNameFilteredList = periodFilteredList
        End If

        Dim domainFilteredList As IEnumerable(Of CvSearchRequest) = Nothing
        If Not String.IsNullOrEmpty(Criteria.Domain) AndAlso String.Compare(Criteria.Domain, "ALL DOMAINS", True) <> 0 Then
            domainFilteredList = _
                From searchRequest In userNameFilteredList _
                Where (searchRequest.ClientDetails IsNot Nothing) _
                AndAlso (searchRequest.ClientDetails.Domain = Criteria.Domain) _
                Select searchRequest
        Else
            domainFilteredList = userNameFilteredList
        End If

        searchRequestCache = domainFilteredList
        Return searchRequestCache
    End Function

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Changing the report filter. Assigning a value drops all three cached queries, so the next
    ''' report call rebuilds them from the new criteria.
    ''' </summary>
    Public Shared Property Criteria() As CvReportCriteria
        Get
            Return filterCriteria
        End Get
        Set(ByVal value As CvReportCriteria)
            filterCriteria = value
            detailRequestCache = Nothing
            binaryRequestCache = Nothing
            searchRequestCache = Nothing
        End Set
    End Property
#End Region

#Region "Definitions"

    ''' <summary>
    ''' Wraps one client name string; Domain and Name split it at backslashes.
    ''' </summary>
    Public Class ClientNameInfo
        Private _FullName As String

        Public Property FullName() As String
            Get
                Return _FullName
            End Get
            Set(ByVal value As String)
                _FullName = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the text before the first backslash when one exists; for example, corp\jdoe
        ''' gives corp, while jdoe or an empty name gives Nothing.
        ''' </summary>
        Public ReadOnly Property Domain() As String
            Get

                If Not String.IsNullOrEmpty(FullName) Then

                    Dim result As String() = Nothing

                    result = FullName.Split("\"c)
                    If result IsNot Nothing AndAlso result.Length > 1 Then
                        Return result(0)
                    End If
                End If

                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Returns the text after the first backslash, or the whole name when there is none;
        ''' corp\jdoe gives jdoe, and a\b\c gives b.
        ''' </summary>
        Public ReadOnly Property Name() As String
            Get
                If Not String.IsNullOrEmpty(FullName) Then

                    Dim result As String() = Nothing

                    result = FullName.Split("\"c)
                    If result IsNot Nothing AndAlso result.Length > 1 Then
                        Return result(1)
                    End If
                End If

                Return FullName
            End Get
        End Property
    End Class

    Public Class DomainNameInfo
        Public Property Name() As String
    End Class

    ''' <summary>
    ''' One requested attached file paired with the number of filtered requests counted for it by
    ''' GetAttachedFileRequest.
    ''' </summary>
    Public Class AttachedFileRequestInfo
        Public Property AttachedFile() As ICvdbChapter
        Public Property AccessCount() As Integer

    End Class

    ''' <summary>
    ''' One record with its requested files, as built by GetRecordRequestInfoList.
    ''' </summary>
    Public Class RecordRequestInfo
        Public Property Record() As CvdbRecord
        Public Property ChapterList() As List(Of AttachedFileRequestInfo)

        ''' <summary>
        ''' Sum of the chapters' access counts, or 0 when ChapterList is Nothing or empty; for
        ''' example, chapters with counts 3 and 2 give 5.
        ''' </summary>
        Public ReadOnly Property AccessCount() As Integer
            Get
                Dim count As Integer = 0
                If ChapterList IsNot Nothing Then count = (From chapter In ChapterList Select chapterCount = chapter.AccessCount).Sum
                Return count
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The newest binary request found by GetLastRecordBinaryRequestInfo together with the record
    ''' that owns the requested file.
    ''' </summary>
    Public Class RecordBinaryRequestInfo
        Public Property Record() As CvdbRecord
        Public Property RequestInfo() As CvBinaryRequest
    End Class

    ''' <summary>
    ''' The newest Lesson detail request paired with the lesson it refers to.
    ''' </summary>
    Public Class LessonDetailRequestInfo
        Public Property Lesson() As CvLesson
        Public Property RequestInfo() As CvDetailRequest
    End Class

    ''' <summary>
    ''' One client account's requests for a single record's files. User holds a copy of that
    ''' account's domain and user, and RequestInfoList is sorted by file ID.
    ''' </summary>
    Public Class UserBinaryRequestInfo
        Public Property User() As CvClientDetails
        Public Property RequestInfoList() As List(Of CvBinaryRequest)
    End Class
#End Region
End Class
