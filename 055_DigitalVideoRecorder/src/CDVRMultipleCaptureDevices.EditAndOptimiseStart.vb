#Region "Imports"

Imports OBLETRA.Utility
Imports CaptureAndConvert.Utilities
Imports ElvaRia.Components.MediaEditor

#End Region

Partial Public Class CDVRMultipleCaptureDevices
    Inherits Form

    'controls for each tuner devices

    'the thread for optimisation MP4s

#Region "Video Editing"

    Private Sub startEditButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles startEditButton.Click
        If IsNothing(lastClickedStep2LVI) Then
            MsgBox("Please select a recording from the left to edit", MsgBoxStyle.Information, "ElvaRia Digital Video Recorder")
            Return
        End If

        Me.Cursor = Cursors.WaitCursor

        beginEditItemProcess(lastClickedStep2LVI)

        Me.Cursor = Cursors.Default
    End Sub

    Private Function isSingleQuote(ByVal ch As Char) As Boolean
        Return ch.Equals("'"c)
    End Function


    'shows video edit form for DirectShow.
    Public Function beginEditItemProcess(ByVal selectedLVI As ListViewItem) As Integer
        ' Return value: -1 if an exception was caught, 0 if the edit was accepted and queued, 1
        ' otherwise.
        Dim iret As Integer = -1
        Const MaxTitleLength = 60 'Limit of output mp4

        Dim deviceMutes As List(Of Boolean) = Nothing
        Dim videoEditForm As VideoEditFormForDirectShow = Nothing
        Try
            'disable RT preview for all devices first
            deviceMutes = New List(Of Boolean)(deviceControls.Count)

            ' Each tuner's current mute state is saved before muting so the state from before
            ' editing can be put back once the editor closes.
            For Each dev As CDVRRecordControl In deviceControls
                deviceMutes.Add(dev.IsTunerMute())
                dev.SetTunerMute(True)
            Next

            Dim selectedTag As TunerScheduleItem = selectedLVI.Tag
            Dim fullFilename As String = IO.Path.Combine(DirectShowUtils.Instance.GetTunerCaptureDiretory(selectedTag.tunerFriendlyID).FullName,
                                                         selectedTag.m_tuner.OutputFile)

            Dim IsExternalItem As Integer = If(selectedTag.m_tuner.IsExternalItem(), 1, 0)

            Dim newTitle As String = String.Empty
            Dim newXMLFile As IO.FileInfo = Nothing
            Dim optimiseItem As XmlDVROptimise.QItem = Nothing

            Dim editResult = DialogResult.None

            If IO.File.Exists(fullFilename) Then 'Check that video to be edited actually exists

                Select Case useDirectShowEditor
                    Case True
                        'start editing form
                        videoEditForm = New VideoEditFormForDirectShow(LibraryDataPath, selectedTag.tunerFriendlyID, IsExternalItem, False)

                        ' Any exception while setting the title is ignored, and the editor keeps
                        ' its default title.
                        Try
                            Dim filenameWithoutExt As String = IO.Path.GetFileNameWithoutExtension(fullFilename)

                            ' A 75-character file name gives a 60-character title; names of 60
                            ' characters or fewer are used as they are.
                            If Not String.IsNullOrEmpty(filenameWithoutExt) AndAlso filenameWithoutExt.Length > MaxTitleLength Then
                                'truncate to 60 characters only
                                videoEditForm.VideoTitle = filenameWithoutExt.Substring(0, MaxTitleLength)
                            Else
                                videoEditForm.VideoTitle = filenameWithoutExt
                            End If
                        Catch ex As Exception
                        End Try

                        Me.Cursor = Cursors.AppStarting

                        ' If the movie cannot be loaded, the form is disposed without being shown
                        ' and editResult stays None.
                        If videoEditForm.LoadMovie(fullFilename, IsExternalItem, Nothing) Then
                            Me.Cursor = Cursors.Default

                            'show the video editor
                            Try
                                editResult = videoEditForm.ShowDialog()
                            Catch ex As Exception

                            End Try

                            ' These values are read before the form is disposed below.
                            newTitle = videoEditForm.VideoTitle
                            newXMLFile = videoEditForm.OutputAddXMLFileIO
                            optimiseItem = videoEditForm.CVOptimiseQueue

                            videoEditForm.Dispose()
                            videoEditForm = Nothing
                        Else
                            Me.Cursor = Cursors.Default

                            videoEditForm.Dispose()
                            videoEditForm = Nothing
                        End If

                End Select

                ' Brings this form back to the front once the modal editor has closed.
                Me.BringToFront()
            Else
                'Video to be edited is not immediately found in target path.
                'Possible due to Temp recording being moved to main folder ready to be transcoded.
                Dim errorMessage As String = String.Empty

                'Determine if Temp file exists...
                If IO.File.Exists(GetTempDVRTranscodingVideoName(fullFilename)) Then
                    'Temp file does exist. It is being transcoded.
                    'New standby message should be displayed to the user.
                    errorMessage = "The ElvaRia Digital Video Recorder detected that the selected video is used by a video transcoding." & vbNewLine & vbNewLine & _
                                    "Please edit the video in a few moments."
                Else
                    'Temp file does not exist. VideoFile does not.
                    'Original standby message should be displayed to user.
                    errorMessage = "The ElvaRia Digital Video Recorder could not find selected video file:" & vbNewLine & vbNewLine & _
                                    fullFilename
                End If

                MsgBox(errorMessage, MsgBoxStyle.Information, "ElvaRia Digital Video Recorder")
            End If

            'enable RT preview for all devices
            For Each dev As CDVRRecordControl In deviceControls
                ' Restores each tuner's mute state saved before editing; the saved list was filled
                ' in the same order as deviceControls, so IndexOf gives the matching entry.
                dev.SetTunerMute(deviceMutes(deviceControls.IndexOf(dev)))
            Next

            ' Only OK updates the lists and queues optimisation; Cancel, a failed load or a
            ' missing file all leave editResult as something other than OK.
            If editResult = DialogResult.OK Then 'Check if there is a need to update edit status

                ' update the video name in list view
                If selectedTag.m_tuner.IsExternalItem() Then
                    selectedTag.m_tuner.Title = newTitle
                    selectedLVI.Text = selectedTag.m_tuner.GetDVRStep2VideoDescription()
                Else
                    selectedLVI.Text = ActionQueue.Instance(selectedTag.tunerFriendlyID).GetActionItem(selectedTag.m_tuner.OutputFile).GetDVRStep2VideoDescription()
                End If

                step2ListView.Refresh()

                'get the channel icon resource of the edited video
                ' prefetch the icons needed for ListView
                Dim tc As TunerComboBoxItem = Nothing
                ' With no tuner controls there is nothing to look up a channel on, so a default
                ' item is built.
                If (deviceControls Is Nothing OrElse deviceControls.Count = 0) Then
                    tc = New TunerComboBoxItem(1, Nothing)
                Else
                    tc = deviceControls(0).GetDVBChannel(0, selectedTag.m_tuner.Frequency, selectedTag.m_tuner.ONID, selectedTag.m_tuner.TSID, selectedTag.m_tuner.SID, selectedTag.m_tuner.Action)
                End If

                If Not IsNothing(tc) Then
                    tc.GetIcon_ListView()
                Else
                    TunerComboBoxItem.GetPlaceHolderIcon()
                End If

                If selectedTag.m_tuner.IsExternalItem() AndAlso Not IsNothing(tc) Then
                    tc.GetIcon_ListView_ExternalFile()
                End If

                'update the icon resource info in transcoding item
                Dim channeliconRes As String = If(IsNothing(tc), TunerComboBoxItem.GetPlaceHolderIconResource(), tc.ChannelIconResource)
                ' Only the part of the icon resource before the first "__" is stored, e.g.
                ' "chan7__lv" becomes "chan7".
                optimiseItem.IconResource = channeliconRes.Substring(0, channeliconRes.IndexOf("__"))

                'change the content of optimise file
                CV247Utility.Instance().WriteXmlDVROptimise(newXMLFile, New XmlDVROptimise With {
                                                                            .QueueItem = optimiseItem
                                                                           })

                'update Step3ListView
                Dim dataToBeAdded As New TunerOptimiseItem With {
                    .Item = optimiseItem,
                    .TargetObjectType = GetTranscodedObjectType(fullFilename),
                    .TunerFriendlyID = selectedTag.tunerFriendlyID
                }
                AddStep3Item(step3ListView, dataToBeAdded)
                iret = 0
            Else
                ' An external video that was not accepted is taken off the step 2 list.
                If IsExternalVideo Then
                    RemoveStep2Item(selectedLVI.Tag, False, True)
                End If
                iret = 1
            End If

        Catch ex As Exception
            ' A failure before the editor is disposed, such as LoadMovie throwing, still disposes
            ' it, and the tuners get their saved mute state back.
            If videoEditForm IsNot Nothing Then
                videoEditForm.Dispose()
            End If
            If deviceMutes IsNot Nothing Then
                For i As Integer = 0 To deviceMutes.Count - 1
                    deviceControls(i).SetTunerMute(deviceMutes(i))
                Next
            End If
            MsgBox("The ElvaRia Digital Video Recorder could not start to edit current video file." & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Exclamation, "ElvaRia Digital Video Recorder")
        End Try

        Return iret
    End Function

#End Region

#Region "Video Optimise"

    Private Sub startOptimiseButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles startOptimiseButton.Click
        If Not IsTranscoding() Then
            ' Only an empty list stops here; the selection does not matter because every item in
            ' the list is queued below.
            If (step3ListView.SelectedItems.Count < 1) AndAlso (step3ListView.Items.Count = 0) Then 'copy the logic from DirectShowDVR
                MsgBox("There are currently no edited recordings to be added to ElvaRia Publisher.", MsgBoxStyle.Information, "ElvaRia Digital Video Recorder")
                Return
            End If

            ' The items are copied into a new list, which is then handed to the worker thread.
            TranscodingList = New List(Of TunerOptimiseItem)(step3ListView.GetStep3VideoIDList_All())

            beginOptimisationProcess(TranscodingList)

        Else
            ' While transcoding is running, the same button stops it.
            StopConverter()
        End If
    End Sub

    'optimisation an item ( single video )
    Public Sub beginOptimisationProcess(ByVal lvi As DVRListView)
        ' Queues only the last item in the list; the list must hold at least one item, or the
        ' index is -1.
        Dim itemToTranscode As TunerOptimiseItem = CType(lvi.Items(lvi.Items.Count - 1).Tag, TunerOptimiseItem)

        beginOptimisationProcess(New List(Of TunerOptimiseItem) From {itemToTranscode})
    End Sub

    'optimisation all the items in pending queue
    Public Sub beginOptimisationProcess(ByVal videoToImportList As IList(Of TunerOptimiseItem))

        ' When disk space is low, no threads are started.
        If DisplayLowSpaceWarningMessage() Then
            Return
        End If

        ' Icon reset runs on its own thread and is not waited for; optimisation starts straight
        ' after.
        Dim removeThread As Threading.Thread = ThreadFactory.CreateThread(New Threading.ThreadStart(AddressOf ResetStep3Icons))
        removeThread.Priority = Threading.ThreadPriority.Lowest
        removeThread.Start()

        ' The thread is kept in th so the running optimisation can be referred to later.
        th = ThreadFactory.CreateThread(New Threading.ParameterizedThreadStart(AddressOf OptimiseVideo))
        th.Priority = Threading.ThreadPriority.Lowest
        th.Name = "OptimiseVideo Thread"
        th.Start(videoToImportList)
    End Sub


    Private Sub ConversionTimeChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim prgTime As ProgressTimeEvaluator = CType(sender, ProgressTimeEvaluator)

        'update time remaining text
        CV247Utility.Instance().UpdateComponentText(encodingTimeRemainingValueLabel, String.Format("{0:00}:{1:00}:{2:00}", prgTime.TimeRemain.Hours, prgTime.TimeRemain.Minutes, prgTime.TimeRemain.Seconds))
    End Sub

    ''' <summary>
    ''' Get the corresponding item in step3ListView from given TunerOptimiseItem object.
    ''' </summary>
    Private Function GetStep3LVI(ByVal step3Item As TunerOptimiseItem) As ListViewItem
        ' Called from the optimisation thread, so the lookup is passed to the UI thread that owns
        ' the ListView.
        If step3ListView.InvokeRequired Then
            Return CType(step3ListView.Invoke(New Func(Of TunerOptimiseItem, ListViewItem)(AddressOf GetStep3LVI), step3Item), ListViewItem)
        End If

        For Each lvi As ListViewItem In step3ListView.Items
            ' Returns the first item whose tag equals the given item, or Nothing if none does.
            If CType(lvi.Tag, TunerOptimiseItem).Equals(step3Item) Then
                Return lvi
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Get the corresponding item in step2ListView from given TunerOptimiseItem object.
    ''' </summary>
    Private Function GetStep2LVI(ByVal step3Item As TunerOptimiseItem) As ListViewItem
        ' No Invoke here, so this must be called on the UI thread.
        For Each lvi As ListViewItem In step2ListView.Items
            Dim subItem As TunerScheduleItem = CType(lvi.Tag, TunerScheduleItem)
            ' Matches on output file name with an exact, case-sensitive comparison; the first
            ' match wins.
            If subItem.m_tuner.OutputFile.Equals(step3Item.Item.Filename) Then
                Return lvi
            End If
        Next
        Return Nothing
    End Function

#End Region

End Class
