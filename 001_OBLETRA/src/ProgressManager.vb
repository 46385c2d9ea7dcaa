Imports System.Runtime.Remoting.Lifetime

Public Class ProgressManager
    Inherits MarshalByRefObject
    Private _progresses As New Hashtable
    Private Shared _syncLockObj As New Object
    Sub New()
    End Sub

    Private Sub ProviderDisposed(ByVal sender As Object, ByVal e As EventArgs)
        SyncLock _syncLockObj
            _progresses.Remove(DirectCast(sender, Progress).ID)
        End SyncLock
    End Sub

    Public Function CreateProvider(ByVal name As String, ByVal kind As String, Optional ByVal minValue As Integer = 0, Optional ByVal maxValue As Integer = 100, Optional ByVal value As Integer = 0) As IProgressProvider
        Dim aProgress As New Progress(name, kind, minValue, maxValue, value)
        SyncLock _syncLockObj
            AddHandler aProgress.Disposed, AddressOf ProviderDisposed
            Me._progresses.Add(aProgress.ID, aProgress)
        End SyncLock
        Return aProgress
    End Function

    Public Function GetListeners(ByVal filter As String) As ITrackListener
        SyncLock _syncLockObj

        End SyncLock
        Return Nothing
    End Function
    Public Function GetListenerByID(ByVal id As System.Guid) As ITrackListener
        SyncLock _syncLockObj

        End SyncLock
        Return Nothing
    End Function
End Class
