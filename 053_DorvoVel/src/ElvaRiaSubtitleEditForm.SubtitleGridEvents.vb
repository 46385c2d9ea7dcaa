' These handlers keep the subtitle grid, its data binding and the media player in step. Clicking,
' pressing or selecting a row seeks the player to that row's start or end time. The context menu
' offers add, insert, remove, playback and time-update commands, and the buttons jump between rows
' in conflict. blSuspendDataGridUpdate is set while the context menu is open and cleared when it
' closes or a cell is pressed, so menu clicks do not move the player. SelectionChanged and the
' menu's Closed handler each hold mutMainProcess while they work.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Threading
Imports System.ComponentModel

Partial Friend Class ElvaRiaSubtitleEditForm
    Inherits System.Windows.Forms.Form

#Region "Declarations"
#Region "Private Members"
#End Region
#End Region

#Region "Class level Methods"
''' <summary>
''' Seeks the player only when exactly one row is selected and the current cell is in the start-time
''' or end-time column; clicks on any other column leave the player where it is.
''' </summary>
Private Sub dgvSubtitleItem_CellClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgvSubtitleItem.CellClick
    Dim myCpRow As CvSubtitleSet.CvSubtitleItemRow = Nothing

    Try
        ' And does not short-circuit, so all three tests run. Header clicks arrive with RowIndex
        ' -1 and are filtered out here before Rows(e.RowIndex) is read.
        If dgvSubtitleItem.SelectedRows.Count = 1 And (e.RowIndex >= 0 And e.RowIndex < dsSubtitle.CvSubtitleItem.Rows.Count) Then
            myCpRow = CType(dsSubtitle.CvSubtitleItem.Rows(e.RowIndex), CvSubtitleSet.CvSubtitleItemRow)

            ' The column is taken from CurrentCell, not e.ColumnIndex, and matched by
            ' DataPropertyName against the typed table's column names.
            If dgvSubtitleItem.CurrentCell.OwningColumn.DataPropertyName = dsSubtitle.CvSubtitleItem.StartTimeStringColumn.ColumnName Then
                cntPlayer.CurrentPositionIn100NanoSec = myCpRow.StartTime
            ElseIf dgvSubtitleItem.CurrentCell.OwningColumn.DataPropertyName = dsSubtitle.CvSubtitleItem.EndTimeStringColumn.ColumnName Then
                cntPlayer.CurrentPositionIn100NanoSec = myCpRow.EndTime
            End If
        End If

    Catch evThdAbort As ThreadAbortException
        ' Rethrown ahead of the general handler so that a thread abort is passed on rather than
        ' logged as an ordinary error.
        Throw evThdAbort

    Catch ex As Exception
        ' Any other failure is logged with a fixed identifier string for this handler, and the
        ' click otherwise has no effect.
        CvLog.RecordMessage(ex, "Error occurred while clicking a cell.", "{EDF8C930-7459-42ba-B343-782F5D9494D6}")
    End Try
End Sub

''' <summary>
''' Draws column headers with a blue gradient and gives every second data row a light cyan
''' background; all other cells get default painting.
''' </summary>
Private Sub dgvSubtitleItem_CellPainting(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellPaintingEventArgs) Handles dgvSubtitleItem.CellPainting
    Try
        ' A negative RowIndex means a column header cell, including the top-left corner cell.
        If e.RowIndex < 0 Then
            ' The Using block disposes both the brush and the StringFormat after each header cell
            ' is drawn; the gradient runs from top to bottom.
            Using brHeader As New Drawing2D.LinearGradientBrush(e.CellBounds, Color.DodgerBlue, Color.DarkBlue, Drawing2D.LinearGradientMode.Vertical), sfHeader As New StringFormat()
                sfHeader.LineAlignment = StringAlignment.Center
                e.Graphics.FillRectangle(brHeader, e.CellBounds)
                ' Only vertical centring is set, so header text keeps the default left alignment.
                e.Graphics.DrawString(CType(e.FormattedValue, String), e.CellStyle.Font, Brushes.White, CType(e.CellBounds, RectangleF), sfHeader)
            End Using
            ' Marking the event handled stops the grid from painting its default header over the
            ' gradient.
            e.Handled = True
        ElseIf (e.RowIndex Mod 2 = 1) AndAlso ((e.State And DataGridViewElementStates.Selected) = 0) AndAlso e.ColumnIndex >= 0 Then

            ' Applies to odd row indexes (1, 3, 5 …) that are not selected and are not row-header
            ' cells; selected rows keep the grid's selection colour.
            e.Graphics.FillRectangle(Brushes.LightCyan, e.CellBounds)
            ' The background is already filled, so only the border and content parts are painted
            ' on top; painting the background part would hide the cyan.
            e.Paint(e.CellBounds, DataGridViewPaintParts.Border)
            e.PaintContent(e.CellBounds)

            e.Handled = True
        End If
    Catch ex As Exception
        ' Painting errors go to the console rather than CvLog.
        Console.WriteLine(ex.ToString)
    End Try
End Sub

''' <summary>
''' When the current row changes, this hides the editing box, stops section playback, seeks the
''' player to the row's start time and refreshes the editor text, all while holding mutMainProcess.
''' </summary>
Private Sub dgSubtitleItem_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgvSubtitleItem.SelectionChanged
    Dim cmForm As CurrencyManager = Nothing
    Dim myCpRow As CvSubtitleSet.CvSubtitleItemRow = Nothing

    Try
        ' Skipped when there is no player or while either suspend flag is set, for example while
        ' the context menu is open.
        If Not (cntPlayer Is Nothing Or blSuspendUiUpdate Or blSuspendDataGridUpdate) AndAlso Not (dgvSubtitleItem.CurrentCell Is Nothing) AndAlso dgvSubtitleItem.CurrentCell.RowIndex < dsSubtitle.CvSubtitleItem.Rows.Count Then

            ' WaitOne has no timeout, so this blocks until the mutex is free. Each successful wait
            ' is paired with the ReleaseMutex in the Finally below.
            If mutMainProcess.WaitOne() Then
                Try
                    HindEditingTextBox()

                    cmForm = CType(BindingContext(dsSubtitle, dsSubtitle.CvSubtitleItem.TableName), CurrencyManager)

                    ' The binding position is range-checked here, but the row itself is read
                    ' through the grid's current cell index.
                    If Not (cmForm.Position < 0 Or cmForm.Position >= dsSubtitle.CvSubtitleItem.Rows.Count) Then
                        myCpRow = CType(dsSubtitle.CvSubtitleItem.Rows(dgvSubtitleItem.CurrentCell.RowIndex), CvSubtitleSet.CvSubtitleItemRow)

                        ' Fields of a deleted DataRow cannot be read, so a deleted row is left
                        ' alone.
                        If myCpRow.RowState = DataRowState.Deleted Then

                        Else
                            StopPlayingSelectedSection()

                            cntPlayer.CurrentPositionIn100NanoSec = myCpRow.StartTime

                            ' A stopped player is moved to Paused after the seek.
                            ' cmsSubtitleItem_Opening offers Play From Here only when the player
                            ' is paused.
                            If cntPlayer.State = PlayerControl.CvPlayer.PlayerState.Stopped Then
                                cntPlayer.Pause()
                            End If

                            UpdateEditorText()
                        End If

                    End If

                Catch evThdAbort As ThreadAbortException
                    Throw evThdAbort

                Catch exp As Exception
                    CvLog.RecordMessage(exp, "Error occurred while handling current cell item changed event.", "{70232718-F5AD-4ee4-9F56-623B6E821202}")

                Finally
                    ' Released in Finally so that an exception in the body cannot leave the mutex
                    ' held.
                    mutMainProcess.ReleaseMutex()
                End Try
            End If
        End If

    Catch evThdAbort As ThreadAbortException
        Throw evThdAbort

    Catch exp As Exception
        CvLog.RecordMessage(exp, "Error occurred while handling current cell item changed event.", "{91985530-0B6F-4752-8F87-85B2B6AE8287}")
    End Try
End Sub

Private Sub dgSubtitleItem_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles dgvSubtitleItem.KeyDown
End Sub

''' <summary>
''' The whole change in grid width goes to the subtitle text column. Example: the grid grows from
''' 600 to 750, so the text column widens by 150 and 750 is stored for the next resize. If setting
''' the width throws, the stored width is not updated.
''' </summary>
Private Sub dgSubtitleItem_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgvSubtitleItem.Resize
    Try
        dgvSubtitleColSubtitleText.Width += dgvSubtitleItem.Width - intOrgDataGridWidth
        intOrgDataGridWidth = dgvSubtitleItem.Width

    Catch exp As Exception
        CvLog.RecordMessage(exp, "Error occurred while resizing the subtitle datatable.", "{6FB29FFB-00C8-4b23-A54B-A1FB81A0F820}")
    End Try
End Sub

Private Sub dgSubtitleItem_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgvSubtitleItem.Enter
End Sub

Private Sub dgSubtitleItem_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgvSubtitleItem.Leave
End Sub

Private Sub dgSubtitleItem_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgvSubtitleItem.GotFocus
End Sub

Private Sub dgSubtitleItem_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgvSubtitleItem.LostFocus
End Sub

Private Sub dgSubtitleItem_CellMouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles dgvSubtitleItem.CellMouseUp
End Sub

Private Sub dgSubtitleItem_CellMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles dgvSubtitleItem.CellMouseClick
End Sub

''' <summary>
''' A press on a row clears the menu suspend flag, switches to edit mode, pauses playback, and moves
''' the binding position and current cell to that row.
''' </summary>
Private Sub dgSubtitleItem_CellMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles dgvSubtitleItem.CellMouseDown
    Dim intColumnIndex As Integer = 0
    Dim intRowIndex As Integer = 0
    Dim cmForm As CurrencyManager = Nothing

    Try
        If Not cntPlayer Is Nothing Then
            ' Cleared so that the SelectionChanged that follows is allowed to move the player
            ' again.
            blSuspendDataGridUpdate = False
            CurrentEditMode = EditMode.Edit

            cmForm = CType(BindingContext(dsSubtitle, dsSubtitle.CvSubtitleItem.TableName), CurrencyManager)

            ' Only a playing player is paused; a stopped or paused player is left as it is.
            If cntPlayer.State = PlayerControl.CvPlayer.PlayerState.Playing Then
                cntPlayer.Pause()
            End If

            If dgvSubtitleItem.SelectedRows.Count = 1 Then
                intRowIndex = e.RowIndex
                If intRowIndex >= 0 And intRowIndex < dsSubtitle.CvSubtitleItem.Rows.Count Then
                    cmForm.Position = e.RowIndex

                    intColumnIndex = e.ColumnIndex
                    ' A press on the row header has ColumnIndex -1, so column 2 is used as the
                    ' current cell instead.
                    If intColumnIndex < 0 Then
                        intColumnIndex = 2
                    End If

                    ' The current cell and the selected row are set to match the binding position
                    ' that was just assigned.
                    dgvSubtitleItem.CurrentCell = dgvSubtitleItem.Item(intColumnIndex, intRowIndex)
                    dgvSubtitleItem.Rows(cmForm.Position).Selected = True
                End If
            End If
        End If

    Catch evThdAbort As ThreadAbortException
        Throw evThdAbort

    Catch ex As Exception
        CvLog.RecordMessage(ex, "Error occurred while handling CellMouseDown event.", "{5CE82BED-4E8D-43d2-92A2-02CC857D47CF}")
    End Try
End Sub

Private Sub dgSubtitleItem_CellContentClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgvSubtitleItem.CellContentClick
End Sub

Private Sub dgSubtitleItem_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgvSubtitleItem.DoubleClick
End Sub

''' <summary>
''' Double-clicking cell content in a time column opens time editing for that field; other columns
''' are ignored. As in CellClick, the column comes from CurrentCell.
''' </summary>
Private Sub dgvSubtitleItem_CellContentDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgvSubtitleItem.CellContentDoubleClick
    Try
        If dgvSubtitleItem.CurrentCell.OwningColumn.DataPropertyName = dsSubtitle.CvSubtitleItem.StartTimeStringColumn.ColumnName Then
            SwitchTimeEdit(EditField.StartTime)
        ElseIf dgvSubtitleItem.CurrentCell.OwningColumn.DataPropertyName = dsSubtitle.CvSubtitleItem.EndTimeStringColumn.ColumnName Then
            SwitchTimeEdit(EditField.EndTime)
        End If

    Catch evThdAbort As ThreadAbortException
        Throw evThdAbort

    Catch ex As Exception
        CvLog.RecordMessage(ex, "Error occurred while doulbe click a cell content.", "{9E56CE6A-DBEC-4be4-B2EE-BE262F66C44C}")
    End Try
End Sub


''' <summary>
''' Sets blSuspendDataGridUpdate for as long as the menu is open; the Closed handler clears it. Menu
''' items are then shown or hidden according to the binding position, the selected row count, the
''' player state and the current cell.
''' </summary>
Private Sub cmsSubtitleItem_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles cmsSubtitleItem.Opening
    Dim cmForm As CurrencyManager = Nothing

    Try
        blSuspendDataGridUpdate = True

        cmForm = CType(BindingContext(dsSubtitle, dsSubtitle.CvSubtitleItem.TableName), CurrencyManager)
        ' A position of -1 means there is no current row, so only Add is shown.
        If cmForm.Position = -1 Then
            cmsSubtitleItemAdd.Visible = True
            cmsSubtitleItemInsert.Visible = False
            cmsSubtitleItemRemove.Visible = False

        ElseIf cmForm.Position > dsSubtitle.CvSubtitleItem.Rows.Count - 1 Then
            cmsSubtitleItemAdd.Visible = True
            cmsSubtitleItemInsert.Visible = False
            cmsSubtitleItemRemove.Visible = False

        Else
            ' With a valid position: no selection shows only Add; one selected row shows Add,
            ' Insert and Remove; several selected rows show Add and Remove but not Insert.
            If dgvSubtitleItem.SelectedRows.Count = 0 Then
                cmsSubtitleItemAdd.Visible = True
                cmsSubtitleItemInsert.Visible = False
                cmsSubtitleItemRemove.Visible = False

            ElseIf dgvSubtitleItem.SelectedRows.Count = 1 Then
                ' The update-time item's final visibility is decided again further down from the
                ' current cell.
                cmsSubtitleItemUpdateTimeWithCurrent.Visible = True
                cmsSubtitleItemAdd.Visible = True
                cmsSubtitleItemInsert.Visible = True
                cmsSubtitleItemRemove.Visible = True

            ElseIf dgvSubtitleItem.SelectedRows.Count > 1 Then
                cmsSubtitleItemAdd.Visible = True
                cmsSubtitleItemInsert.Visible = False
                cmsSubtitleItemRemove.Visible = True

                ' Walks SelectedRows in order and checks that each index differs from the previous
                ' one by exactly 1 in either direction. Example: 3,4,5 counts as continuous, but
                ' 3,5 does not.
                Dim intPreviousSelectedRow As Integer = -1
                Dim cpRow As DataGridViewRow = Nothing
                Dim blIsContinuousSelection As Boolean = True

                Try
                    For intIndex As Integer = 0 To dgvSubtitleItem.SelectedRows.Count - 1
                        cpRow = Nothing
                        cpRow = dgvSubtitleItem.SelectedRows(intIndex)
                        If intPreviousSelectedRow <> -1 AndAlso Not (cpRow.Index = intPreviousSelectedRow + 1 Or cpRow.Index = intPreviousSelectedRow - 1) Then
                            blIsContinuousSelection = False
                        End If
                        intPreviousSelectedRow = cpRow.Index
                        ' Stops at the first gap, leaving blIsContinuousSelection False.
                        If Not blIsContinuousSelection Then
                            Exit For
                        End If
                    Next intIndex

                Catch evThdAbort As ThreadAbortException
                    Throw evThdAbort

                Catch ex As Exception
                    CvLog.RecordMessage(ex, "Error occurred while checking if the selection are continuous.", "{4E06A988-58C7-4438-AF28-59507034BF12}")
                End Try
            End If
        End If

        ' Play From Here and its separator appear only when the player is paused and exactly one
        ' row is selected.
        If Not cntPlayer Is Nothing Then
            If cntPlayer.State = PlayerControl.CvPlayer.PlayerState.Paused Then
                If dgvSubtitleItem.SelectedRows.Count = 1 Then
                    cmsSubtitleItemPlayFromHere.Visible = True
                    cmsSubtitleItemSepPlayback.Visible = True
                Else
                    cmsSubtitleItemPlayFromHere.Visible = False
                    cmsSubtitleItemSepPlayback.Visible = False
                End If
            Else
                cmsSubtitleItemPlayFromHere.Visible = False
                cmsSubtitleItemSepPlayback.Visible = False
            End If
        End If

        ' Updating a time from the player is offered only when the current cell is in column 0 or
        ' 1 of an existing row. Example: a current cell in column 2 hides the item.
        If dgvSubtitleItem.CurrentCell Is Nothing Then
            cmsSubtitleItemUpdateTimeWithCurrent.Visible = False
            cmsSubtitleItemSepUpdateTime.Visible = False
        Else
            If dgvSubtitleItem.CurrentCell.RowIndex < 0 Or dgvSubtitleItem.CurrentCell.RowIndex >= dsSubtitle.CvSubtitleItem.Rows.Count Then
                cmsSubtitleItemUpdateTimeWithCurrent.Visible = False
                cmsSubtitleItemSepUpdateTime.Visible = False
            ElseIf dgvSubtitleItem.CurrentCell.ColumnIndex < 0 Or dgvSubtitleItem.CurrentCell.ColumnIndex >= 2 Then
                cmsSubtitleItemUpdateTimeWithCurrent.Visible = False
                cmsSubtitleItemSepUpdateTime.Visible = False
            Else
                cmsSubtitleItemUpdateTimeWithCurrent.Visible = True
                cmsSubtitleItemSepUpdateTime.Visible = True
            End If
        End If

    Catch evThdAbort As ThreadAbortException
        Throw evThdAbort

    Catch ex As Exception
        CvLog.RecordMessage(ex, "Error occurred while handling subtitle context menu openning event.", "{C1660F8C-C033-4809-A5D0-39014E2E431C}")
    End Try
End Sub

''' <summary>
''' Clears the menu suspend flag under mutMainProcess, so selection changes can seek the player
''' again.
''' </summary>
Private Sub cmsSubtitleItem_Closed(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripDropDownClosedEventArgs) Handles cmsSubtitleItem.Closed
    Try
        If mutMainProcess.WaitOne() Then
            Try
                blSuspendDataGridUpdate = False

            Catch evThdAbort As ThreadAbortException
                Throw evThdAbort

            Catch ex As Exception
                CvLog.RecordMessage(ex, "Error occurred when subtitle item context menu closed.", "{1AB03E14-014F-4d21-B300-7CBD614394FF}")

            Finally
                mutMainProcess.ReleaseMutex()
            End Try
        End If

    Catch evThdAbort As ThreadAbortException
        Throw evThdAbort

    Catch ex As Exception
        CvLog.RecordMessage(ex, "Error occurred when subtitle item context menu closed.", "{9F720451-B73E-40b5-8552-9A53E9C948A1}")
    End Try
End Sub

Private Sub cmsPlayFromHere_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmsSubtitleItemPlayFromHere.Click
    Try
        ' Does nothing when there is no player or it is already playing. Otherwise section
        ' playback is stopped and the player plays from its current position.
        If Not cntPlayer Is Nothing AndAlso Not cntPlayer.State = PlayerControl.CvPlayer.PlayerState.Playing Then
            StopPlayingSelectedSection()
            cntPlayer.Play()
        End If

    Catch evThdAbort As ThreadAbortException
        Throw evThdAbort

    Catch ex As Exception
        CvLog.RecordMessage(ex, "Error occurred while play from here event.", "{4B751D5F-3A94-4ff8-832F-E59404A4B66F}")
    End Try
End Sub

Private Sub cmsSubtitleItemPlayThisSectionOnly_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmsSubtitleItemPlayCurrentSectionOnly.Click
    Try
        ' Edit mode is set before section playback starts.
        CurrentEditMode = EditMode.Edit
        StartPlayingCurrentSection()

    Catch evThdAbort As ThreadAbortException
        Throw evThdAbort

    Catch ex As Exception
        CvLog.RecordMessage(ex, "Error occurred while start to play the selected section.", "{38F53FDF-F08D-4da5-8D6D-757DF4D5C2C5}")
    End Try
End Sub

''' <summary>
''' Copies the player position into the start or end time of the current row, then moves the
''' neighbouring row's boundary so the two do not overlap.
''' </summary>
Private Sub cmsSubtitleItemUpdateTimeWithCurrent_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmsSubtitleItemUpdateTimeWithCurrent.Click
    Dim cpRowPrevious As CvSubtitleSet.CvSubtitleItemRow = Nothing
    Dim cpRowCurrent As CvSubtitleSet.CvSubtitleItemRow = Nothing
    Dim cpRowNext As CvSubtitleSet.CvSubtitleItemRow = Nothing

    Try
        If dgvSubtitleItem.SelectedRows.Count = 1 Then
            If dgvSubtitleItem.CurrentCell.OwningColumn.DataPropertyName = dsSubtitle.CvSubtitleItem.StartTimeStringColumn.ColumnName Then

                cpRowCurrent = CType(dsSubtitle.CvSubtitleItem.Rows(dgvSubtitleItem.CurrentCell.RowIndex), CvSubtitleSet.CvSubtitleItemRow)
                ' Example: the new start is 50,000,000 (in 100 ns units) and the previous row ends
                ' at 60,000,000, so the previous end is cut back to 50,000,000.
                cpRowCurrent.StartTime = cntPlayer.CurrentPositionIn100NanoSec

                If dgvSubtitleItem.CurrentCell.RowIndex > 0 Then
                    cpRowPrevious = CType(dsSubtitle.CvSubtitleItem.Rows(dgvSubtitleItem.CurrentCell.RowIndex - 1), CvSubtitleSet.CvSubtitleItemRow)
                    If cpRowPrevious.EndTime > cpRowCurrent.StartTime Then
                        cpRowPrevious.EndTime = cpRowCurrent.StartTime
                    End If
                End If
                ' AcceptChanges commits pending changes across the whole dataset, not just these
                ' rows, and marks them Unchanged.
                dsSubtitle.AcceptChanges()

            ElseIf dgvSubtitleItem.CurrentCell.OwningColumn.DataPropertyName = dsSubtitle.CvSubtitleItem.EndTimeStringColumn.ColumnName Then

                cpRowCurrent = CType(dsSubtitle.CvSubtitleItem.Rows(dgvSubtitleItem.CurrentCell.RowIndex), CvSubtitleSet.CvSubtitleItemRow)
                cpRowCurrent.EndTime = cntPlayer.CurrentPositionIn100NanoSec

                ' Example: the new end is 80,000,000 and the next row starts at 70,000,000, so the
                ' next start moves up to 80,000,000. The last row has no next row to adjust.
                If (dgvSubtitleItem.CurrentCell.RowIndex + 1) < dsSubtitle.CvSubtitleItem.Rows.Count Then
                    cpRowNext = CType(dsSubtitle.CvSubtitleItem.Rows(dgvSubtitleItem.CurrentCell.RowIndex + 1), CvSubtitleSet.CvSubtitleItemRow)
                    If cpRowCurrent.EndTime > cpRowNext.StartTime Then
                        cpRowNext.StartTime = cpRowCurrent.EndTime
                    End If
                End If
                dsSubtitle.AcceptChanges()
            End If
        End If

    Catch evThdAbort As ThreadAbortException
        Throw evThdAbort

    Catch ex As Exception
        CvLog.RecordMessage(ex, "Error occurred while updating time with current time.", "{0796D9F1-8837-4e3e-A7D6-D81D4EB26588}")
    End Try
End Sub

Private Sub cmsSubtitleItemAdd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmsSubtitleItemAdd.Click
    Try
        ' The flag stays set while CurrentEditMode is assigned, so SelectionChanged skips any grid
        ' changes in that window, and a call made during it does nothing.
        If Not blSuspendUiUpdate Then
            blSuspendUiUpdate = True
            CurrentEditMode = EditMode.Add
            blSuspendUiUpdate = False
        End If

    Catch evThdAbort As ThreadAbortException
        Throw evThdAbort

    Catch ex As Exception
        CvLog.RecordMessage(ex, "Error occurred while adding new item.", "{09FA7830-0986-4680-A873-1A6E7CF43BB3}")
    End Try
End Sub

Private Sub cmsSubtitleItemSplit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmsSubtitleItemSplit.Click
End Sub

Private Sub cmsSubtitleItemMerge_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmsSubtitleItemMerge.Click
End Sub

Private Sub cmsSubtitleItemRemove_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmsSubtitleItemRemove.Click
    ' Unlike the other menu handlers, this has no exception handling of its own.
    OnRemoveSelectedSubtitleItems()
End Sub

Private Sub cmsSubtitleItemInsert_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmsSubtitleItemInsert.Click
    Try
        InsertNewSubtitleItem()

    Catch evThdAbort As ThreadAbortException
        Throw evThdAbort

    Catch ex As Exception
        CvLog.RecordMessage(ex, "Error occurred while inserting a new subtitle item.", "{9D0F0477-7879-4027-8B80-3F6872844515}")
    End Try
End Sub

''' <summary>
''' Searches backward from the row before the binding position for a row whose ItemState equals the
''' name of SubtitleItemState.Conflict, then makes it the only selected row. If no row matches,
''' nothing changes.
''' </summary>
Private Sub btnPreConflict_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPreConflict.Click
    Dim cmForm As CurrencyManager = Nothing

    Try
        cmForm = CType(BindingContext(dsSubtitle, dsSubtitle.CvSubtitleItem.TableName), CurrencyManager)

        ' When the position is 0 or -1, the range is empty and the loop does not run.
        For intIndex As Integer = cmForm.Position - 1 To 0 Step -1
            Try
                If intIndex >= 0 And intIndex < dsSubtitle.CvSubtitleItem.Rows.Count Then
                    ' The compare is case-sensitive, and 0 means the strings are equal.
                    If String.Compare(CType(dsSubtitle.CvSubtitleItem.Rows(intIndex), CvSubtitleSet.CvSubtitleItemRow).ItemState, [Enum].GetName(GetType(SubtitleItemState), SubtitleItemState.Conflict)) = 0 Then
                        cmForm.Position = intIndex
                        dgvSubtitleItem.ClearSelection()
                        dgvSubtitleItem.Rows(intIndex).Selected = True
                        Exit For
                    End If
                End If

            Catch evThdAbort As ThreadAbortException
                Throw evThdAbort

            Catch ex As Exception
                ' A failure on one row is logged with its index, and the search moves on to the
                ' next row.
                CvLog.RecordMessage(ex, "Error occurred while going to the previous subtitle item." & vbCrLf & _
                                        "Index: " & intIndex, "{43643E84-147F-4a97-8FE9-3425EC14676E}")
            End Try
        Next intIndex

    Catch evThdAbort As ThreadAbortException
        Throw evThdAbort

    Catch ex As Exception
        CvLog.RecordMessage(ex, "Error occurred while going to the previous conflict subtitle row.", "{3C143381-4650-4976-AF31-979127CF1283}")
    End Try
End Sub

''' <summary>
''' Searches forward from the row after the binding position; with position -1 the search starts at
''' row 0.
''' </summary>
Private Sub btnNxtConflict_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnNxtConflict.Click
    Dim cmForm As CurrencyManager = Nothing

    Try
        cmForm = CType(BindingContext(dsSubtitle, dsSubtitle.CvSubtitleItem.TableName), CurrencyManager)

        For intIndex As Integer = cmForm.Position + 1 To dsSubtitle.CvSubtitleItem.Rows.Count - 1
            Try
                If intIndex >= 0 And intIndex < dsSubtitle.CvSubtitleItem.Rows.Count Then
                    If String.Compare(CType(dsSubtitle.CvSubtitleItem.Rows(intIndex), CvSubtitleSet.CvSubtitleItemRow).ItemState, [Enum].GetName(GetType(SubtitleItemState), SubtitleItemState.Conflict)) = 0 Then
                        cmForm.Position = intIndex
                        dgvSubtitleItem.ClearSelection()
                        dgvSubtitleItem.Rows(intIndex).Selected = True
                        Exit For
                    End If
                End If

            Catch evThdAbort As ThreadAbortException
                Throw evThdAbort

            Catch ex As Exception
                CvLog.RecordMessage(ex, "Error occurred while going to the previous subtitle item." & vbCrLf & _
                                        "Index: " & intIndex, "{43643E84-147F-4a97-8FE9-3425EC14676E}")
            End Try
        Next intIndex

    Catch evThdAbort As ThreadAbortException
        Throw evThdAbort

    Catch ex As Exception
        CvLog.RecordMessage(ex, "Error occurred while going to the next conflict subtitle row.", "{88922900-EE99-49f7-9363-FF132D9A3671}")
    End Try
End Sub

''' <summary>
''' Passes the checkbox state to ctrlPlayback. When checking the box while the player is not
''' playing, the player is moved into the selected section and started; unchecking only updates the
''' setting.
''' </summary>
Private Sub chkRepeatPlaybackSelectedSection_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkRepeatPlaybackSelectedSection.CheckedChanged
    Try
        ctrlPlayback.RepeatSelectedSection = chkRepeatPlaybackSelectedSection.Checked

        If chkRepeatPlaybackSelectedSection.Checked AndAlso cntPlayer.State <> PlayerControl.CvPlayer.PlayerState.Playing Then
            ' The section is half-open. Example: start 10,000,000 and length 20,000,000 cover
            ' positions 10,000,000 up to but not including 30,000,000, so a position of 30,000,000
            ' is moved back to 10,000,000.
            If (cntPlayer.CurrentPositionIn100NanoSec < ctrlPlayback.SelectedSectionStart Or cntPlayer.CurrentPositionIn100NanoSec >= ctrlPlayback.SelectedSectionStart + ctrlPlayback.SelectedSectionLength) Then
                cntPlayer.CurrentPositionIn100NanoSec = ctrlPlayback.SelectedSectionStart
            End If

            cntPlayer.Play()
        End If

    Catch evThdAbort As ThreadAbortException
        Throw evThdAbort

    Catch ex As Exception
        CvLog.RecordMessage(ex, "Error occurred while changing the repeat playback selected section option.", "{92E470E0-E865-4b9a-B6EC-61C370126FC0}")
    End Try
End Sub
#End Region

End Class
