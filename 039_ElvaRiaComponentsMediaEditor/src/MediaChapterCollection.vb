' Wraps an ArrayList of chapters and subscribes to each added chapter's Changed and
' VirtualChapterRenamed events. It re-raises those events with the collection as sender, so
' listeners only need to watch one object. Add and Insert reject Nothing, attach handlers and then
' raise ChapterAdded. Each removal path detaches the handlers before raising ChapterRemoved.
' Duplicate entries are not prevented.
Imports System.Collections

''' <summary>
''' A collection that stores <see cref="MediaChapter" /> instances.
''' </summary>
Public Class MediaChapterCollection
    Implements System.Collections.ICollection


#Region " Events "

    Public Event ChapterChanged As MediaChapterEventHandler
    Public Event ChapterAdded As MediaChapterEventHandler
    Public Event ChapterRemoved As MediaChapterEventHandler
    Public Event VirtualChapterRenamed As MediaChapterEventHandler

#End Region


#Region " Fields "

    ''' <summary>
    ''' The list is untyped; Item casts entries back to MediaChapter.
    ''' </summary>
    Private _list As New ArrayList

#End Region


#Region " Private Methods "

    Private Sub AssertNotNull(ByVal obj As Object, ByVal name As String)
        If obj Is Nothing Then
            Throw New ArgumentNullException(name)
        End If
    End Sub

    Private Sub OnChapterChanged(ByVal sender As Object, ByVal e As MediaChapterEventArgs)
        RaiseEvent ChapterChanged(Me, e)
    End Sub

    Private Sub OnVirtualChapterRenamed(ByVal sender As Object, ByVal e As MediaChapterEventArgs)
        RaiseEvent VirtualChapterRenamed(Me, e)
    End Sub

    Private Sub OnChapterAdded(ByVal value As MediaChapter)
        ' Added and removed notifications carry a property name of Nothing, unlike property-change
        ' notifications.
        RaiseEvent ChapterAdded(Me, New MediaChapterEventArgs(value, Nothing))
    End Sub

    Private Sub OnChapterRemoved(ByVal value As MediaChapter)
        RaiseEvent ChapterRemoved(Me, New MediaChapterEventArgs(value, Nothing))
    End Sub

    Private Sub AddEventHandler(ByVal value As MediaChapter)
        If Not (value Is Nothing) Then
            ' A chapter added twice is subscribed twice, so each of its changes is re-raised
            ' twice; each Remove detaches one pair of handlers.
            AddHandler value.Changed, AddressOf OnChapterChanged
            AddHandler value.VirtualChapterRenamed, AddressOf OnVirtualChapterRenamed
        End If
    End Sub

    Private Sub RemoveEventHandler(ByVal value As MediaChapter)
        If Not (value Is Nothing) Then
            RemoveHandler value.Changed, AddressOf OnChapterChanged
            RemoveHandler value.VirtualChapterRenamed, AddressOf OnVirtualChapterRenamed
        End If
    End Sub

#End Region


#Region " Public Methods "

    Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) _
        Implements ICollection.CopyTo

        _list.CopyTo(array, index)
    End Sub

    Public ReadOnly Property Count() As Integer _
        Implements ICollection.Count
        Get
            Return _list.Count
        End Get
    End Property

    Public ReadOnly Property IsSynchronized() As Boolean Implements ICollection.IsSynchronized
        Get
            Return _list.IsSynchronized
        End Get
    End Property

    Public ReadOnly Property SyncRoot() As Object Implements ICollection.SyncRoot
        Get
            Return _list.SyncRoot
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements ICollection.GetEnumerator
        Return _list.GetEnumerator
    End Function

    Public Function Add(ByVal value As MediaChapter) As Integer
        AssertNotNull(value, "value")

        Dim index As Integer = _list.Add(value)

        AddEventHandler(value)
        OnChapterAdded(value)

        Return index
    End Function

    Public Sub Clear()
        If Count > 0 Then
            ' The list is copied and then cleared, so ChapterRemoved listeners already see an
            ' empty collection, and changes they make do not disturb the loop over the copy.
            Dim list As ArrayList = New ArrayList(_list)

            _list.Clear()

            For Each item As MediaChapter In list
                RemoveEventHandler(item)
                OnChapterRemoved(item)
            Next
        End If
    End Sub

    Public Function Contains(ByVal value As MediaChapter) As Boolean
        Return _list.Contains(value)
    End Function

    Public Function IndexOf(ByVal value As MediaChapter) As Integer
        Return _list.IndexOf(value)
    End Function

    Public Sub Insert(ByVal index As Integer, ByVal value As MediaChapter)
        AssertNotNull(value, "value")

        _list.Insert(index, value)

        AddEventHandler(value)
        OnChapterAdded(value)
    End Sub

    Default Public ReadOnly Property Item(ByVal index As Integer) As MediaChapter
        Get
            Return CType(_list(index), MediaChapter)
        End Get
    End Property

    Public Sub Remove(ByVal value As MediaChapter)
        ' Nothing, or a chapter not in the list, is ignored; only the first occurrence is removed.
        If Me.Contains(value) Then
            Call RemoveEventHandler(value)
            Call _list.Remove(value)
            Call OnChapterRemoved(value)
        End If
    End Sub

    Public Sub RemoveAt(ByVal index As Integer)
        ' An index out of range throws here, before any handler is detached.
        Dim value As MediaChapter = Me(index)

        Call RemoveEventHandler(value)
        Call _list.RemoveAt(index)
        Call OnChapterRemoved(value)
    End Sub

#End Region

End Class
