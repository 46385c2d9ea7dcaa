''' <summary>
''' Exposes a single read-write progress message string to its users.
''' </summary>
Friend Interface IProgressDisplayer
    Property Message() As String
End Interface
