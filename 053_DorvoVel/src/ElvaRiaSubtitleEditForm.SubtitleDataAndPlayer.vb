' Manages the subtitle rows of the bound dataset and the video player for the subtitle edit form.
' It adds a row timed from a pending start time to the player's current position, writes editor
' text back to its row, removes grid-selected rows, marks and counts overlapping rows, saves
' through several routes, restores an auto-saved file, and sets up or tears down the player.
' Several methods hold the mutMainProcess mutex while they change dataset rows, and the row being
' edited travels in txtSubtitleText.Tag. Save routes call UpdateConflictStatus before
' GetNumberOfConflicts, because the count only reads the states that the update writes.
' InitializePlayer binds the player to five UI parts, and DisposePlayer unbinds them in reverse
' order.
#Region "Imports statements"
Imports System.IO
Imports System.Threading
Imports SubtitleTimeString = System.String
Imports System.IO.Path
Imports System.Drawing.Text
Imports System.Runtime.InteropServices
Imports System.Drawing.Drawing2D
Imports System.Media
Imports CaptureAndConvert
Imports ElvaRia.Base

#End Region

Friend Partial Class ElvaRiaSubtitleEditForm
    Inherits Form


#Region "Constants"

#End Region

#Region "Member Variables"
#End Region

#Region "Controls"
#End Region

#Region "Methods"

    ''' <summary>
    ''' Saves new CvSubtitleItemRow to the dataset
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SaveNewSubtitleItemIntoDataset()
        ' The four flags record what the search has met so far: blHeadInserted a row starting
        ' earlier than the new one, blTailAppended a row with the same start, blHeadAppended a row
        ' starting later, and blTailInserted that a slot between rows was found and the search can
        ' stop.
        Dim blHeadInserted As Boolean = False
        Dim blTailAppended As Boolean = False
        Dim blHeadAppended As Boolean = False
        Dim blTailInserted As Boolean = False
        ' Holds the index where the new row ends up; after the search the same value sets the
        ' currency manager position and picks the grid row to select.
        Dim insertAtIndex As Integer = -1
        Dim intCurPosition As Long = 0
        Dim newRow As CvSubtitleSet.CvSubtitleItemRow = Nothing
        Dim curmanager As CurrencyManager = Nothing

        Try

            ' A call from another thread is queued on the UI thread with BeginInvoke and returns
            ' at once, so that caller does not wait for the row to be saved.
            If Me.InvokeRequired Then
                Me.BeginInvoke(New ElvaRiaSubtitleEditForm.ProcedureDelegate(AddressOf SaveNewSubtitleItemIntoDataset))
            Else
                If Not cntPlayer Is Nothing Then
                    ' A negative intNxtNewStartTime means no start has been marked, so nothing is
                    ' created; this method reads the value but never resets it.
                    If intNxtNewStartTime >= 0 Then
                        'End the new time...
                        intCurPosition = GetDelayedCurrentPosition()

                        ' A start later than the current position would give a negative duration,
                        ' so no row is made then; equal values give a zero-length item.
                        If intNxtNewStartTime <= intCurPosition Then
                            newRow = Me.dsSubtitle.CvSubtitleItem.NewCvSubtitleItemRow()
                            newRow.StartTime = intNxtNewStartTime
                            newRow.EndTime = intCurPosition
                            newRow.Content = Me.GetTrimmedSubtitleContentFromTextBox

                            'Check to see which position to insert the new row.
                            curmanager = BindingContext(Me.dsSubtitle, Me.dsSubtitle.CvSubtitleItem.TableName)
                            ' The search starts at the row currently bound in the grid rather than
                            ' at the top, and moves one row at a time from there, taking the rows
                            ' to be ordered by StartTime; a position of -1 (no current row) starts
                            ' at row 0.
                            insertAtIndex = curmanager.Position
                            If insertAtIndex < 0 Then insertAtIndex = 0
                            ' The loop stops when the index leaves the table at either end, and
                            ' the checks after it then choose between appending and inserting at
                            ' the top; with an empty table the body never runs and the row is
                            ' appended at index 0.
                            While insertAtIndex >= 0 And insertAtIndex < Me.dsSubtitle.CvSubtitleItem.Rows.Count
                                Try
                                    Dim compRow As CvSubtitleSet.CvSubtitleItemRow = Nothing

                                    compRow = Me.dsSubtitle.CvSubtitleItem.Rows(insertAtIndex)

                                    ' Earlier row: the search moves down. If a same-start or later
                                    ' row was already seen, the new row belongs right after this
                                    ' one, so the search ends with the index just past it.
                                    If compRow.StartTime < newRow.StartTime Then
                                        'Row should be inserted after the current position 
                                        'or at the end of the list
                                        blHeadInserted = True
                                        If blTailAppended Then
                                            insertAtIndex += 1
                                            blTailInserted = True
                                        ElseIf blHeadAppended Then
                                            insertAtIndex += 1
                                            blTailInserted = True
                                        Else
                                            insertAtIndex += 1
                                        End If


                                    ElseIf compRow.StartTime = newRow.StartTime Then
                                        'Insert at current position or current position - 1
                                        blTailAppended = True 'Confirm that at least has something been appended
                                        ' Equal start: if later rows were already seen the search
                                        ' is walking toward the top and keeps doing so; otherwise
                                        ' it moves down past the equal row. The new row therefore
                                        ' lands after equal rows when walking down and before them
                                        ' when walking up.
                                        If blHeadAppended Then
                                            insertAtIndex -= 1
                                        Else
                                            insertAtIndex += 1
                                        End If


                                    ElseIf compRow.StartTime > newRow.StartTime Then
                                        'Insert at current position
                                        blHeadAppended = True 'Confirm that at least have something been appended.
                                        ' Later row: if an equal or earlier row was already seen,
                                        ' the new row goes right before this one at the current
                                        ' index and the search ends; otherwise the search moves
                                        ' one row toward the top. Example: starts 10, 20, 30,
                                        ' bound position 0, new start 25: rows 0 and 1 are
                                        ' earlier, row 2 is later, so the row is inserted at 2.
                                        If blTailAppended Then
                                            blTailInserted = True
                                        ElseIf blHeadInserted Then
                                            blTailInserted = True
                                        Else
                                            insertAtIndex -= 1

                                        End If
                                    End If

                                    ' blTailInserted is set only once the new row has a neighbor
                                    ' on each side, so only then is insertAtIndex final.
                                    If blTailInserted Then
                                        Exit While
                                    End If

                                Catch ex As ThreadAbortException
                                    Throw
                                Catch ex As Exception
                                    CvLog.RecordMessage(ex, "Error occurred while searching for suitable row to insert a new subtitle item.", "{4D4EC16C-D7CE-46ee-9E3A-2C2C48B41EFD}")
                                End Try

                            End While

                            ' A found slot inserts at that index. Running off the end after
                            ' earlier or only equal rows appends, and appending leaves
                            ' insertAtIndex equal to the old row count, which is the new row's
                            ' index. Running off the top after only later rows inserts at 0.
                            ' Example: starts 10, 20, 30, position 2, new start 5: all three rows
                            ' are later, the index falls to -1, and the row goes to index 0.
                            If blTailInserted Then
                                'Inserted
                                Me.dsSubtitle.CvSubtitleItem.Rows.InsertAt(newRow, insertAtIndex)
                            ElseIf blHeadInserted Then
                                'Appended to the end(bind and take insertAtIndex)
                                Me.dsSubtitle.CvSubtitleItem.AddCvSubtitleItemRow(newRow)
                            ElseIf blTailAppended And Not blHeadAppended Then
                                'Appended
                                Me.dsSubtitle.CvSubtitleItem.AddCvSubtitleItemRow(newRow)
                            ElseIf blHeadAppended Then
                                'Inserted at top
                                Me.dsSubtitle.CvSubtitleItem.Rows.InsertAt(newRow, 0)
                                insertAtIndex = 0
                            Else
                                'Inserted
                                Me.dsSubtitle.CvSubtitleItem.AddCvSubtitleItemRow(newRow)
                            End If


                            ' Committing right away leaves the new row Unchanged, so the table
                            ' keeps no pending additions, matching the commits after edits and
                            ' removals elsewhere in this class.
                            Me.dsSubtitle.CvSubtitleItem.AcceptChanges()
                            ' The currency manager moves to the new row so that bound controls
                            ' show it as current.
                            curmanager.Position = insertAtIndex

                            Me.lblStartTime.Text = newRow.StartTimeString
                            Me.lblEndTime.Text = newRow.EndTimeString

                            ' The new row becomes the row being edited, so later text changes are
                            ' written to it by SaveCurrentSubtitleItemContentChange.
                            Me.txtSubtitleText.Tag = newRow

                            Me.dgvSubtitleItem.ClearSelection()
                            ' Only the grid row at insertAtIndex is selected, which requires grid
                            ' rows to follow table order.
                            Me.dgvSubtitleItem.Rows(insertAtIndex).Selected = True

                        End If
                    End If
                End If
            End If

        Catch ex As ThreadAbortException
            Throw
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while saving created subtitle item", "{B01ACB70-A66B-4a61-8C5F-EAE4FE70A9E3}")
        End Try
    End Sub

    ''' <summary>
    ''' Writes the editor text back to the row kept in txtSubtitleText.Tag while holding
    ''' mutMainProcess, so it cannot run while rows are being removed or conflict states updated.
    ''' Nothing happens when the tag is empty or holds anything other than a subtitle row.
    ''' </summary>
    Private Sub SaveCurrentSubtitleItemContentChange()
        Dim editingRow As CvSubtitleSet.CvSubtitleItemRow = Nothing

        Try
            ' WaitOne with no timeout blocks until the mutex is free; the Finally below releases
            ' it only on this path, where it was taken.
            If mutMainProcess.WaitOne() Then

                Try

                    If Me.txtSubtitleText.Tag Is Nothing Then
                        'Nothing to do.
                    ElseIf Not TypeOf (Me.txtSubtitleText.Tag) Is CvSubtitleSet.CvSubtitleItemRow Then
                        'Nothing to do.
                    Else
                        editingRow = Me.txtSubtitleText.Tag
                        ' A row in the Deleted state cannot have its current values read or
                        ' written, so the editor is cleared and shows a notice instead, selected
                        ' so that typing replaces it.
                        If editingRow.RowState = DataRowState.Deleted Then
                            Me.ClearEditorContent()
                            Me.txtSubtitleText.Text = "(This subtitle item has been removed)"
                            Me.txtSubtitleText.SelectAll()
                        Else
                            editingRow.Content = Me.GetTrimmedSubtitleContentFromTextBox()
                            ' Committing the single row keeps it Unchanged, like the other commits
                            ' in this class.
                            editingRow.AcceptChanges()
                        End If

                    End If

                Catch ex As ThreadAbortException
                    Throw
                Catch ex As Exception
                    CvLog.RecordMessage(ex, "Error occurred while saving current subtitle item content.", "{1F6E7D09-241D-47a2-80DC-D3E3B914A6D5}")
                Finally
                    'Release the dataset mutex
                    mutMainProcess.ReleaseMutex()
                End Try

            End If

        Catch ex As ThreadAbortException
            Throw
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while saving current subtitle item.", "{00D91163-16BD-415b-90CF-536AE27D2B26}")
        End Try
    End Sub

    ''' <summary>
    ''' Removes selected Subtitleitems in the datagridview
    ''' and save it back to the bound dataset
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RemoveSelectedSubtitleItems()
        Dim ctr As Integer = 0
        Dim intPreviousRemovedIndex As Integer = -1
        Dim intPreviousSelectedCount As Integer = -1
        Try
            ' blUpdatingDataSet keeps this method from running again while it is already removing
            ' rows; the Finally clears the flag even when removal fails.
            If Not Me.blUpdatingDataSet Then
                If mutMainProcess.WaitOne() Then

                    Try

                        Me.blUpdatingDataSet = True
                        ' ctr stays at 0 while removals shrink the selection. If the same
                        ' index comes back with the same selection count, the selection did
                        ' not change after the removal and
                        ' the row now at that index is a different one, so it is skipped and
                        ' ctr moves on. An index of -1 is never removed and is skipped the
                        ' second time it is seen.
                        While ctr < Me.dgvSubtitleItem.SelectedRows.Count
                            Dim removeRowAt As Integer = -1
                            removeRowAt = Me.dgvSubtitleItem.SelectedRows(ctr).Index
                            Dim intSelectedCount As Integer = Me.dgvSubtitleItem.SelectedRows.Count
                            If intPreviousRemovedIndex = removeRowAt And intPreviousSelectedCount = intSelectedCount And Me.dsSubtitle.CvSubtitleItem.Rows.Count >= 1 Then
                                'Don't remove the same index.
                                ctr += 1
                            Else
                                If removeRowAt >= 0 Then
                                    ' RemoveAt takes the row out of the collection at once instead
                                    ' of marking it Deleted, and it uses the grid index as the
                                    ' table index, so grid and table order must match.
                                    Me.dsSubtitle.CvSubtitleItem.Rows.RemoveAt(removeRowAt)
                                End If
                            End If
                            intPreviousRemovedIndex = removeRowAt
                            intPreviousSelectedCount = intSelectedCount
                        End While
                        ' The removals are committed in one step after the loop.
                        Me.dsSubtitle.CvSubtitleItem.AcceptChanges()
                        Me.dgvSubtitleItem.ClearSelection()

                        If (Me.dsSubtitle.CvSubtitleItem.Rows.Count = 0) Then
                            'Change the state back to Add if the user removes the last row.
                            CurrentEditMode = EditMode.Add
                        End If

                    Catch ex As ThreadAbortException
                        Throw
                    Catch ex As Exception
                        CvLog.RecordMessage(ex, "Error occurred while removing selected subtitle items.", "{7CE9E81A-9752-43b2-879E-EEB3F6EB37A5}")

                    Finally
                        Me.blUpdatingDataSet = False
                        mutMainProcess.ReleaseMutex()
                    End Try

                End If
            End If

        Catch ex As ThreadAbortException
            Throw
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while error occurred while removing selected subtitle items.", "{039FF7AB-08F5-45f9-968E-DC65C623B93D}")
        End Try
    End Sub

    ''' <summary>
    ''' Updates the conflict status of each CvSubtitleItemRow in the current bound dataset
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UpdateConflictStatus()
        ' intNumOfConflicts ends as the number of rows marked Conflict: each marked row is counted
        ' once, either during the next row's step or, for the final row, by the last check.
        Dim intNumOfConflicts As Integer = 0
        Dim lpLastItemState As String = String.Empty

        Dim preRow As CvSubtitleSet.CvSubtitleItemRow = Nothing

        Try
            If mutMainProcess.WaitOne() Then

                Try
                    ' The state string is the enum member's name, the same value that
                    ' GetNumberOfConflicts compares against.
                    lpLastItemState = [Enum].GetName(GetType(SubtitleItemState), SubtitleItemState.Conflict)

                    For ctr As Integer = 0 To Me.dsSubtitle.CvSubtitleItem.Rows.Count - 1
                        Dim curRow As CvSubtitleSet.CvSubtitleItemRow = Nothing

                        Try
                            curRow = CType(Me.dsSubtitle.CvSubtitleItem.Rows(ctr), CvSubtitleSet.CvSubtitleItemRow)

                            'Clear the state.
                            curRow.ItemState = String.Empty


                            ' Each row is compared only with the row before it, so the check finds
                            ' overlaps between neighbors and relies on the rows being ordered by
                            ' StartTime; a row that ends exactly when the next one starts is not
                            ' an overlap.
                            If Not preRow Is Nothing Then
                                'Means it now does not reach the last cvsubtitleitem to check.
                                If preRow.EndTime <= curRow.StartTime Then
                                    'No overlap.
                                    If String.Compare(preRow.ItemState, lpLastItemState) = 0 Then
                                        ' The previous row was marked by the pair before it and is
                                        ' counted now, since later steps no longer change it.
                                        ' Example: 0-10, 5-15, 20-30 gives 1 for the overlap of
                                        ' the first two rows, then 1 here for the second row, 2 in
                                        ' total.
                                        intNumOfConflicts += 1
                                    End If
                                Else
                                    'Overlap.
                                    preRow.ItemState = lpLastItemState
                                    ' Both neighbors are marked. This increment stands for the
                                    ' previous row, while the current row is counted on the next
                                    ' step or by the last check. Example: 0-10, 5-15, 12-20 counts
                                    ' 1 at each of the two overlaps and 1 at the last check, 3
                                    ' rows in all.
                                    curRow.ItemState = lpLastItemState
                                    intNumOfConflicts += 1
                                End If

                            End If

                            'Last check
                            If ctr = Me.dsSubtitle.CvSubtitleItem.Rows.Count - 1 And curRow.ItemState = lpLastItemState Then
                                ' The final row has no next step, so it is counted here if it was
                                ' marked.
                                intNumOfConflicts += 1
                            End If
                            'Replace the state. But need to reset it in the next loop.
                            preRow = curRow

                        Catch ex As ThreadAbortException
                            Throw
                        Catch ex As Exception
                            ' A failed row is logged and the scan goes on, with preRow left at the
                            ' last row that was read successfully.
                            CvLog.RecordMessage(ex, "Error occurred while analyzing the conflict subtitle items." & vbCrLf & "Index: " & ctr, "{88A2C71D-B8BF-4e22-AEE5-EB71C4D4F9FF}")
                        End Try
                    Next

                    'Update Conflict Status Information:
                    If intNumOfConflicts > 0 Then
                        ' The count label and the previous/next conflict buttons are shown only
                        ' when some row is marked.
                        lblNumOfConflicts.Text = "Number of Conflicts: " & intNumOfConflicts.ToString
                        lblNumOfConflicts.Visible = True
                        btnPreConflict.Visible = True
                        btnNxtConflict.Visible = True
                    Else
                        lblNumOfConflicts.Text = String.Empty
                        lblNumOfConflicts.Visible = False
                        btnPreConflict.Visible = False
                        btnNxtConflict.Visible = False
                    End If


                Catch ex As ThreadAbortException
                    Throw
                Catch ex As Exception
                    CvLog.RecordMessage(ex, "Error occurred while updating conflict status.", "{2BAA61F0-29A0-4bb9-90F2-DA2CCE70C23E}")
                    'Do not raise error because it will end up with infinite loops.
                Finally
                    mutMainProcess.ReleaseMutex()
                End Try

            End If

        Catch ex As ThreadAbortException
            Throw
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while updating the conflict status.", "{92362621-C21E-4903-9643-BBCED8D1E08D}")
        End Try
    End Sub

    ''' <summary>
    ''' Saves the current subtitle data.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SaveCurrentSubtitleData(ByRef blCancelled As Boolean)
        Dim msgResult As DialogResult = DialogResult.None
        Dim lpDesFilePath As String = String.Empty
        Dim intNumConflict As Integer = 0

        Try
            ' blCancelled becomes True only when a Yes/No/Cancel prompt returns something other
            ' than Yes or No; every other route leaves it False.
            blCancelled = False


            ' The states are set by UpdateConflictStatus, then counted; -1 means the count failed.
            UpdateConflictStatus()
            intNumConflict = GetNumberOfConflicts()

            ' Library records and plain files take different routes. In the library route, any
            ' conflict or counting error blocks saving to the library and only offers a copy
            ' elsewhere.
            If Me.ctrlFile.RecordFromLibrary Then
                'Look for available record in the database.
                'Check if there is conflict first.

                If intNumConflict < 0 Then

                    msgResult = MessageBox.Show(My.Application.Info.Title & " encountered an error while getting number of data conflicts." & vbCrLf & vbCrLf & My.Application.Info.Title & " cannot save your data to library." & vbCrLf & vbCrLf & "Do you want to save the data to some other location instead?", My.Application.Info.Title, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Error, MessageBoxDefaultButton.Button3)

                    ' Yes saves a copy through SaveCurrentSubtitleDataAs with blChangeSource
                    ' False, so the source path stays as it is.
                    If msgResult = DialogResult.Yes Then
                        'Request the file path from user.
                        Me.SaveCurrentSubtitleDataAs(lpDesFilePath, False)
                    ElseIf msgResult = DialogResult.No Then
                        'Do nothing.
                    Else
                        'Do nothing. Cancelled.
                        blCancelled = True
                    End If

                ElseIf intNumConflict = 0 Then
                    ' A new record has no source file yet, so the library path becomes the source
                    ' and the data is saved straight there, and no export prompt follows.
                    If Me.ctrlFile.SourceSubtitleFilePath.Length = 0 Then
                        'From new. But has record in the library. Export current data to the corresponding library file path.
                        Me.ctrlFile.SourceSubtitleFilePath = Me.ctrlFile.RecordSubtitleDataLibraryPath
                        Me.ctrlFile.SaveCurrentSubtitleData()

                    Else
                        'There is no data conflict. Save the current file.
                        Me.ctrlFile.SaveCurrentSubtitleData()

                        'Ask the user wheter they want to export in to library.
                        If String.Compare(Me.ctrlFile.SourceSubtitleFilePath, Me.ctrlFile.RecordSubtitleDataLibraryPath, True) = 0 Then
                            'Don't need to export, as both paths are the same.

                        Else
                            'Both paths are not the same, export?
                            If Me.blAutoExportToLibrary Then
                                ' With auto-export on, the export runs without asking.
                                msgResult = DialogResult.Yes
                            Else
                                msgResult = MessageBox.Show("Current subtitle data hasn't been exported to library yet." & vbCrLf & vbCrLf & "Do you want to export the data now?", My.Application.Info.Title, MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                            End If


                            If msgResult = DialogResult.Yes Then
                                Me.ctrlFile.ExportCurrentSubtitleDataToLibrary()
                            End If

                        End If

                    End If

                Else
                    ' This prompt offers the same choices as the failed-count case above, with a
                    ' message about the conflicts.
                    msgResult = MessageBox.Show(My.Application.Info.Title & " detected there is subtitle data conflict, and cannot save your data to the library." & vbCrLf & vbCrLf & "Please resolve the conflict, and try again." & vbCrLf & vbCrLf & "Do you want to save your data to some other place instead?", My.Application.Info.Title, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button3)

                    If msgResult = DialogResult.Yes Then
                        'Request the file path from user.
                        Me.SaveCurrentSubtitleDataAs(lpDesFilePath, False)
                    ElseIf msgResult = DialogResult.No Then
                        'Do nothing.
                    Else
                        'Do nothing. Cancelled.
                        blCancelled = True
                    End If


                End If

            Else
                'No record in the library. Ordinary procedure will be executed.
                If intNumConflict < 0 Then

                    ' Cancel (Button3) is the default. Yes saves anyway, through the Save dialog
                    ' when no source file exists yet, and that dialog makes the chosen file the
                    ' new source.
                    msgResult = MessageBox.Show(My.Application.Info.Title & " encountered an error while checking subtitle conflict." & vbCrLf & vbCrLf & "Do you still want to save the data?", My.Application.Info.Title, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Error, MessageBoxDefaultButton.Button3)


                    If msgResult = DialogResult.Yes Then
                        If Me.ctrlFile.SourceSubtitleFilePath.Length = 0 Then
                            Me.SaveCurrentSubtitleDataAs(lpDesFilePath, True)
                        Else
                            Me.ctrlFile.SaveCurrentSubtitleData()
                        End If

                    ElseIf msgResult = DialogResult.No Then
                        'Do nothing.
                    Else
                        'Do nothing. Cancelled.
                        blCancelled = True
                    End If


                ElseIf intNumConflict = 0 Then
                    'There is no data conflict. Save the current file.
                    If Me.ctrlFile.SourceSubtitleFilePath.Length = 0 Then
                        Me.SaveCurrentSubtitleDataAs(lpDesFilePath, True)
                    Else
                        Me.ctrlFile.SaveCurrentSubtitleData()
                    End If

                ElseIf intNumConflict > 0 Then
                    ' With conflicts and no file yet, the user can only confirm or drop creating
                    ' one. With an existing file, Yes writes to a new file that becomes the
                    ' source, and No overwrites the current file.
                    If Me.ctrlFile.SourceSubtitleFilePath.Length = 0 Then
                        'Create new File
                        msgResult = MessageBox.Show(My.Application.Info.Title & " detects there is subtitle data conflict." & vbCrLf & vbCrLf & "Do you still want to save it?", My.Application.Info.Title, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button3)

                        If msgResult = DialogResult.Yes Then
                            Me.SaveCurrentSubtitleDataAs(lpDesFilePath, True)
                        ElseIf msgResult = DialogResult.No Then
                            'Do nothing.
                        Else
                            'Do nothing. Cancelled.
                            blCancelled = True
                        End If

                    Else
                        msgResult = MessageBox.Show(My.Application.Info.Title & " detects there is subtitle data conflict." & vbCrLf & vbCrLf & "Do you still want to save it to another file instead?" & vbCrLf & vbCrLf & "Press Yes to save the current data to another file;" & vbCrLf & "No to save the current data to the current file." & vbCrLf & "Cancel to cancel the operation.", My.Application.Info.Title, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button3)

                        If msgResult = DialogResult.Yes Then
                            Me.SaveCurrentSubtitleDataAs(lpDesFilePath, True)
                        ElseIf msgResult = DialogResult.No Then
                            Me.ctrlFile.SaveCurrentSubtitleData()
                        Else
                            'Do nothing. Cancelled.
                            blCancelled = True
                        End If

                    End If
                End If
            End If

            ' This runs after every route that did not throw, including cancelled ones.
            Me.UpdateVideoDetails()

        Catch ex As ThreadAbortException
            Throw
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while saving current subtitle data.", "{9B366329-EFB0-4d16-A629-31A9C8553A5B}")
        End Try
    End Sub

    ''' <summary>
    ''' Save current subtitle item to any location that user specified.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SaveCurrentSubtitleDataAs(ByRef lpDesFilePath As String, ByVal blChangeSource As Boolean)
        Dim opFileDialog As SaveFileDialog = Nothing

        Try

            ' The incoming path is only normalized here. The dialog does not start from it, and
            ' when the dialog is cancelled the caller gets the trimmed value back through ByRef.
            If lpDesFilePath Is Nothing Then
                lpDesFilePath = String.Empty
            Else
                lpDesFilePath = lpDesFilePath.Trim
            End If

            opFileDialog = New SaveFileDialog
            opFileDialog.Filter = FILE_DIALOG_FILTER_SUBTITLE_FILE
            opFileDialog.Title = "Save subtitle data as..."

            If opFileDialog.ShowDialog(Me) = DialogResult.OK Then
                lpDesFilePath = opFileDialog.FileName

                ' With blChangeSource, the chosen file becomes the source, so later plain saves go
                ' there, and UpdateCurrentMovieSubtitleEditEntry runs. Otherwise the data is
                ' written to the chosen file and the source path is left as it was.
                If blChangeSource Then
                    Me.ctrlFile.SourceSubtitleFilePath = lpDesFilePath
                    Me.ctrlFile.SaveCurrentSubtitleData()
                    Me.UpdateCurrentMovieSubtitleEditEntry()
                Else
                    Me.ctrlFile.SaveCurrentSubtitleData(lpDesFilePath)
                End If


            End If

            ' This runs whether or not the dialog was confirmed.
            Me.UpdateVideoDetails()

        Catch ex As ThreadAbortException
            Throw
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while saving current subtitle data as other file." & vbCrLf & "Destination File: " & lpDesFilePath, "{077394ED-1E74-445d-A646-5ED746EB6EAC}")
        Finally
            ' The dialog is disposed even when saving fails.
            If Not opFileDialog Is Nothing Then
                opFileDialog.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Offers recovery when an auto-saved file is left from an earlier session. Yes replaces the
    ''' loaded data with the file's contents and restarts auto-saving; No lets the user copy the
    ''' file elsewhere.
    ''' </summary>
    Private Sub RestoreAutoSavedData()
        Dim msgResult As DialogResult = DialogResult.None
        Dim subtitleDataPath As String = String.Empty

        Dim saveAnotherFileDialog As SaveFileDialog = Nothing

        Try

            'Checks if the autosaved file is still there.
            If Not ctrlFile Is Nothing AndAlso ctrlFile.AutoSavedFilePath.Length <> 0 AndAlso IO.File.Exists(ctrlFile.AutoSavedFilePath) Then
                ' No is the default button, so accepting the prompt as shown keeps the current
                ' data and goes to the copy route.
                msgResult = MessageBox.Show(My.Application.Info.Title & " detects that there is auto-saved file from last operation." & vbCrLf & vbCrLf & "This is probably because the application exited abnormally last time." & vbCrLf & vbCrLf & "Do you want to restore the data from auto-saved file?" & vbCrLf & vbCrLf & "Yes to restore the data;" & vbCrLf & "No to save the auto-saved file from last time to another file.", My.Application.Info.Title, MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button2)

                If msgResult = DialogResult.Yes Then
                    'Clear the current subtitle data and dataset.
                    Me.ctrlFile.ClearSubtitleData()
                    'Restores the data from the autosaved file, and starts the auto save process.
                    Me.ctrlFile.AppendSubtitleData(ctrlFile.AutoSavedFilePath)
                    ' The data is cleared first, so the auto-saved items are appended to an empty
                    ' set rather than to the loaded ones, and only then does auto-saving resume.
                    Me.ctrlFile.StartAutoSaveProcess()

                ElseIf msgResult = DialogResult.No Then

                    MessageBox.Show("The old auto-saved file will be DELETED after this process." & vbCrLf & vbCrLf & "We strongly recommand to save a copy of this file.", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

                    'Save the old auto-saved file to somewhere else.
                    saveAnotherFileDialog = New SaveFileDialog()
                    saveAnotherFileDialog.Filter = FILE_DIALOG_FILTER_SUBTITLE_FILE
                    ' This dialog is shown without an owner window; choosing Cancel ends the
                    ' method without copying.
                    msgResult = saveAnotherFileDialog.ShowDialog()

                    If msgResult = DialogResult.OK Then
                        'When user click okay:
                        Try
                            ' Overwrites any file at the chosen path. A failed copy is logged
                            ' and the user is told where the auto-saved file is.
                            IO.File.Copy(ctrlFile.AutoSavedFilePath, saveAnotherFileDialog.FileName, True)
                        Catch ex As ThreadAbortException
                            Throw
                        Catch ex As Exception
                            CvLog.RecordMessage(ex, "Error occurred while saving the old auto-saved file.", "{7A7E7FBE-F723-4069-88C0-6B1B29B7F862}")
                            MessageBox.Show(My.Application.Info.Title & " cannot save a copy of the old auto-saved file." & vbCrLf & vbCrLf & ex.Message & vbCrLf & vbCrLf & "Auto-saved file: " & ctrlFile.AutoSavedFilePath, My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try

                    End If


                End If
            End If

        Catch ex As ThreadAbortException
            Throw
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while restoring auto saved data.", "{1770D20B-826F-42f2-8BF4-321C973BC955}")
        Finally
            ' Disposing in Finally releases the dialog on every route, including a failed copy.
            If Not saveAnotherFileDialog Is Nothing Then
                saveAnotherFileDialog.Dispose()
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Gets number of conflicts in the loaded subtitle item.
    ''' </summary>
    ''' <returns>
    ''' -1: Cannot find the number of conflict.
    ''' 0: Has no conflict found.
    ''' >0: Number of conflict found.
    ''' </returns>
    ''' <remarks></remarks>
    Private Function GetNumberOfConflicts() As Integer
        Dim numOfConflicts As Integer = 0
        Dim lpLastItemState As String = String.Empty
        Try
            ' Reads the states written by UpdateConflictStatus; the comparison here ignores case,
            ' unlike the case-sensitive one there.
            lpLastItemState = [Enum].GetName(GetType(SubtitleItemState), SubtitleItemState.Conflict)

            For Each cvItemRow As DorvoVel.CvSubtitleSet.CvSubtitleItemRow In Me.dsSubtitle.CvSubtitleItem.Rows
                If String.Compare(cvItemRow.ItemState, lpLastItemState, True) = 0 Then
                    numOfConflicts = numOfConflicts + 1
                End If
            Next
            Return numOfConflicts
        Catch ex As ThreadAbortException
            Throw
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while getting number of conflicts.", "{9B906165-8477-4c88-A93D-2B3F616FA530}")
            ' Any exception while walking the rows, such as a row that cannot be cast or read,
            ' turns the whole result into -1, which SaveCurrentSubtitleData treats as an unknown
            ' count.
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Loads the subtitle file and video named by ctrlFile, picks the edit mode and binds the
    ''' player to the editing UI; UpdatePlaybackUi and Activate run on every route that does not
    ''' throw.
    ''' </summary>
    Private Sub InitializePlayer()

        Try

            ' Without ctrlFile only InitializeParameters runs, and no video is loaded.
            If ctrlFile Is Nothing Then
                'Insufficient parameters are given to this application. Just leave it.
                InitializeParameters()

            ElseIf ctrlFile.SourceVideoPath.Length > 0 AndAlso IO.File.Exists(ctrlFile.SourceVideoPath) Then
                'Check if any previous subtitle data available.
                'If yes, load it.
                If ctrlFile.SourceSubtitleFilePath.Length > 0 AndAlso IO.File.Exists(ctrlFile.SourceSubtitleFilePath) Then
                    'Load the subtitle file.
                    State = "Loading subtitle data..."
                    ' Subtitle data is loaded before the video, so the row count checked below
                    ' already includes it.
                    ctrlFile.LoadCurrentSubtitleData()
                End If

                State = "Loading video..."
                Me.LoadVideo(ctrlFile.SourceVideoPath, Me.ctrlFile.SourceVideoStartSeekingPostion)

                State = "Loading video details..."
                'Call the VideoDetails function to scan the video.
                Me.UpdateVideoDetails()

                ' Add is set first and is replaced with Edit below when a player exists and rows
                ' are loaded.
                Me.CurrentEditMode = EditMode.Add

                ' The rest runs only if loading left a player in cntPlayer; otherwise the form
                ' stays in Add mode with nothing bound.
                If Not Me.cntPlayer Is Nothing Then
                    State = "Analysing subtitle data Status..."

                    'Checking if dataset has any items
                    If Me.dsSubtitle.CvSubtitleItem.Rows.Count = 0 Then
                        'The newly created subtitle data
                        Me.CurrentEditMode = EditMode.Add
                    Else
                        'Reload the stored data but not fully check if there is any conflict, just set the mode.
                        Me.CurrentEditMode = EditMode.Edit
                        ' UpdateCurrentSelection runs only in Edit mode, when there is a row to
                        ' select.
                        Me.UpdateCurrentSelection()

                    End If
                    State = "Initializing player user interface..."
                    ' The parts are bound in this order, and DisposePlayer unbinds the same five
                    ' in reverse.
                    Me.BindPlayerToSubtitleBar()
                    Me.BindPlayerToTrackBar()
                    Me.BindPlayerToDataGridView()
                    Me.BindPlayerToEditingTextBox()
                    Me.BindPlayerToPlaybackController()
                    Me.UpdateMainUiElements(True)

                    ' Or evaluates both properties. For library or CLK records the movie-opening
                    ' menu items are hidden, and Export is shown only when auto-export is off;
                    ' otherwise Export is left as it was.
                    If Me.ctrlFile.RecordFromLibrary Or Me.ctrlFile.IsRecordFromCLK Then
                        miFileOpenMovieFile.Visible = False
                        miFileRecentOpenedMovieFiles.Visible = False
                        miFileSepMovieOpen.Visible = False
                        If Not blAutoExportToLibrary Then
                            miFileExport.Visible = True
                        End If


                    Else
                        miFileOpenMovieFile.Visible = True
                        miFileRecentOpenedMovieFiles.Visible = True
                        miFileSepMovieOpen.Visible = True
                        miFileExport.Visible = False
                    End If
                End If
            Else
                ' Reached when ctrlFile exists but its video path is empty or the file is missing.
                MessageBox.Show("Cannot find movie file." & vbCrLf & vbCrLf & Me.ctrlFile.SourceVideoPath, My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

            End If

            UpdatePlaybackUi()
            Me.Activate()
        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while initializing cntPlayer.", "{95468E62-E6E1-411c-AEAC-B3AAF9C8ED18}")
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Switches to Normal mode before anything is unbound. It then unbinds, clears the subtitle
    ''' data and video path, stores the player's navigation settings and disposes the player.
    ''' </summary>
    Private Sub DisposePlayer()
        Try
            Me.CurrentEditMode = EditMode.Normal

            Me.UnbindPlayerFromPlaybackController()
            Me.UnbindPlayerFromEditingTextBox()
            Me.UnbindPlayerFromDataGridView()
            Me.UnbindPlayerFromTrackBar()
            ' Pending UI messages are processed, and the UI thread then blocks for one second
            ' before the subtitle bar, the first part bound, is unbound.
            Application.DoEvents()
            Thread.Sleep(1000)
            Me.UnbindPlayerFromSubtitleBar()
            Me.ctrlFile.ClearSubtitleData()
            Me.ctrlFile.SourceVideoPath = String.Empty
            If Not cntPlayer Is Nothing Then
                ' Navigation speed, scale and accuracy are read from the player's playback
                ' control, so they are copied into My.Settings before the player is disposed.
                My.Settings.PlaybackNavigationSpeed = cntPlayer.PlaybackControl.NaviSpeed.NavigationSpeed
                My.Settings.PlaybackNavigationSpeedScale = cntPlayer.PlaybackControl.NaviSpeed.NavigationSpeedScale
                My.Settings.PlaybackNavigationAccuracy = cntPlayer.PlaybackControl.NaviSpeed.NavigationAccuracy


                If Not cntPlayer Is Nothing Then
                    cntPlayer.Dispose()

                End If
                ' While cntPlayer is Nothing, SaveNewSubtitleItemIntoDataset creates no rows.
                cntPlayer = Nothing

            End If

            ' The main UI is switched to its no-player state whether or not a player existed.
            UpdateMainUiElements(False)


        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while disposing cntPlayer.", "{FCC806E7-63CF-453c-A72C-AC3A153C8F18}")
        End Try
    End Sub

#End Region

End Class
