''' <summary>
''' Enum for the Merge states.
''' </summary>
Public Enum MergeStates
    ''' <summary>
    ''' Zero makes ReadyForMerge the default of an unset value.
    ''' </summary>
    ReadyForMerge = 0
    MergeSuccess = 1
    MergeFailure = 2
End Enum
