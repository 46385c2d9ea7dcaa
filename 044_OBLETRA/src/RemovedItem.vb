''' <summary>
''' Carries a tuner ID and removal flag as ItemAdded's sender.
''' </summary>
Public Class RemovedItem

    Public Property TunerFriendlyID As Integer
    Public Property IsItemRemoved As Boolean = False

End Class
