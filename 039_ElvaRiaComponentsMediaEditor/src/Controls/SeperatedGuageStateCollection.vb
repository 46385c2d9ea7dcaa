' Stores the gauge's named states in an ArrayList and raises a single Changed event for changes to
' the list and for changes inside any contained state. Each state's Changed is subscribed when the
' state enters the list and unsubscribed when it leaves. States can be reached by position or by
' StateName; the name lookup returns Nothing instead of throwing when no state matches.
Namespace Controls

    Public Class SeperatedGuageStateCollection
        Implements IList


        ''' <summary>
        ''' Same signature as EventHandler.
        ''' </summary>
        Public Delegate Sub ChangedEventHandler(ByVal sender As Object, ByVal e As EventArgs)

        Private _list As New ArrayList()
        ''' <summary>
        ''' Raised after every add, insert, replacement, removal and nonempty clear, and whenever a
        ''' contained state raises its own Changed; the gauge rebuilds all its state bitmaps in
        ''' response.
        ''' </summary>
        Public Event Changed As ChangedEventHandler

        Private Sub OnChanged()
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub

        Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
            _list.CopyTo(array, index)
        End Sub

        Private Sub AssertNotNull(ByVal obj As Object, ByVal name As String)
            If obj Is Nothing Then Throw New ArgumentNullException(name)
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
        ''' Returns the index that ArrayList.Add assigned, which is the position at the end of the
        ''' list.
        ''' </summary>
        Public Function Add(ByVal value As SeperatedGuageState) As Integer
            AssertNotNull(value, "value")
            Dim index As Integer = _list.Add(value)
            AddHandler value.Changed, AddressOf ItemChanged
            OnChanged()
            Return index
        End Function

        Private Function IList_Add(ByVal value As Object) As Integer Implements System.Collections.IList.Add
            Return Add(value)
        End Function

        Public Sub Clear() Implements System.Collections.IList.Clear
            If Count > 0 Then
                ' Enumerating Me walks _list, detaching each state before the list is emptied.
                For Each i As SeperatedGuageState In Me
                    RemoveHandler i.Changed, AddressOf ItemChanged
                Next

                _list.Clear()
                OnChanged()
            End If
        End Sub

        Public Function Contains(ByVal value As SeperatedGuageState) As Boolean
            Return _list.Contains(value)
        End Function

        Private Function IList_Contains(ByVal value As Object) As Boolean Implements System.Collections.IList.Contains
            Return Contains(value)
        End Function

        Public Function IndexOf(ByVal value As SeperatedGuageState) As Integer
            Return _list.IndexOf(value)
        End Function

        Private Function IList_IndexOf(ByVal value As Object) As Integer Implements System.Collections.IList.IndexOf
            Return IndexOf(value)
        End Function

        ''' <summary>
        ''' A linear search that returns the first state whose StateName matches under
        ''' String.Compare's default comparison, which is case-sensitive and culture-aware. With
        ''' duplicate names only the first is found, and no match gives -1.
        ''' </summary>
        Public Function IndexOf(ByVal name As String) As Integer
            For i As Integer = 0 To Count - 1
                If [String].Compare(Me(i).StateName, name) = 0 Then
                    Return i
                End If
            Next

            Return -1
        End Function

        Public Sub Insert(ByVal index As Integer, ByVal value As SeperatedGuageState)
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


        Default Public Property Item(ByVal index As Integer) As SeperatedGuageState
            Get
                Return _list(index)
            End Get
            Set(ByVal value As SeperatedGuageState)
                AssertNotNull(value, "Value")
                ' Reassigning the same state does nothing; otherwise the outgoing state is
                ' detached before it is replaced.
                If Not Equals(value, _list(index)) Then
                    RemoveHandler Me(index).Changed, AddressOf ItemChanged
                    _list(index) = value
                    AddHandler value.Changed, AddressOf ItemChanged
                    OnChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Wraps IndexOf(name) and returns Nothing for an unknown name, instead of throwing the way
        ''' the integer indexer does for a bad index.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal name As String) As SeperatedGuageState
            Get
                Dim index As Integer = IndexOf(name)
                If index >= 0 Then
                    Return Item(index)
                Else
                    Return Nothing
                End If
            End Get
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
        ''' Changed is raised whether or not the state was in the list.
        ''' </summary>
        Public Sub Remove(ByVal value As SeperatedGuageState)
            _list.Remove(value)
            RemoveHandler value.Changed, AddressOf ItemChanged
            OnChanged()
        End Sub

        Private Sub IList_Remove(ByVal value As Object) Implements System.Collections.IList.Remove
            Remove(value)
        End Sub

        Public Sub RemoveAt(ByVal index As Integer) Implements System.Collections.IList.RemoveAt
            ' The handler is detached first, while Me(index) still returns the outgoing state.
            RemoveHandler Me(index).Changed, AddressOf ItemChanged
            _list.RemoveAt(index)
            OnChanged()
        End Sub


    End Class


End Namespace
