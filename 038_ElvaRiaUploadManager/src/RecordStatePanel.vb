' Shows one table row per upload record and refreshes each row's status when the service's
' record-state receiver reports a change. Rows are built on demand from a data collection's record
' list, inserted at the top of the table and cached by record id. Incoming state messages only
' update rows that are already cached, so a record must be inserted before its state can appear.
' The receiver handler is attached in RegisterReceiver and detached in UnregisterReceiver.
Imports System.Threading
Imports System.ComponentModel
Imports ElvaRia.Upload.Manager.ServiceIPC
Imports ElvaRia.Upload.Components.IPC.ServiceIPC
Imports ElvaRia.Upload.Components.IPC
Imports ElvaRia.CvControls
Imports ElvaRiaPackageUtil

Friend Class RecordStatePanel
    Inherits ContentPanel

    ''' <summary>
    ''' Maps record id to its row; state updates look rows up here only, so a row absent from this
    ''' map never receives state.
    ''' </summary>
    Protected recordStateRowList As Dictionary(Of Integer, ProcessStateInfoRow)

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        Me.InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.recordStateRowList = New Dictionary(Of Integer, ProcessStateInfoRow)
    End Sub


    Private Sub RecordStatePanel_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed

    End Sub
    ''' <summary>
    ''' Overridable factory so a subclass can supply its own row type; returning Nothing makes the
    ''' caller skip the record.
    ''' </summary>
    Protected Overridable Function CreateRecordRowInstance(ByVal record As ICvdbRecord) As ProcessStateInfoRow
        Return New ProcessStateInfoRow(record)
    End Function

    ''' <summary>
    ''' Returns the cached row when present; otherwise builds one from dataCollection.RecordList, or
    ''' returns Nothing when that list lacks the id, so dataCollection must be set whenever the id
    ''' is not cached.
    ''' </summary>
    Protected Overridable Function CreateRecordRowIfNotExists(ByVal recordId As Integer, ByVal dataCollection As CvLibraryDataCollection) As ProcessStateInfoRow
        If recordStateRowList.ContainsKey(recordId) Then
            Return recordStateRowList.Item(recordId)
        Else
            '(1.2) Try to create a new row.
            Dim record As ICvdbRecord = Nothing
            Dim recordStateRow As ProcessStateInfoRow = Nothing

            If dataCollection.RecordList.ContainsKey(recordId) = True Then
                record = dataCollection.RecordList.Item(recordId)
                recordStateRow = Me.CreateRecordRowInstance(record)
            Else
                Return Nothing
            End If
            '(1.2.2) Return if null
            If recordStateRow Is Nothing Then
                Return Nothing
            End If

            'Modify the row
            recordStateRow.Title = GetShortenCellMessage(record.Title, colVideoTitle.Width)
            recordStateRow.TitleToolTip = record.Title

            ' Failures while adding are swallowed, yet the row is still returned to the caller.
            Try
                If recordStateRowList.ContainsKey(recordId) = False Then
                    recordStateRowList.Add(recordId, recordStateRow)
                    ' Index 0 puts the newest row at the top; the map entry is added first, so it
                    ' stays even if this insert throws.
                    Me.tblMdlVideoInfo.Rows.Insert(0, recordStateRow)
                End If
            Catch ex As Exception

            End Try

            Return recordStateRow
        End If
    End Function

    ''' <summary>
    ''' Each new row goes to the top, so for ids {1, 2, 3} the row for 3 ends up first; any
    ''' non-abort error silently stops the remaining ids.
    ''' </summary>
    Protected Sub InsertRecordRowIfNotExists(ByVal recordIdList As List(Of Integer), ByVal dataCollection As CvLibraryDataCollection)
        Try
            For Each recordId As Integer In recordIdList
                Me.CreateRecordRowIfNotExists(recordId, dataCollection)
            Next
        Catch ex As ThreadAbortException
            Throw ex
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' dataCollection is not used here; an id with no cached row yields Nothing.
    ''' </summary>
    Protected Overridable Function UpdateRecordStateInfo(ByVal state As Components.IPC.ServiceIPC.RecordState, ByVal dataCollection As CvLibraryDataCollection) As ProcessStateInfoRow
        Dim id As Integer = state.ID

        If recordStateRowList.ContainsKey(id) = False Then
            Return Nothing
        Else
            '1 Form the state info columns
            Dim row As ProcessStateInfoRow = recordStateRowList(id)

            ' For example "Uploading. 40% done" shows as "Uploading" while the tooltip holds the
            ' whole message.
            row.Status = GetShortStateMessage(state.Message)
            row.StatusToolTip = state.Message

            ' An empty link in a later message keeps the link already shown.
            If Not String.IsNullOrEmpty(state.DirectLink) Then
                row.HomeDirectLink = state.DirectLink
            End If
            row.LastUpdate = state.UpdateTime

            Return row
        End If
    End Function

    Private Function GetShortenCellMessage(ByVal title As String, ByVal cellWidth As Integer) As String
        Dim shortenString As String = Nothing
        Try
            ' Text is measured with the table's own Graphics and font, and the full title is used
            ' when compaction fails or gives an empty result.
            Using g As Graphics = Me.tblVideoInfo.CreateGraphics()
                shortenString = _
                        AutoEllipsis.Ellipsis.Compact(title, _
                                        g, tblVideoInfo.Font, cellWidth, _
                                        AutoEllipsis.EllipsisFormat.End Or AutoEllipsis.EllipsisFormat.Word)
            End Using
        Catch ex As ThreadAbortException
            Throw ex
        Catch ex As Exception

        End Try
        Return If(Not String.IsNullOrEmpty(shortenString), shortenString, title)
    End Function

    Private Function GetShortStateMessage(ByVal originalMsg As String) As String
        Dim msg As String = Nothing

        If String.IsNullOrEmpty(originalMsg) Then
            Return String.Empty
        End If

        ' Cuts at the first carriage return or period; a message starting with a period gives an
        ' empty string.
        Dim ary As String() = originalMsg.Split(New Char() {Chr(13), "."c})

        If ary.Length > 0 Then
            msg = ary(0)
        End If
        Return msg
    End Function

    Protected Overrides Sub RegisterReceiver()
        MyBase.RegisterReceiver()
        Dim receiver As RecordStateReceiver = Me.GetServiceInType(Of RecordStateReceiver)()
        ' Without a registered receiver the panel gets no state updates.
        If receiver IsNot Nothing Then
            AddHandler receiver.RecordnfoReceived, AddressOf Receiver_OnRecordStateReceived
        End If
    End Sub

    Protected Overrides Sub UnregisterReceiver()
        Dim receiver As RecordStateReceiver = Me.GetServiceInType(Of RecordStateReceiver)()
        If receiver IsNot Nothing Then
            RemoveHandler receiver.RecordnfoReceived, AddressOf Receiver_OnRecordStateReceived
        End If
        ' The handler is removed before the base class tears down its own registration, mirroring
        ' the order in RegisterReceiver.
        MyBase.UnregisterReceiver()
    End Sub

    Private Sub Receiver_OnRecordStateReceived(ByVal sender As Object, ByVal e As RecordStateReceivedEventArgs)
        ' Ids of zero or below are ignored; passing Nothing means messages never create rows, and
        ' errors are logged rather than raised.
        If e.RecordState IsNot Nothing AndAlso e.RecordState.ID > 0 Then
            Try
                Me.UpdateRecordStateInfo(e.RecordState, Nothing)
            Catch ex As Exception
                Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, Nothing, "{EB7ECE9A-13BD-4EF2-9F72-4270F38D6EBD}")
            End Try
        End If

    End Sub
End Class
