Imports System.IO
Imports OBLETRA
Imports OBLETRA.Utility

''' <summary>
''' Watches one tuner's action file (T&lt;id&gt;_action.xml in the DVR watch folder). When the record service
''' rewrites it, the tuner's ActionQueue is synced with the file; the window's own writes are skipped.
''' </summary>
Public Class DVRActionFileWatcher
    Inherits AbstractService
    Implements IDisposable

    Private Shared _instance(5) As DVRActionFileWatcher
    Private ReadOnly _tunerFriendlyID As Byte
    Private _watcher As FileSystemWatcher

    Protected Sub New(ByVal tunerFriendlyID As Byte)
        _tunerFriendlyID = tunerFriendlyID
    End Sub

    ''' <summary>One watcher per tuner ID 1..6.</summary>
    Public Shared Function Instance(ByVal tunerFriendlyID As Byte) As DVRActionFileWatcher
        If IsNothing(_instance(tunerFriendlyID - 1)) Then _instance(tunerFriendlyID - 1) = New DVRActionFileWatcher(tunerFriendlyID)
        Return _instance(tunerFriendlyID - 1)
    End Function

    Public Overrides Sub Initialize()
        Dim file As FileInfo = ActionQueue.Instance(_tunerFriendlyID).FileName
        If Not file.Directory.Exists Then file.Directory.Create()
        _watcher = New FileSystemWatcher(file.DirectoryName, file.Name)
        _watcher.NotifyFilter = NotifyFilters.LastWrite Or NotifyFilters.FileName
        AddHandler _watcher.Changed, AddressOf OnFileChanged
        AddHandler _watcher.Created, AddressOf OnFileChanged
    End Sub

    Public Overrides Sub OnStart()
        _watcher.EnableRaisingEvents = True
    End Sub

    Protected Overridable Sub OnFileChanged(ByVal sender As Object, ByVal e As FileSystemEventArgs)
        Try
            Dim actions As XmlDVRTunerAction = CV247Utility.Instance.ReadXmlDVRTunerAction(New FileInfo(e.FullPath))
            If Not IsNothing(actions) AndAlso actions.ActionOwner <> DVR_STAKEHOLDER.DVR_HUMAN_USER Then
                ActionQueue.Instance(_tunerFriendlyID).SyncAndUpdateQueueByTuner(_tunerFriendlyID, actions.ItemQueue)
            End If
        Catch ex As Exception
            CaptureAndConvert.Utilities.Logger.Log("[T" & _tunerFriendlyID.ToString & "] " & ex.ToString)
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not IsNothing(_watcher) Then _watcher.Dispose()
        _watcher = Nothing
        _instance(_tunerFriendlyID - 1) = Nothing
    End Sub
End Class
