''' <summary>
''' Wraps For Each loops in callback helpers: both Iterate overloads reject a null sequence and
''' share one loop that passes each item with its zero-based position, the one-argument form
''' dropping the index, while ForEach runs an action per element and returns the same sequence
''' object, so a lazy sequence is enumerated again by whatever consumes the result.
''' </summary>
Friend Module EnumerableHelpers
    Public Sub Iterate(Of T)(enumerable As IEnumerable(Of T), callback As Action(Of T))
        If enumerable Is Nothing Then Throw New ArgumentNullException("enumerable")
        IterateHelper(enumerable, Sub(x, i) callback(x))
    End Sub

    Public Sub Iterate(Of T)(enumerable As IEnumerable(Of T), callback As Action(Of T, Int32))
        If enumerable Is Nothing Then Throw New ArgumentNullException("enumerable")
        IterateHelper(enumerable, callback)
    End Sub

    Private Sub IterateHelper(Of T)(enumerable As IEnumerable(Of T), callback As Action(Of T, Int32))
        Dim i As Int32 = 0
        For Each Item In enumerable
            callback(Item, i)
            i += 1
        Next
    End Sub

    Public Function ForEach(Of T)(ByVal source As IEnumerable(Of T), ByVal act As Action(Of T)) As IEnumerable(Of T)
        For Each element In source
            act(element)
        Next
        Return source
    End Function

End Module
