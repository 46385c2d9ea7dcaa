' Keeps the gauge's segments in an ArrayList and raises a single Changed event for any change to
' the list or to any item in it. It subscribes to each item's Changed when the item enters the
' list and unsubscribes when the item leaves, so removed items stop forwarding events. The typed
' public members do the work, while the private IList members only convert their arguments and
' delegate to them.
Imports System.ComponentModel.Design
Imports System.ComponentModel

Namespace Controls

    Public Class SeperatedGuageItemCollection
        Implements IList

        ''' <summary>
        ''' The index order here is the left-to-right segment order that the gauge's
        ''' GetItemRectangle uses.
        ''' </summary>
        Private _list As New ArrayList()

        Private Sub AssertNotNull(ByVal obj As Object, ByVal name As String)
            If obj Is Nothing Then Throw New ArgumentNullException(name)
        End Sub

        ''' <summary>
        ''' Raised after every add, insert, replacement, removal and nonempty clear, and whenever a
        ''' contained item raises its own Changed.
        ''' </summary>
        Public Event Changed As EventHandler

        Private Sub OnChanged()
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub

        Private Sub ItemChanged(ByVal sender As Object, ByVal e As EventArgs)
            OnChanged()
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

        Public Function Add(ByVal value As SeperatedGuageItem) As Integer
            AssertNotNull(value, "value")
            ' Assigning to the function name sets the return value, which is the index
            ' ArrayList.Add reports.
            Add = _list.Add(value)
            AddHandler value.Changed, AddressOf ItemChanged
            OnChanged()
        End Function

        ''' <summary>
        ''' The Object is converted to SeperatedGuageItem when passed to the typed Add, so a value
        ''' of another type fails at that conversion.
        ''' </summary>
        Private Function IList_Add(ByVal value As Object) As Integer Implements System.Collections.IList.Add
            Return Add(value)
        End Function

        ''' <summary>
        ''' An empty list raises no event; otherwise every item is detached before the list is
        ''' cleared, so none can keep raising Changed through this collection.
        ''' </summary>
        Public Sub Clear() Implements System.Collections.IList.Clear
            If Count > 0 Then
                For Each i As SeperatedGuageItem In _list
                    RemoveHandler i.Changed, AddressOf ItemChanged
                Next
                _list.Clear()
                OnChanged()
            End If
        End Sub

        Public Function Contains(ByVal value As SeperatedGuageItem) As Boolean
            Return _list.Contains(value)
        End Function

        Private Function Ilist_Contains(ByVal value As Object) As Boolean Implements System.Collections.IList.Contains
            Return Contains(value)
        End Function

        Public Function IndexOf(ByVal value As SeperatedGuageItem) As Integer
            Return _list.IndexOf(value)
        End Function

        Private Function IList_IndexOf(ByVal value As Object) As Integer Implements System.Collections.IList.IndexOf
            Return IndexOf(value)
        End Function

        Public Sub Insert(ByVal index As Integer, ByVal value As SeperatedGuageItem)
            AssertNotNull(value, "value")
            _list.Insert(index, value)
            AddHandler value.Changed, AddressOf ItemChanged
            OnChanged()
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

        Default Public Property Item(ByVal index As Integer) As SeperatedGuageItem
            Get
                Return _list(index)
            End Get
            Set(ByVal value As SeperatedGuageItem)
                AssertNotNull(value, "value")
                ' Assigning the item already at that index does nothing; otherwise the old item's
                ' handler is removed before it is replaced.
                If Not Equals(value, _list(index)) Then
                    RemoveHandler Item(index).Changed, AddressOf ItemChanged
                    _list(index) = value
                    AddHandler value.Changed, AddressOf ItemChanged
                    OnChanged()
                End If
            End Set
        End Property

        Private Property IList_Item(ByVal index As Integer) As Object Implements System.Collections.IList.Item
            Get
                Return Item(index)
            End Get
            Set(ByVal value As Object)
                Item(index) = value
            End Set
        End Property

        ''' <summary>
        ''' Changed is raised whether or not the value was in the list, because ArrayList.Remove
        ''' ignores values that are absent.
        ''' </summary>
        Public Sub Remove(ByVal value As SeperatedGuageItem)
            RemoveHandler value.Changed, AddressOf ItemChanged
            _list.Remove(value)
            OnChanged()
        End Sub

        Private Sub IList_Remove(ByVal value As Object) Implements System.Collections.IList.Remove
            Remove(value)
        End Sub

        Public Sub RemoveAt(ByVal index As Integer) Implements System.Collections.IList.RemoveAt
            ' The handler is detached first, while Item(index) still returns the item that is
            ' leaving.
            RemoveHandler Item(index).Changed, AddressOf ItemChanged
            _list.RemoveAt(index)
            OnChanged()
        End Sub


    End Class


End Namespace
