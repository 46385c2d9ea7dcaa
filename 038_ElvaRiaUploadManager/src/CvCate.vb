' Holds a category's typed records in insertion order and indexed by ID, and stores a synchronized
' flag in the lowest bit of HomeStatus. The sync methods open a media writer on the current
' state's database path and set the flag on this category and its children. Private recursive
' helpers join chapters to records to categories and then act on each matching chapter, either
' deleting its error-state file or passing its checksum to a BrokenDataManager.
Imports ElvaRiaPackageUtil
Imports ElvaRia.Upload.Components.IPC
Imports ElvaRia.Upload.Components.Controller.Database

Class CvCate(Of T As ICvdbRecord)
    Inherits CvCategory

    ''' <summary>
    ''' Only bit 0 of HomeStatus is read or changed, so other bits survive; e.g. HomeStatus 6 set
    ''' True becomes 7, and 7 set False becomes 6.
    ''' </summary>
    Property Synchronized As Boolean
        Get
            Return (Me.HomeStatus And 1) > 0
        End Get
        Set(value As Boolean)
            If value Then
                Me.HomeStatus = (Me.HomeStatus Or 1)
            Else
                Me.HomeStatus = (Me.HomeStatus And Not 1)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Records and RecordTable must be filled together through AddRecord so that the ordered list
    ''' and the ID lookup hold the same items.
    ''' </summary>
    Property Records As New List(Of T)
    Property RecordTable As New Generic.Dictionary(Of Integer, T)
    ''' <summary>
    ''' A record whose ID is already present is ignored, so the first record added with a given ID
    ''' wins and the list never holds duplicate IDs.
    ''' </summary>
    Sub AddRecord(ByVal record As T)
        If Not Me.RecordTable.ContainsKey(record.ID) Then
            Me.RecordTable.Add(record.ID, record)
            Me.Records.Add(record)
        End If
    End Sub

    ''' <summary>
    ''' The Using block disposes the writer as soon as the status is written, so no database handle
    ''' stays open between calls.
    ''' </summary>
    Sub SynchronizeAllWithHome()
        Dim state = CvState.GetCurrentState
        Using writer As CvMediaWriter(Of T) = New CvMediaWriter(Of T)(state.DatabaseFilePath)
            writer.SetSynchronizeStatusToSelfAndAllChildren(Me, True)
        End Using
    End Sub

    Sub DesynchronizeAllWithHome()
        Dim state = CvState.GetCurrentState
        Using writer As CvMediaWriter(Of T) = New CvMediaWriter(Of T)(state.DatabaseFilePath)
            writer.SetSynchronizeStatusToSelfAndAllChildren(Me, False)
        End Using
    End Sub

    ''' <summary>
    ''' Chapters are matched through RecordID to a record and then through CategoryID to the target
    ''' category, so only chapters of this category's records are touched before recursing into its
    ''' children.
    ''' </summary>
    Private Sub RemoveErrorStateFiles(ByVal targetCategory As CvCate(Of T), ByVal dataCollection As CvLibraryDataCollection)
        Try
            Dim queryChapters = From chapter In dataCollection.ChapterList.Values
                                Join record In dataCollection.RecordList.Values
                                On chapter.RecordID Equals record.ID
                                Join category In dataCollection.CategoryList.Values
                                On record.CategoryID Equals category.ID Where category.ID = targetCategory.ID
                                Select chapter
            For Each chapter In queryChapters
                Dim filePath = Components.IPC.ServiceIPC.ProcessErrorStateSerializer.GetStateFilePath(chapter.ID)
                ' Each deletion is wrapped on its own so that one locked or missing file does not
                ' stop the remaining chapters from being cleaned.
                Try
                    If Not String.IsNullOrEmpty(filePath) AndAlso IO.File.Exists(filePath) Then
                        IO.File.Delete(filePath)
                    End If
                Catch ex As Exception

                End Try
            Next

            If Children IsNot Nothing AndAlso Children.Count > 0 Then
                For Each cc As CvCate(Of T) In targetCategory.Children

                    RemoveErrorStateFiles(cc, dataCollection)

                Next

            End If

        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Does the same as the collection overload but reads raw table rows, where a chapter links to
    ''' its record through VideoID.
    ''' </summary>
    Private Sub RemoveErrorStateFiles(ByVal category As CvCate(Of T), ByVal datasource As CvLibraryDataSource)
        Try
            Dim queryChapters = From chapterRow In datasource.RawData.CV_VideoChapters
                                Join recordRow In datasource.RawData.CV_Videos
                                On chapterRow.VideoID Equals recordRow.ID
                                Join categoryRow In datasource.RawData.CV_Categories
                                On recordRow.CategoryID Equals categoryRow.ID
                                Where categoryRow.ID = category.ID
                                Select chapterRow


            For Each Chapter In queryChapters
                Dim filePath = Components.IPC.ServiceIPC.ProcessErrorStateSerializer.GetStateFilePath(Chapter.ID)
                Try
                    If Not String.IsNullOrEmpty(filePath) AndAlso IO.File.Exists(filePath) Then
                        IO.File.Delete(filePath)
                    End If
                Catch ex As Exception

                End Try
            Next

            If Children IsNot Nothing AndAlso Children.Count > 0 Then
                For Each cc As CvCate(Of T) In category.Children

                    RemoveErrorStateFiles(cc, datasource)

                Next
            End If

        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Instead of deleting files, this marks each chapter's checksum with a False status in the
    ''' given manager, walking child categories the same way.
    ''' </summary>
    Private Sub RemoveBrokenFiles(ByVal category As CvCate(Of T), ByVal datasource As CvLibraryDataSource, ByVal brokenDataMgr As BrokenDataManager)
        Try
            Dim queryChapters = From chapterRow In datasource.RawData.CV_VideoChapters
                                Join recordRow In datasource.RawData.CV_Videos
                                On chapterRow.VideoID Equals recordRow.ID
                                Join categoryRow In datasource.RawData.CV_Categories
                                On recordRow.CategoryID Equals categoryRow.ID
                                Where categoryRow.ID = category.ID
                                Select chapterRow


            For Each chapter In queryChapters
                ' Chapters without a checksum are skipped because there is no key to pass to
                ' SetDataStatus.
                If Not String.IsNullOrEmpty(chapter.Checksum) Then
                    brokenDataMgr.SetDataStatus(chapter.Checksum, False)
                End If

            Next

            If Children IsNot Nothing AndAlso Children.Count > 0 Then
                For Each cc As CvCate(Of T) In category.Children

                    RemoveBrokenFiles(cc, datasource, brokenDataMgr)

                Next
            End If
        Catch ex As Exception

        End Try


    End Sub

End Class
