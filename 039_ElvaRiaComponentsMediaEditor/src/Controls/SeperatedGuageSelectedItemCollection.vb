' Holds the selected subset of a SeperatedGuageItemCollection, accepting only items that are in it
' and dropping any that leave it. It listens to the item collection's Changed event and, after
' every change, removes selections whose item is gone. Its own Changed can be held back with
' nested SuspendOnChange and ResumeOnChange calls, which fold any number of changes into one event
' when the outermost suspension ends.
Imports System.ComponentModel

Namespace Controls

    Public Class SeperatedGuageSelectedItemCollection
        Implements IList

        Public Delegate Sub ChangedEventHandler(ByVal sender As Object, ByVal e As EventArgs)

        Private _list As New ArrayList()
        ''' <summary>
        ''' The owning item collection; selections are checked against it on add and insert, and
        ''' pruned against it when it changes.
        ''' </summary>
        Private _items As SeperatedGuageItemCollection

        Friend Sub New(ByVal items As SeperatedGuageItemCollection)
            _items = items
            AddHandler _items.Changed, AddressOf ItemsChanged
        End Sub

        Public Event Changed As ChangedEventHandler

        ''' <summary>
        ''' Nesting depth of SuspendOnChange calls; while it is above zero, changes only set
        ''' _changed.
        ''' </summary>
        Private _suspendOnChangeCount As Integer = 0
        Private _changed As Boolean = False

        Private Sub OnChanged()
            If _suspendOnChangeCount > 0 Then
                _changed = True
            Else
                RaiseEvent Changed(Me, EventArgs.Empty)
            End If
        End Sub

        Friend Sub SuspendOnChange()
            _suspendOnChangeCount += 1
        End Sub

        ''' <summary>
        ''' Extra resumes at depth zero are ignored. For example, suspending twice, adding two items
        ''' and resuming twice raises no event on the first resume (depth 1) and exactly one on the
        ''' second (depth 0 with _changed set).
        ''' </summary>
        Friend Sub ResumeOnChange()
            If _suspendOnChangeCount > 0 Then
                _suspendOnChangeCount -= 1
                If _suspendOnChangeCount = 0 And _changed Then
                    ' The depth is already zero here, so this raises the event at once; _changed
                    ' is reset afterward.
                    OnChanged()
                    _changed = False
                End If
            End If
        End Sub

        ''' <summary>
        ''' Candidates are gathered first and removed afterward, because removing from _list while
        ''' enumerating it would break the For Each. Changed is raised once, and only if something
        ''' was removed.
        ''' </summary>
        Private Sub ItemsChanged(ByVal sender As Object, ByVal e As EventArgs)

            ' Proactivly remove any items

            ' Find any item that has been remoed from Items
            Dim toRemove As New ArrayList(Count)
            For Each i As SeperatedGuageItem In _list
                If _items.IndexOf(i) < 0 Then
                    toRemove.Add(i)
                End If
            Next i

            If toRemove.Count > 0 Then
                For Each obj As Object In toRemove
                    _list.Remove(obj)
                Next
                OnChanged()
            End If

        End Sub

        Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
            _list.CopyTo(array, index)
        End Sub

        Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
            Get
                Return _list.Count
            End Get
        End Property

        Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
            Get
                Return _list.IsSynchronized
            End Get
        End Property

        Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
            Get
                Return _list.SyncRoot
            End Get
        End Property

        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return _list.GetEnumerator()
        End Function

        Private Sub ItemChanged(ByVal sender As Object, ByVal e As EventArgs)
            OnChanged()
        End Sub

        ''' <summary>
        ''' Selecting an item that is already selected leaves the list alone and returns its
        ''' existing index. An item not in Items throws ArgumentException, and so does Nothing,
        ''' since Items never holds Nothing.
        ''' </summary>
        Public Function Add(ByVal value As SeperatedGuageItem) As Integer
            If _items.IndexOf(value) >= 0 Then
                If Not Contains(value) Then
                    _list.Add(value)
                    OnChanged()
                End If
                Return IndexOf(value)
            Else
                Throw New ArgumentException("Value must be in Items", "value")
            End If
        End Function


        Private Function IList_Add(ByVal value As Object) As Integer Implements System.Collections.IList.Add
            Return Add(value)
        End Function

        Public Sub Clear() Implements System.Collections.IList.Clear
            If _list.Count > 0 Then
                _list.Clear()
                OnChanged()
            End If
        End Sub

        Public Function Contains(ByVal value As SeperatedGuageItem) As Boolean
            Return _list.Contains(value)
        End Function

        Private Function IList_Contains(ByVal value As Object) As Boolean Implements System.Collections.IList.Contains
            Return Contains(value)
        End Function

        Public Function IndexOf(ByVal value As SeperatedGuageItem) As Integer
            Return _list.IndexOf(value)
        End Function

        Private Function IList_IndexOf(ByVal value As Object) As Integer Implements System.Collections.IList.IndexOf
            Return IndexOf(value)
        End Function

        ''' <summary>
        ''' Same rules as Add, but a duplicate is ignored silently without reporting its position.
        ''' </summary>
        Public Sub Insert(ByVal index As Integer, ByVal value As SeperatedGuageItem)
            If _items.IndexOf(value) >= 0 Then
                If Not Contains(value) Then
                    _list.Insert(index, value)
                    OnChanged()
                End If
            Else
                Throw New ArgumentException("Value must be in Items", "value")
            End If
        End Sub

        Private Sub IList_Insert(ByVal index As Integer, ByVal value As Object) Implements System.Collections.IList.Insert
            Insert(index, value)
        End Sub

        Public ReadOnly Property IsFixedSize() As Boolean Implements System.Collections.IList.IsFixedSize
            Get
                Return _list.IsFixedSize
            End Get
        End Property

        Public ReadOnly Property IsReadOnly() As Boolean Implements System.Collections.IList.IsReadOnly
            Get
                Return _list.IsReadOnly
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As SeperatedGuageItem
            Get
                Return _list(index)
            End Get
        End Property

        Private Property IList_Item(ByVal index As Integer) As Object Implements System.Collections.IList.Item
            Get
                Return Item(index)
            End Get
            Set(ByVal Value As Object)
            End Set
        End Property

        ''' <summary>
        ''' Raises Changed only when the item was actually selected.
        ''' </summary>
        Public Sub Remove(ByVal value As SeperatedGuageItem)
            If Contains(value) Then
                _list.Remove(value)
                OnChanged()
            End If
        End Sub

        Private Sub IList_Remove(ByVal value As Object) Implements System.Collections.IList.Remove
            Remove(value)
        End Sub

        ''' <summary>
        ''' An out-of-range index throws from ArrayList.RemoveAt before any event is raised.
        ''' </summary>
        Public Sub RemoveAt(ByVal index As Integer) Implements System.Collections.IList.RemoveAt
            _list.RemoveAt(index)
            OnChanged()
        End Sub


    End Class

End Namespace
