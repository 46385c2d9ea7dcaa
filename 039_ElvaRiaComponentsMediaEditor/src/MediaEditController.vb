' Coordinates editing of one loaded media item. Load attaches the controller to a MediaInfo's
' change and chapter events, and each handler relays those events to every registered
' IMediaEditListener unless events are suspended. Slice, merge and auto-slice change the media's
' chapter collection, then rebuild chapter names through RenameChapters and keep each chapter's
' HasSubtitles flag in step with the shared SrtDocument. Three nesting counters hold shared state:
' event suspension drops notifications, layout suspension batches listener redraws, and subtitle
' suspension defers HasSubtitles checks until the last resume. Most members read Media, so Load
' must run before them.
Imports ElvaRia.Components.MediaEditor.Controls
Imports System.IO

Public Class MediaEditController

    ''' <summary>
    ''' Chooses which check CanMergeSelectedChapters uses: the non-continuous one, which allows
    ''' unselected chapters inside the selected span, or the strict one, which needs adjacent
    ''' collection positions.
    ''' </summary>
    Dim _MergingNonContinuousChapters As Boolean = False
    ''' <summary>
    ''' Untyped list of IMediaEditListener objects that allows duplicates, so a listener added twice
    ''' is notified twice.
    ''' </summary>
    Dim _listeners As New ArrayList
    ''' <summary>
    ''' Nesting count for SuspendEvents. While it is above zero the On* handlers return without
    ''' notifying listeners, and those notifications are dropped rather than queued.
    ''' </summary>
    Dim _eventLock As Integer = 0
    ''' <summary>
    ''' Nesting count for SuspendLayout. Listeners are suspended only on the step from 0 to 1 and
    ''' resumed only on the step from 1 to 0.
    ''' </summary>
    Dim _suspendLayoutCount As Integer = 0
    Dim _selection As SelectionService
    Dim _media As MediaInfo
    Dim _addDefaultChapter As Boolean = True
    ''' <summary>
    ''' One subtitle document serves every load, because Load clears and refills it instead of
    ''' replacing it, so a reference taken from Subtitles stays current.
    ''' </summary>
    Dim _subtitles As New ElvaRia.Components.MediaEditor.Srt.SrtDocument
    ''' <summary>
    ''' While this is above zero, SliceChapter skips its HasSubtitles checks, and the last
    ''' ResumeEvalSubtitles recomputes the flags for all chapters.
    ''' </summary>
    Dim _evalSubtitlesCount As Integer = 0

    Public Sub New()
        _selection = New SelectionService(Nothing)
        ' Selection changes reach listeners through OnSelectionChanged, under the same event lock
        ' as the media events.
        AddHandler _selection.SelectionChanged, AddressOf OnSelectionChanged
    End Sub

#Region "Events"
    Public Property MergingNonContinuousChapters() As Boolean
        Get
            Return Me._MergingNonContinuousChapters
        End Get
        Set(ByVal value As Boolean)
            Me._MergingNonContinuousChapters = value
        End Set
    End Property

    Private Sub OnVirtualChapterRenamed(ByVal sender As Object, ByVal e As MediaChapterEventArgs)
        If _eventLock <> 0 Then Return

        ' The arguments must really be MediaChapterEventArgs_VC, because the implicit narrowing
        ' conversion throws InvalidCastException otherwise.
        Dim _e As MediaChapterEventArgs_VC = e
        ' The matching virtual chapter is renamed before listeners hear of the change, so they see
        ' the updated name.
        RenameVirtualChapters(_e)

        For Each l As IMediaEditListener In _listeners
            l.HandleChapterChanged(e)
        Next
    End Sub


    Private Sub OnChapterChanged(ByVal sender As Object, ByVal e As MediaChapterEventArgs)
        If _eventLock <> 0 Then Return

        ' Enabling or disabling a chapter changes the numbering of the chapters after it, so the
        ' names are rebuilt before listeners are told.
        HandleChapterChanged(e)

        For Each l As IMediaEditListener In _listeners
            l.HandleChapterChanged(e)
        Next
    End Sub

    Private Sub HandleChapterChanged(ByVal e As MediaChapterEventArgs)
        Select Case e.PropertyName
            Case "Enabled"
                RenameChapters()
        End Select
    End Sub

    Private Sub OnChapterAdded(ByVal sender As Object, ByVal e As MediaChapterEventArgs)
        If _eventLock <> 0 Then Return

        For Each l As IMediaEditListener In _listeners
            l.HandleChapterAdded(e)
        Next
    End Sub

    Private Sub OnChapterRemoved(ByVal sender As Object, ByVal e As MediaChapterEventArgs)
        ' This runs before the lock check, so the selection drops a removed chapter even while
        ' Load or AutoSliceChapter has events suspended.
        Selection.RemoveSelection(e.Chapter)

        If _eventLock <> 0 Then Return



        For Each l As IMediaEditListener In _listeners
            l.HandleChapterRemoved(e)
        Next
    End Sub


    Private Sub OnMediaInfoChanged(ByVal sender As Object, ByVal e As MediaInfoEventArgs)
        If _eventLock <> 0 Then Return

        For Each l As IMediaEditListener In _listeners
            l.HandleMediaInfoChanged(e)
        Next
    End Sub

    Private Sub OnMediaInfoLoaded(ByVal sender As Object, ByVal e As MediaInfoEventArgs)
        If _eventLock <> 0 Then Return

        For Each l As IMediaEditListener In _listeners
            l.HandleMediaInfoLoaded(e)
        Next
    End Sub

    Private Sub OnSelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
        If _eventLock <> 0 Then Return

        For Each l As IMediaEditListener In _listeners
            l.HandleSelectionChanged(e)
        Next
    End Sub

    Private Sub SuspendEvents()
        _eventLock += 1
    End Sub

    Private Sub ResumeEvents()
        ' Extra resumes at zero are ignored, so the counter never goes negative.
        If _eventLock > 0 Then _eventLock -= 1
    End Sub

#End Region

#Region "Layout Suspensions"
    Public Sub AddListener(ByVal listener As IMediaEditListener)
        If listener Is Nothing Then Throw New ArgumentNullException("listener")

        ' The listener gets a back-reference to this controller as it is added, and RemoveListener
        ' clears that reference again.
        listener.Controller = Me
        _listeners.Add(listener)
        ' If media is already loaded, a late listener is updated at once. Before Load, it waits
        ' for the Refresh at the end of Load.
        If Not _media Is Nothing Then
            listener.SuspendLayout()
            listener.Refresh()
            listener.ResumeLayout()
        End If
    End Sub

    Public Sub RemoveListener(ByVal listener As IMediaEditListener)
        If listener Is Nothing Then Throw New ArgumentNullException("listener")

        listener.Controller = Nothing
        ' ArrayList.Remove drops only the first occurrence and does nothing if the listener is
        ' absent.
        _listeners.Remove(listener)
    End Sub

    Public Sub SuspendLayout()
        ' Nested calls only raise the count, so each call must be paired with a ResumeLayout.
        If _suspendLayoutCount = 0 Then
            For Each l As IMediaEditListener In _listeners
                l.SuspendLayout()
            Next
        End If
        _suspendLayoutCount += 1
    End Sub

    Public Sub ResumeLayout()
        If _suspendLayoutCount > 0 Then
            _suspendLayoutCount -= 1
            If (_suspendLayoutCount = 0) Then
                For Each l As IMediaEditListener In _listeners
                    l.ResumeLayout()
                Next
            End If
        End If
    End Sub

    Public Sub Refresh()
        For Each l As IMediaEditListener In _listeners
            l.Refresh()
        Next
    End Sub

#End Region

#Region "Properties"
    Public ReadOnly Property Selection() As SelectionService
        Get
            Return _selection
        End Get
    End Property

    Public ReadOnly Property Media() As MediaInfo
        Get
            Return _media
        End Get
    End Property

    Public Property AddDefaultChapter() As Boolean
        Get
            Return _addDefaultChapter
        End Get
        Set(ByVal Value As Boolean)
            If Not Object.Equals(_addDefaultChapter, Value) Then
                _addDefaultChapter = Value
            End If
        End Set
    End Property

    Public ReadOnly Property Subtitles() As ElvaRia.Components.MediaEditor.Srt.SrtDocument
        Get
            Return _subtitles
        End Get
    End Property

    Public Sub Load(ByVal mediaInfo As MediaInfo)
        If mediaInfo Is Nothing Then Throw New ArgumentNullException("mediaInfo")

        ' Events stay suspended while the old handlers are detached and the chapters are built, so
        ' the default chapter's Add and any renaming reach no listener. Listeners catch up
        ' afterwards through OnMediaInfoLoaded and Refresh.
        SuspendEvents()
        Try
            ' Detaching from the previous media keeps its later events away from this controller.
            If Not _media Is Nothing Then
                RemoveHandler _media.Changed, AddressOf OnMediaInfoChanged
                RemoveHandler _media.Chapters.ChapterAdded, AddressOf OnChapterAdded
                RemoveHandler _media.Chapters.ChapterChanged, AddressOf OnChapterChanged
                RemoveHandler _media.Chapters.ChapterRemoved, AddressOf OnChapterRemoved
                RemoveHandler _media.Chapters.VirtualChapterRenamed, AddressOf OnVirtualChapterRenamed
            End If
            _media = mediaInfo


            ' Subtitles
            _subtitles.Segments.Clear()
            ' Subtitles must load before the default chapter is built, because HasSubtitles below
            ' reads them. If the file is missing or fails to load, the document stays empty and
            ' Load carries on.
            If Not String.IsNullOrEmpty(Me.Media.SubtitleFileName) AndAlso File.Exists(Me.Media.SubtitleFileName) Then
                Try
                    _subtitles.Load(Me.Media.SubtitleFileName)
                Catch
                End Try
            End If


            ' The default chapter spans the whole media, from Media.StartTime to Media.EndTime, at
            ' index 0.
            If AddDefaultChapter And (Me.Media.Chapters.Count = 0) Then
                ' If the chapters are not load from file or other source we should create init chapters

                Dim chapter As New MediaChapter
                chapter.Name = "Chapter 1"
                chapter.StartTime = Me.Media.StartTime
                chapter.EndTime = Me.Media.EndTime
                chapter.HasSubtitles = HasSubtitles(chapter)
                chapter.IsAudioOnly = _media.IsAudioOly
                chapter.Index = 0

                Me.Media.Chapters.Add(chapter)
            Else
                ' if Chapters are load from JES file,then rename the all chapters.
                RenameChapters()
            End If


            ' The handlers are attached only after the chapters are built.
            AddHandler _media.Changed, AddressOf OnMediaInfoChanged
            AddHandler _media.Chapters.ChapterAdded, AddressOf OnChapterAdded
            AddHandler _media.Chapters.ChapterChanged, AddressOf OnChapterChanged
            AddHandler _media.Chapters.ChapterRemoved, AddressOf OnChapterRemoved
            AddHandler _media.Chapters.VirtualChapterRenamed, AddressOf OnVirtualChapterRenamed

        Finally
            ResumeEvents()
        End Try
        ' This is raised after ResumeEvents, so the lock check in OnMediaInfoLoaded lets it
        ' through.
        OnMediaInfoLoaded(Me, New MediaInfoEventArgs(mediaInfo, ""))
        Refresh()
    End Sub

    Private Function HasSubtitles(ByVal chapter As MediaChapter) As Boolean
        Return Me.Subtitles.HasSubtitle(chapter.StartTime, chapter.EndTime)
    End Function

    Private Function HasSubtitles(ByVal chapters() As MediaChapter) As Boolean()
        ' Produces one flag per chapter, in input order. An empty array gives an empty result.
        Dim result As Boolean() = DirectCast(Array.CreateInstance(GetType(Boolean), chapters.Length), Boolean())
        For i As Integer = 0 To chapters.Length - 1
            result(i) = HasSubtitles(chapters(i))
        Next
        Return result
    End Function
#End Region

#Region "Chapter Operations"
    ''' <summary>
    ''' Gives the first virtual chapter that carries the old virtual chapter name
    ''' the virtual chapter name of the renamed chapter.
    ''' </summary>
    ''' <param name="e">The renamed chapter and its old virtual chapter name</param>
    Private Sub RenameVirtualChapters(ByVal e As MediaChapterEventArgs_VC)

        ' Only the first matching virtual chapter changes, and later chapters with the same old
        ' name keep it.
        For Each c As MediaChapter In Me.Media.Chapters
            If c.IsVirtualChapter AndAlso c.VirtualChapter.Equals(e.OldVirtualChapterName) Then
                c.VirtualChapter = e.Chapter.VirtualChapter
                Return
            End If
        Next

    End Sub

    ''' <summary>
    ''' Numbers enabled chapters "Chapter 1", "Chapter 2" and so on in collection order, and names
    ''' every disabled chapter "-----". A custom-named chapter keeps its name unless it is virtual,
    ''' but it still takes a number. For example, enabled, enabled with a custom name, enabled gives
    ''' Chapter 1, the custom name, Chapter 3.
    ''' </summary>
    Private Sub RenameChapters()
        Dim enabledCount As Integer = 0, disabledCount As Integer = 0
        For Each ch As MediaChapter In Me.Media.Chapters
            If ch.Enabled Then
                enabledCount += 1
                If Not ch.CustomNamed OrElse ch.IsVirtualChapter Then
                    ch.Name = CreateChapterName(enabledCount, True)
                End If
            Else
                disabledCount += 1
                If Not ch.CustomNamed OrElse ch.IsVirtualChapter Then
                    ch.Name = CreateChapterName(disabledCount, False)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Calls nest, and each call must be paired with ResumeEvalSubtitles.
    ''' </summary>
    Public Sub SuspendEvalSubtitles()
        _evalSubtitlesCount += 1
    End Sub

    Public Sub ResumeEvalSubtitles()
        If _evalSubtitlesCount > 0 Then
            _evalSubtitlesCount -= 1
            If _evalSubtitlesCount = 0 Then
                ' Every chapter is rechecked, so chapters sliced while checks were suspended get
                ' correct flags.
                For Each ch As MediaChapter In Me.Media.Chapters
                    ch.HasSubtitles = HasSubtitles(ch)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Splits the chapter at index in two at point. For example, a chapter from 0:00 to 1:00 sliced
    ''' at 0:20 becomes 0:00-0:20, with a new chapter for 0:20-1:00 inserted right after it that
    ''' copies Enabled and IsAudioOnly. A point equal to or outside the start or end throws.
    ''' </summary>
    Public Sub SliceChapter(ByVal index As Integer, ByVal point As TimeSpan)
        SuspendLayout()
        Try
            Dim active As MediaChapter = Me.Media.Chapters(index)
            If point.CompareTo(active.StartTime) <= 0 Or point.CompareTo(active.EndTime) >= 0 Then
                Throw New ArgumentOutOfRangeException("point", point, "Slice point must between target chapter's start time and end time")
            End If

            Dim new_ As New MediaChapter
            new_.StartTime = point
            new_.EndTime = active.EndTime
            new_.Enabled = active.Enabled
            new_.IsAudioOnly = active.IsAudioOnly
            new_.Index = index

            ' The original is shortened only after the new chapter has copied its end time.
            active.EndTime = point
            Me.Media.Chapters.Insert(index + 1, new_)
            ' Renaming after the insert gives the new chapter a number and moves every later
            ' number up by one.
            RenameChapters()
            If _evalSubtitlesCount = 0 Then
                active.HasSubtitles = HasSubtitles(active)
                new_.HasSubtitles = HasSubtitles(new_)
            End If
        Finally
            ResumeLayout()
        End Try
    End Sub

    ''' <summary>
    ''' Extends the chapter at startIndex to the end of the chapter at endIndex and removes the
    ''' chapters between, without checking that their times meet. For example, chapters 0-10, 10-20
    ''' and 20-30 merged with (0, 2) give one chapter 0-30. The merged chapter has subtitles if any
    ''' of the removed ones had them.
    ''' </summary>
    Public Sub MergeChapters(ByVal startIndex As Integer, ByVal endIndex As Integer)
        If endIndex <= startIndex Then
            Throw New ArgumentException("endIndex must great than startIndex")
        End If

        SuspendLayout()
        Try
            Dim first As MediaChapter = Me.Media.Chapters(startIndex)
            ' The end time is read before any removal, while endIndex still points at the last
            ' chapter of the range.
            first.EndTime = Me.Media.Chapters(endIndex).EndTime
            Dim hasSubtitles As Boolean = first.HasSubtitles
            ' Each removal shifts the next chapter into startIndex + 1, so the loop removes that
            ' same position endIndex - startIndex times.
            For i As Integer = 0 To endIndex - startIndex - 1
                hasSubtitles = hasSubtitles Or Me.Media.Chapters(startIndex + 1).HasSubtitles
                Me.Media.Chapters.RemoveAt(startIndex + 1)
            Next
            first.HasSubtitles = hasSubtitles
            RenameChapters()
        Finally
            ResumeLayout()
        End Try
    End Sub

    Private Function FindMissingNumbers(ByVal sourceArr As Int32()) As Int32()
        Dim nDiff As Int32 = sourceArr(0)
        Dim newArray As New List(Of Integer)

        Dim i As Integer
        For i = 0 To sourceArr.Length - 1
            Dim zz As Integer = nDiff

            ' fill the gap with consecutive numbers
            For k As Integer = i + zz To (sourceArr(i) - 1)
                newArray.Add(k)
                nDiff = sourceArr(i) - i
            Next
        Next

        Return newArray.ToArray
    End Function

    ''' <summary>
    ''' The indexes list must already hold at least chapters.Length entries, because entries are
    ''' assigned rather than added; CanMergeSelectedChapters fills it first. The entries are
    ''' replaced with collection positions and sorted, and the result is True only when the
    ''' positions are consecutive. For example, 2, 3, 4 passes but 2, 4 fails.
    ''' </summary>
    Protected Function CanMergeChapters(ByVal chapters As MediaChapter(), ByRef indexes As List(Of Integer)) As Boolean
        If chapters.Length < 2 Then Return False

        For i As Integer = 0 To chapters.Length - 1
            indexes(i) = Me.Media.Chapters.IndexOf(chapters(i))
        Next

        indexes.Sort()


        For i As Integer = 1 To indexes.Count - 1
            ' Duplicate positions also fail. For example, with 3, 3 the second entry should be 1 +
            ' 3 = 4.
            If i + indexes(0) <> indexes(i) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' With disableUnselected, unselected chapters between the first and last selected positions
    ''' are disabled; a plain check changes nothing. If every chapter is selected, it returns True
    ''' before the virtual check and changes nothing. If any selected chapter is virtual, it returns
    ''' False.
    ''' </summary>
    Protected Function CanMergeChaptersNonContinuous(ByVal chapters As MediaChapter(), ByRef indexes As List(Of Integer), ByVal disableUnselected As Boolean) As Boolean
        Dim firstContigIndex As Integer = -1
        Dim lastContigIndex As Integer = -1

        ' As in CanMergeChapters, indexes must already hold one entry per chapter before positions
        ' are written into it.
        If chapters.Length < 2 Then Return False

        For i As Integer = 0 To chapters.Length - 1
            indexes(i) = Me.Media.Chapters.IndexOf(chapters(i))
        Next

        indexes.Sort()
        ' Are they all selected?
        If chapters.Count = Me.Media.Chapters.Count Then Return True
        For Each chaper As MediaChapter In chapters
            If chaper.IsVirtualChapter = True Then Return False
        Next

        If Not IsNothing(indexes) AndAlso indexes.Count > 0 Then
            firstContigIndex = indexes.Item(0)
            lastContigIndex = indexes.Item(indexes.Count - 1)
        End If

        ' Walks every position from the lowest selected to the highest. For example, with chapters
        ' 1 and 4 selected and disableUnselected set, chapters 2 and 3 are disabled.
        For i As Integer = firstContigIndex To lastContigIndex
            Dim mediaChapterContains = chapters.Contains(Me.Media.Chapters.Item(i))
            If disableUnselected AndAlso mediaChapterContains = False Then Me.Media.Chapters.Item(i).Enabled = False
        Next
        Return True
    End Function

    Public Function CanMergeSelectedChapters() As Boolean
        ' Passing Nothing discards the continuity result. Because disableUnselected keeps its
        ' False default, this overload never changes any chapter.
        Return CanMergeSelectedChapters(New List(Of Integer), Nothing)
    End Function

    ''' <summary>
    ''' Any selected object that is not a MediaChapter makes this return False. continuousChapters
    ''' compares each start with the previous end in selection order and does not affect the result.
    ''' selectedIndexes first receives each chapter's Index, which the merge checks then overwrite
    ''' with sorted collection positions.
    ''' </summary>
    Public Function CanMergeSelectedChapters(ByRef selectedIndexes As List(Of Integer), ByRef continuousChapters As Boolean, Optional ByVal disableUnselected As Boolean = False) As Boolean
        continuousChapters = True
        Dim startTime As New TimeSpan(-1), endTime As New TimeSpan(-1)

        Dim chapterList As New ArrayList(Me.Media.Chapters.Count)
        For Each o As Object In Selection.GetSelectedComponents
            If TypeOf (o) Is MediaChapter Then
                chapterList.Add(o)

                Dim _chapter As MediaChapter = o
                selectedIndexes.Add(_chapter.Index)

                ' After a gap is found, startTime and endTime stop advancing, so later chapters
                ' are compared with the end of the last chapter before the gap.
                If startTime.Ticks <> -1 And _chapter.StartTime <> endTime Then
                    continuousChapters = False
                Else
                    startTime = _chapter.StartTime
                    endTime = _chapter.EndTime
                End If
            Else
                Return False
            End If
        Next

        ' An empty selection gives a zero-length array, which both merge checks reject.
        Dim chapters(chapterList.Count - 1) As MediaChapter
        chapterList.CopyTo(chapters)

        If MergingNonContinuousChapters Then
            Return CanMergeChaptersNonContinuous(chapters, selectedIndexes, disableUnselected)
        Else
            Return CanMergeChapters(chapters, selectedIndexes)
        End If

    End Function


    ''' <summary>
    ''' Compares each selected chapter's start with the previous one's end, in selection order.
    ''' Non-chapter items are ignored, and a start tick of -1 means no chapter has been seen yet.
    ''' </summary>
    Public Function AreChaptersContinuous() As Boolean
        Dim endTime As New TimeSpan(-1)
        Dim startTime As New TimeSpan(-1)
        For Each o As Object In Selection.GetSelectedComponents
            If TypeOf (o) Is MediaChapter Then
                Dim _chapter As MediaChapter = DirectCast(o, MediaChapter)
                If startTime.Ticks <> -1 AndAlso _chapter.StartTime <> endTime Then
                    Return False
                Else
                    startTime = _chapter.StartTime
                    endTime = _chapter.EndTime
                End If
            End If
        Next
        Return True
    End Function


    ''' <summary>
    ''' In non-continuous mode the check disables unselected chapters inside the span, and the merge
    ''' then covers the whole range from the lowest position to the highest, including those
    ''' disabled chapters.
    ''' </summary>
    Public Sub MergeSelectedChapters()
        Dim indexes As New List(Of Integer)
        Dim continuousChapters As Boolean
        If Me.CanMergeSelectedChapters(indexes, continuousChapters, True) Then
            Me.MergeChapters(indexes(0), indexes(indexes.Count - 1))
        End If
    End Sub

    ''' <summary>
    ''' Replaces all chapters with consecutive chapters of the given length, clipping the last one.
    ''' For example, 0-25 min with length 10 gives 0-10, 10-20, 20-25. A zero or negative length
    ''' throws ArgumentOutOfRangeException. If start is not before end, no chapters are made.
    ''' </summary>
    Public Sub AutoSliceChapter(ByVal length As TimeSpan)
        If length.CompareTo(TimeSpan.Zero) <= 0 Then
            Throw New ArgumentOutOfRangeException("length", length, "Slice length must be greater than zero")
        End If
        SuspendEvents()
        Try
            ' Events are suspended, so the Clear and each Add reach no listener, and the single
            ' Refresh after ResumeEvents updates them all.
            Me.Media.Chapters.Clear()
            Dim offset As TimeSpan = Me.Media.StartTime
            Dim index As Integer = 0
            While offset.CompareTo(Me.Media.EndTime) < 0
                index += 1
                Dim new_ As New MediaChapter
                ' Numbering starts at 1 because index is raised before use.
                new_.Name = Me.CreateChapterName(index, True)
                new_.Enabled = True
                new_.IsAudioOnly = _media.IsAudioOly
                new_.StartTime = offset
                offset = offset.Add(length)
                If (offset.CompareTo(Me.Media.EndTime) <= 0) Then
                    new_.EndTime = offset
                Else
                    new_.EndTime = Me.Media.EndTime
                End If
                ' The flag is computed even while subtitle checks are suspended.
                new_.HasSubtitles = HasSubtitles(new_)
                Me.Media.Chapters.Add(new_)
            End While
        Finally
            ResumeEvents()
        End Try
        Refresh()
    End Sub

    ''' <summary>
    ''' The index is ignored for disabled chapters, which all get the same placeholder.
    ''' </summary>
    Private Function CreateChapterName(ByVal index As Integer, ByVal selected As Boolean) As String
        If selected Then
            Return "Chapter " & index.ToString
        Else
            Return "-----"
        End If
    End Function

    ''' <summary>
    ''' Both ends are inclusive, so a boundary shared by two chapters returns the earlier one. For
    ''' example, with chapters 0-10 and 10-20, time 10 gives 0. Returns -1 when no chapter covers
    ''' the time.
    ''' </summary>
    Public Function GetChapterAtTime(ByVal time As TimeSpan) As Integer
        For i As Integer = 0 To Me.Media.Chapters.Count - 1
            Dim c As MediaChapter = Me.Media.Chapters(i)
            If c.StartTime.CompareTo(time) <= 0 AndAlso time.CompareTo(c.EndTime) <= 0 Then
                Return i
            End If
        Next
        Return -1
    End Function

    Public Function IsNoncontinuousChaptersLockedDownToMerge() As Boolean
        ' With no media loaded, or no chapters, the result is False. Otherwise any virtual chapter
        ' makes it True.
        If IsNothing(Me.Media) Then Return False

        For Each [each] As MediaChapter In Me.Media.Chapters
            If [each].IsVirtualChapter() Then
                Return True
            End If
        Next

        Return False
    End Function

#End Region

End Class
