' Discovers the machine's TV tuners at startup and reconciles the per-tuner action files in the
' DVR watch directory with them. Each tuner gets a 1-based friendly ID from its position in the
' discovered list, and each ID gets a capture directory. Action files beyond the tuner count are
' deleted, together with their queued events. For each remaining ID, an existing action file is
' kept only if it names the same device, and one that reads back as Nothing is replaced by a fresh
' file. The log helpers here write to the recording log rather than the service log.
Imports System.IO
Imports System.Collections.Generic
Imports System.Linq

Imports CaptureAndConvert
Imports CaptureAndConvert.Utilities

Imports OBLETRA.Utility

Public Class TunerManager
    Inherits AbstractService

    ''' <summary>
    ''' Discovered devices in the order FindTVTuners returns them; position + 1 is the friendly ID
    ''' used in file names and events.
    ''' </summary>
    Property TunerDevices As List(Of CaptureAndConvert.CaptureDevice) = New List(Of CaptureAndConvert.CaptureDevice)

    Public Overrides Sub Initialize()
        LnLog("TunerManager::Initialize...")
        ' Makes the capture library's Logger also write into the recording log.
        Logger.AddLogFile(DVRActionLog.Instance.RecordingLog)

        Dim tvTunerList As IList(Of CaptureDevice) = OBLETRA.Utility.CV247Utility.Instance.FindTVTuners(ApplicationSource.ElvaRiaDesktopCapture, OBLETRA.Utility.CV247Utility.Instance.CVCultureInfo.CountryCode)
        TunerDevices.AddRange(tvTunerList)

        ' IDs run from 1, so the first device gets capture directory 1.
        For index As Integer = 1 To TunerDevices.Count
            CV247Utility.Instance.CreateDirectory(DirectShowUtils.Instance.GetTunerCaptureDiretory(CByte(index)))
        Next

        Dim watchDir As DirectoryInfo = CV247Utility.Instance.GetCVDVRFileWatchDirectory()

        ' Reconciliation is skipped entirely when the watch directory is missing; the capture
        ' directories above are still created.
        If watchDir.Exists Then
            ' Sorted by name, ignoring case, so each file's position in the array does not depend
            ' on the order the file system returns them.
            Dim tunerActionFileInfoList() As FileInfo = CV247Utility.Instance.GetCVDVRFileWatchDirectory().GetFiles("T*_action.xml").OrderBy(Function(f) f.Name, StringComparer.OrdinalIgnoreCase).ToArray()
            Log("tunerActionFileInfoList count: " & tunerActionFileInfoList.Count.ToString())
            Log("TunerDevices.Count: " & TunerDevices.Count.ToString)

            ' Surplus files are chosen by their position in the name-sorted file list. For example, with
            ' 2 tuners and 4 files, the files at positions 3 and 4 are deleted and the queued
            ' events for friendly IDs 3 and 4 are dropped.
            If TunerDevices.Count < tunerActionFileInfoList.Count Then
                For index As Integer = TunerDevices.Count + 1 To tunerActionFileInfoList.Count
                    Log("delete " & tunerActionFileInfoList(index - 1).FullName)
                    tunerActionFileInfoList(index - 1).Delete()

                    ' The event queue file is reread and rewritten for each deleted file, and
                    ' written back only when at least one event for that ID was removed; a queue
                    ' that reads as Nothing is left alone.
                    Dim eventsFile As FileInfo = CV247Utility.Instance.GetWatchXMLQueueDVREvent(CV247Utility.Instance.GetCVDVRFileWatchDirectory().FullName)
                    Dim events As XmlDVREvent = CV247Utility.Instance.ReadXmlDVREvent(eventsFile)
                    Dim friendlyID As Byte = CByte(index)
                    If Not IsNothing(events) AndAlso events.RemoveAll(Function(p) p.TunerFriendlyID = friendlyID) > 0 Then
                        CV247Utility.Instance.WriteXmlDVREvent(eventsFile, events)
                    End If
                Next
            End If

            ' Looks up each tuner's action file by friendly ID; a missing file is only logged and
            ' is not created here.
            For index As Integer = 1 To TunerDevices.Count
                Dim tunerActionFileInfo As FileInfo = CV247Utility.Instance.GetWatchXMLQueueDVRAction(CV247Utility.Instance.GetCVDVRFileWatchDirectory.FullName, Convert.ToByte(index))
                If tunerActionFileInfo.Exists Then
                    Dim XmlDVRTunerAction As XmlDVRTunerAction = CV247Utility.Instance.ReadXmlDVRTunerAction(tunerActionFileInfo)

                    If Not IsNothing(XmlDVRTunerAction) Then
                        Log(String.Format("TunerDisplayName in {0}: {1}", tunerActionFileInfo.Name, XmlDVRTunerAction.TunerDisplayName))
                        Log(String.Format("TunerDevices({0}) name: {1}", index.ToString, TunerDevices(index - 1).Name.ToString))
                        ' A stored display name that differs from the device now at this position
                        ' means the hardware changed, so the stale file is deleted rather than
                        ' rewritten.
                        If Not TunerDevices(index - 1).Name.ToString.Equals(XmlDVRTunerAction.TunerDisplayName) Then
                            Log("Detected tuner hardware change! Delete " & tunerActionFileInfo.Name)
                            tunerActionFileInfo.Delete()
                        End If
                    Else
                        ' Reached when the file exists but reading it gives Nothing; a new action
                        ' file is written for this ID with the device name and its count of
                        ' preceding different tuners.
                        Dim newTunerAction As XmlDVRTunerAction = New XmlDVRTunerAction
                        newTunerAction.TunerFriendlyID = CByte(index)
                        newTunerAction.TunerDisplayName = TunerDevices(index - 1).Name.ToString
                        newTunerAction.PrecedentDiffTunersNumber = GetNumberOfPrecedentDifferentTuners(CByte(index))
                        CV247Utility.Instance.WriteXmlDVRTunerAction(newTunerAction, DVR_STAKEHOLDER.DVR_SERVICE, CByte(index))
                    End If
                Else
                    Log("Could not locate " & tunerActionFileInfo.Name)
                End If
            Next

        End If


        LogLn("TunerManager::Initialize DONE.")
    End Sub

    ''' <summary>
    ''' Start and end do no work beyond logging; any exception is logged to the recording log and
    ''' not rethrown.
    ''' </summary>
    Public Overrides Sub OnStart(Optional ByVal args() As String = Nothing)
        Try
            LnLog("TunerManager::OnStart...")

            LogLn("TunerManager::OnStart DONE.")
        Catch ex As Exception
            LogException(ex)
        End Try
    End Sub

    Public Overrides Sub OnEnd()
        Try
            LnLog("TunerManager::OnEnd...")

            LogLn("TunerManager::OnEnd DONE.")
        Catch ex As Exception
            LogException(ex)
        End Try
    End Sub

#Region "Functions"
    ''' <summary>
    ''' Counts the tuners listed before the first device whose name equals the given tuner's name.
    ''' For example, with names [A, B, A], ID 2 gives 1, and ID 3 gives 0 because the first A
    ''' matches at once. Returns 0 without counting when the tuner's action file already exists.
    ''' </summary>
    Public Function GetNumberOfPrecedentDifferentTuners(ByVal tunerFriendlyID As Byte) As Byte
        Dim result As Byte = 0

        Dim tuner_file As FileInfo = CV247Utility.Instance.GetWatchXMLQueueDVRAction(CV247Utility.Instance.GetCVDVRFileWatchDirectory().FullName, tunerFriendlyID)
        If Not tuner_file.Exists Then
            result = 0
            ' Friendly IDs are 1-based, so the device sits at tunerFriendlyID - 1.
            Dim tuner As CaptureDevice = TunerDevices(tunerFriendlyID - 1)
            For index As Byte = 1 To CByte(TunerDevices.Count)
                If TunerDevices(index - 1).Name.Equals(tuner.Name) Then
                    Exit For
                End If
                result += CByte(1)
            Next
        End If
        Return result
    End Function
#End Region

#Region "log"
    ''' <summary>
    ''' These overridable helpers send every message of this service to the recording log.
    ''' </summary>
    Protected Overridable Sub LogException(ByVal ex As Exception)
        DVRActionLog.Instance.LogException(DVRActionLog.Instance.RecordingLog, ex)
    End Sub

    Protected Overridable Sub LnLog(ByVal msg As String)
        DVRActionLog.Instance.LnLog(DVRActionLog.Instance.RecordingLog, msg)
    End Sub

    Protected Overridable Sub Log(ByVal msg As String)
        DVRActionLog.Instance.Log(DVRActionLog.Instance.RecordingLog, msg)
    End Sub

    Protected Overridable Sub LogLn(ByVal msg As String)
        DVRActionLog.Instance.LogLn(DVRActionLog.Instance.RecordingLog, msg)
    End Sub
#End Region

End Class
