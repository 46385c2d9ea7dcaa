Imports ElvaRia.Upload.Components.IPC.ServiceIPC
Imports ElvaRiaPackageUtil.Log

Namespace Controller

  ''' <summary>
  ''' Reads every "[id].xml" state file that the service's serializer wrote into its storage
  ''' folder. A missing folder gives an empty list; a file that does not deserialize is logged and
  ''' skipped.
  ''' </summary>
  Friend MustInherit Class StateReader(Of T As ServiceState, TSerializer As {StateSerializer(Of T), New})

    Public Function GetStatesFromXml() As List(Of T)
      Dim result As New List(Of T)
      Dim serializer As New TSerializer()
      Dim storageDir As String = StateSerializer(Of T).StorageDirPath
      If String.IsNullOrWhiteSpace(storageDir) OrElse Not IO.Directory.Exists(storageDir) Then
        Return result
      End If
      For Each filePath In IO.Directory.GetFiles(storageDir, "*.xml")
        Try
          Dim state As T = serializer.DeserializeState(filePath)
          If state IsNot Nothing Then result.Add(state)
        Catch ex As Exception
          LoggerManager(Of ManagerLogger).RecordMessage(ex, "Cannot read the state file " & filePath, "{5B0E9E61-3C2A-4D7E-9B43-0C38A1F2E7D1}")
        End Try
      Next
      Return result
    End Function
  End Class

  Friend Class ProcessErrorStateReader
    Inherits StateReader(Of ProcessError, ProcessErrorStateSerializer)
  End Class

  Friend Class RecordStateReader
    Inherits StateReader(Of RecordState, RecordStateSerializer)
  End Class

End Namespace
