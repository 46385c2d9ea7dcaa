' Contract for an enumerable set of ITrackListener objects that are looked up, tested and removed
' by Guid.
Imports System.Collections.Generic

Public Interface ITrackListenerCollection
    Inherits IEnumerable(Of ITrackListener)

    Function Add(ByVal track As ITrackListener) As Boolean
    Function Contains(ByVal id As Guid) As Boolean
    Function Remove(ByVal id As Guid) As Boolean
    Default ReadOnly Property Items(ByVal id As Guid) As ITrackListener

End Interface
