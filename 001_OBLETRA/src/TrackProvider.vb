''' <summary>
''' The writable side of a track or progress: the owner sets Value, listeners read it.
''' </summary>
Public Interface ITrackProvider
    Property Value() As Integer
End Interface

Public Interface IProgressProvider
    Property Value() As Integer
End Interface

''' <summary>
''' What TrackView shows of a track besides its value and status: its identity, name, category and range.
''' </summary>
Partial Public Interface ITrackListener
    ReadOnly Property ID() As Guid
    ReadOnly Property Name() As String
    ReadOnly Property Category() As String
    ReadOnly Property MinValue() As Integer
    ReadOnly Property MaxValue() As Integer
End Interface
