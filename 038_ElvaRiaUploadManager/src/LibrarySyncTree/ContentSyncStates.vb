Namespace LibrarySyncTree
    ''' <summary>
    ''' Define the sync states of a container (eg. Subject, Category)
    ''' </summary>
    ''' <remarks></remarks>
    Friend Enum ContentSyncStates
        ''' <summary>
        ''' Using this (or leaving a field unset), it means to don't go to SetSyncState function.
        ''' So that which means don't change the value.
        ''' </summary>
        ''' <remarks></remarks>
        Unknow = 0

        ''' <summary>
        ''' Using this to set sync state to indicate some or all items are not selected
        ''' </summary>
        ''' <remarks></remarks>
        None = 1

        ''' <summary>
        ''' Using this to set sync state to indicate the all items are selected
        ''' </summary>
        ''' <remarks></remarks>
        All = 2

        ''' <summary>
        ''' Using this to set sync state to indicate some items, but not all, are selected
        ''' </summary>
        ''' <remarks></remarks>
        Some = 4
    End Enum
End Namespace
