' Keeps the video editor's chapter splits in step across three views: chapterRefTimes, a sorted
' list of ref times whose neighbouring pairs bound each chapter; one ListView row per chapter; and
' thin marker labels over the position slider. Auto segmenting the whole timeline or one chapter,
' inserting a split and merging all change chapterRefTimes first. A Display method then rebuilds
' or patches the rows, carries tick states over to the new row indexes and re-adds the markers,
' and the Rename methods renumber checked rows and blank unchecked ones. Custom names are looked
' up by a chapter's start time, so they follow a chapter when rows shift. The same partial class
' also maps slider drags to seeks for the whole video and for the current chapter, builds fade-in
' frames for the navigation buttons, toggles play and pause, and handles splitting and unloading.
Imports Microsoft.Win32
Imports System.ServiceProcess.ServiceController
Imports System.ServiceProcess

Imports ElvaRia.DVDRIP.Base
Imports ElvaRia.Components.MediaEditor

Imports ElvaRia.Base.Common
Imports CaptureAndConvert
Imports CaptureAndConvert.ElvaRiaEditPlayer
Imports ElvaRia.Components.DVRUtility
Imports DigitalVideoRecorder.HelpFunction
Imports UploadTool
Imports System.Collections.Generic

Imports System.Threading
Imports ElvaRia.Components.CommonFolder
Imports ElvaRia.Components.Configuration
Imports CVSubtitle = CaptureAndConvert.ElvaRiaEditPlayer.Subtitle

Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports DigitalVideoRecorder.VideoEditFormForDirectShow


Partial Public Class VideoEditFormForDirectShow
    Inherits System.Windows.Forms.Form

#Region "Members"

#End Region

#Region "Controls"



    'advanced

    'video preview
#End Region

#Region "Advanced Mode Settings Functions..."
    ''' <summary>
    ''' Patches the list after one new split time has been added to chapterRefTimes and sorted into
    ''' position index. The row before that index is cut short to end at the new time, and a new
    ''' checked row is inserted from the new time to the next one. For example, with times 0, 100
    ''' and 500 and 300 added, sorting gives 0, 100, 300, 500 with index 2, so row 1 now ends at 300
    ''' and a new row 2 spans 300 to 500.
    ''' </summary>
    Private Sub DisplayInsertedChapterSplit(ByVal index As Integer)

        ' Sorting first keeps each pair chapterRefTimes(k) and chapterRefTimes(k + 1) in time
        ' order, and every row's start and end below depend on that order.
        chapterRefTimes.Sort()

        ListViewChapterSplitTimes.SuspendLayout()

        ' Cleared before this method sets Checked on any row, so the change is marked as not
        ' coming from a user click on the box.
        userClickedChapterSplitBox = False
        ' Row index - 1 is the chapter that the new time falls inside, so its end columns move to
        ' the new split. Sub-items run: name, start ref time, end ref time, start as text, end as
        ' text.
        Dim lvi As ListViewItem = ListViewChapterSplitTimes.Items(index - 1)

        lvi.SubItems(2).Text = chapterRefTimes(index).ToString
        lvi.SubItems(4).Text = TimeNotation(chapterRefTimes(index))
        ' The new row takes its start from the inserted time and its end from the following entry.
        ' It is checked so it counts as a chapter, and its Tag holds a 1-based number.
        ListViewChapterSplitTimes.Items.Insert(index, "Chapter " + (index + 1).ToString)
        ListViewChapterSplitTimes.Items(index).SubItems.Add(chapterRefTimes(index).ToString())
        ListViewChapterSplitTimes.Items(index).SubItems.Add(chapterRefTimes(index + 1).ToString())

        ListViewChapterSplitTimes.Items(index).SubItems.Add(TimeNotation(chapterRefTimes(index)))
        ListViewChapterSplitTimes.Items(index).SubItems.Add(TimeNotation(chapterRefTimes(index + 1)))
        ListViewChapterSplitTimes.Items(index).Checked = True
        ListViewChapterSplitTimes.Items(index).Tag = index + 1
        ' Renumbers every row in one pass, with i counting only checked rows. Unchecked rows get a
        ' blank name and use up no number, while custom-named rows keep their name but still
        ' advance the count if checked. For example, ticks on, off, on give Chapter 1, blank,
        ' Chapter 2.
        Dim i As Integer = 1
        For Each lvi In ListViewChapterSplitTimes.Items
            If IsCustomNamed(lvi.Index) = True Then
                lvi.SubItems(0).Text = GetCustomName(lvi.Index)
            Else
                If lvi.Checked = True Then
                    lvi.SubItems(0).Text = "Chapter " + i.ToString
                Else
                    lvi.SubItems(0).Text = ""
                End If
            End If
            If lvi.Checked Then
                i += 1
            End If
        Next

        ProcessSubtitlesInfo(chapterRefTimes)

        ListViewChapterSplitTimes.ResumeLayout()

        If (index <= 0) Then
            Return
        End If

        ' Only a split after the start of the video gets a marker on the slider, because time 0 is
        ' the slider's left edge.
        Dim splitPointRerTime As Long = chapterRefTimes(index)
        AddSplitLabel(splitPointRerTime)

    End Sub

    ''' <summary>
    ''' Rebuilds every row after AutoInsertSplitsIntoAChapter has put numOfChapters - 1 new times
    ''' inside row lviIndex, so that row became numOfChapters rows. Tick states are read before the
    ''' list is cleared and mapped onto the new rows. Rows before lviIndex keep their own tick, the
    ''' new pieces are all checked, and later rows take the tick of the old row numOfChapters - 1
    ''' places earlier.
    ''' </summary>
    Private Sub DisplayChapterSplitsAfterAutoSegment(ByVal lviIndex As Integer, ByVal numOfChapters As Integer)

        Dim i As Integer = 0
        ' Snapshot of the old ticks by old row index (1 is checked, 0 is not). It is needed
        ' because clearing the list below loses them.
        Dim tickStatusList As New List(Of Integer)(ListViewChapterSplitTimes.Items.Count)
        For Each lvi As ListViewItem In ListViewChapterSplitTimes.Items
            If lvi.Checked = False Then
                tickStatusList.Add(0)
            Else
                tickStatusList.Add(1)
            End If
        Next

        ListViewChapterSplitTimes.SuspendLayout()
        ListViewChapterSplitTimes.Items.Clear()
        'remove all split markers on the video slider.
        RemoveSplitLabels()

        ' One row is built per neighbouring pair of times, so there are Count - 1 rows. A marker
        ' is re-added for each row's start except the first.
        While i < chapterRefTimes.Count - 1
            Dim custom_name As String
            If IsCustomNamed(i) = True Then
                ' Custom names are found in customNamedItems by the row's start time, not by row
                ' index, so a name stays with its chapter when rows shift.
                custom_name = Convert.ToString(customNamedItems(chapterRefTimes(i)))
            Else
                custom_name = "Chapter " & (i + 1)
            End If
            ListViewChapterSplitTimes.Items.Add(custom_name)
            ListViewChapterSplitTimes.Items(i).SubItems.Add(chapterRefTimes(i).ToString())
            ListViewChapterSplitTimes.Items(i).SubItems.Add(chapterRefTimes(i + 1).ToString())
            ListViewChapterSplitTimes.Items(i).SubItems.Add(TimeNotation(chapterRefTimes(i)))
            ListViewChapterSplitTimes.Items(i).SubItems.Add(TimeNotation(chapterRefTimes(i + 1)))
            ListViewChapterSplitTimes.Items(i).Tag = i + 1
            userClickedChapterSplitBox = False
            ' Worked case: four old rows with row 1 split into three (numOfChapters 3) give six
            ' rows. Rows 1 to 3 are the new pieces, and new rows 4 and 5 read the ticks of old
            ' rows 2 and 3 through i - 2.
            If (i >= lviIndex + numOfChapters) Then
                If tickStatusList(i - (numOfChapters - 1)) = 0 Then
                    ListViewChapterSplitTimes.Items(i).Checked = False
                Else
                    ListViewChapterSplitTimes.Items(i).Checked = True
                End If
            Else
                If (isNewChapterFromOldChapterByIndex(lviIndex, numOfChapters, CShort(i))) Then
                    ListViewChapterSplitTimes.Items(i).Checked = True
                ElseIf tickStatusList(i) = 0 Then
                    ListViewChapterSplitTimes.Items(i).Checked = False
                Else
                    ListViewChapterSplitTimes.Items(i).Checked = True
                End If
            End If
            If i > 0 Then
                AddSplitLabel(chapterRefTimes(i))
            End If
            i += 1
        End While

        ProcessSubtitlesInfo(chapterRefTimes)
        ListViewChapterSplitTimes.ResumeLayout()
        ' Renumbers from row 0 starting at chapter 1, so the names follow the tick states just
        ' restored.
        RenameAndHideChapterSplits(-1, 1)
        ListViewChapterSplitTimes.Refresh()

    End Sub


    ' lviIndex --- The starting lvi Index to be merged.
    ' numOfChapters --- The number of lvi items to be merged
    Private Sub DisplayChapterSplitsAfterMerge(ByVal lviIndex As Integer, ByVal numOfChapters As Integer)

        ' Rebuilds every row after numOfChapters rows starting at lviIndex have been joined into
        ' one, which leaves numOfChapters - 1 fewer times in chapterRefTimes. The joined row is
        ' checked, rows before it keep their old tick, and each later row takes the tick of the
        ' old row numOfChapters - 1 places further on. For example, merging 3 rows from row 1
        ' makes new row 2 read the tick of old row 4.
        Dim i As Integer = 0

        ' Old ticks are captured before the Clear below, indexed by old row.
        Dim tickStatusList As New List(Of Integer)(ListViewChapterSplitTimes.Items.Count)
        For Each lvi As ListViewItem In ListViewChapterSplitTimes.Items
            If lvi.Checked = False Then
                tickStatusList.Add(0)
            Else
                tickStatusList.Add(1)
            End If
        Next

        ListViewChapterSplitTimes.SuspendLayout()
        ListViewChapterSplitTimes.Items.Clear()
        'remove all split markers on the video slider.
        RemoveSplitLabels()

        While i < chapterRefTimes.Count - 1
            Dim custom_name As String
            If IsCustomNamed(i) = True Then
                custom_name = Convert.ToString(customNamedItems(chapterRefTimes(i)))
            Else
                custom_name = "Chapter " & (i + 1)
            End If
            ListViewChapterSplitTimes.Items.Add(custom_name)
            ListViewChapterSplitTimes.Items(i).SubItems.Add(chapterRefTimes(i).ToString())
            ListViewChapterSplitTimes.Items(i).SubItems.Add(chapterRefTimes(i + 1).ToString())
            ListViewChapterSplitTimes.Items(i).SubItems.Add(TimeNotation(chapterRefTimes(i)))
            ListViewChapterSplitTimes.Items(i).SubItems.Add(TimeNotation(chapterRefTimes(i + 1)))
            ListViewChapterSplitTimes.Items(i).Tag = i + 1
            userClickedChapterSplitBox = False
            If (i = lviIndex) Then
                ListViewChapterSplitTimes.Items(i).Checked = True
            ElseIf (i < lviIndex) Then
                If tickStatusList(i) = 0 Then
                    ListViewChapterSplitTimes.Items(i).Checked = False
                Else
                    ListViewChapterSplitTimes.Items(i).Checked = True
                End If
            Else
                If tickStatusList(i + numOfChapters - 1) = 0 Then
                    ListViewChapterSplitTimes.Items(i).Checked = False
                Else
                    ListViewChapterSplitTimes.Items(i).Checked = True
                End If
            End If
            If i > 0 Then
                AddSplitLabel(chapterRefTimes(i))
            End If
            i += 1
        End While

        ProcessSubtitlesInfo(chapterRefTimes)
        ListViewChapterSplitTimes.ResumeLayout()
        RenameAndHideChapterSplits(-1, 1)
        ListViewChapterSplitTimes.Refresh()

    End Sub

    ' Recalculate the chapter number
    ' Rename the checked chapter as they are.
    ' Hide the unchecked chapter 
    ' Call this function after rename and display the chapters
    Private Sub RenameAndHideChapterSplits(ByVal lviIndex As Integer, ByVal startChapterNumber As Integer)

        ' Rows are worked through from lviIndex + 1 to the last row, so passing -1 renumbers the
        ' whole list. startChapterNumber names the first checked row met and counts up from there,
        ' and each checked row's Tag gets the same number as its name.
        chapterRefTimes.Sort()

        ' Let lvi < lviIndex intact
        Dim i As Integer = lviIndex + 1


        ListViewChapterSplitTimes.SuspendLayout()
        ' Count - 1 is the row count, because each row spans two neighbouring times.
        While i < chapterRefTimes.Count - 1
            If ListViewChapterSplitTimes.Items(i).Checked Then
                If Not IsCustomNamed(i) Then
                    ListViewChapterSplitTimes.Items(i).SubItems(0).Text = "Chapter " & startChapterNumber
                Else
                    ListViewChapterSplitTimes.Items(i).SubItems(0).Text = GetCustomName(i)
                End If

                ListViewChapterSplitTimes.Items(i).Tag = startChapterNumber
                startChapterNumber = startChapterNumber + 1
            Else
                ' For row 0 only, Checked is set to True and then back to False with the flag
                ' cleared. This raises the ListView's check-change events twice, and the row ends
                ' unchecked.
                If i = 0 Then
                    userClickedChapterSplitBox = False
                    ' Try to remove the first checkbox for the first split point early in your timeline after your segment
                    ListViewChapterSplitTimes.Items(i).Checked = True
                    ListViewChapterSplitTimes.Items(i).Checked = False
                End If
                If Not IsCustomNamed(i) Then
                    ListViewChapterSplitTimes.Items(i).SubItems(0).Text = ""
                Else
                    ListViewChapterSplitTimes.Items(i).SubItems(0).Text = GetCustomName(i)
                End If
            End If
            i += 1
        End While
        ListViewChapterSplitTimes.ResumeLayout()


    End Sub


    ''' <summary>
    ''' Does the same renumbering as RenameAndHideChapterSplits, with two differences. Row
    ''' tickedLVIIndex is named and numbered as if checked, whatever its Checked value is now, and
    ''' no row is toggled. Passing an index that matches no row numbers only the rows whose Checked
    ''' is True.
    ''' </summary>
    Private Sub RenameAndDisplayChapterSplits(ByVal lviIndex As Integer, ByVal startChapterNumber As Integer, ByVal tickedLVIIndex As Integer)

        chapterRefTimes.Sort()

        ' Let lvi < lviIndex intact
        Dim i As Integer = lviIndex + 1


        ListViewChapterSplitTimes.SuspendLayout()
        While i < chapterRefTimes.Count - 1
            If i = tickedLVIIndex Then
                If Not IsCustomNamed(i) Then
                    ListViewChapterSplitTimes.Items(i).SubItems(0).Text = "Chapter " & startChapterNumber
                Else
                    ListViewChapterSplitTimes.Items(i).SubItems(0).Text = GetCustomName(i)
                End If

                ListViewChapterSplitTimes.Items(i).Tag = startChapterNumber
                startChapterNumber = startChapterNumber + 1
            ElseIf ListViewChapterSplitTimes.Items(i).Checked Then
                If Not IsCustomNamed(i) Then
                    ListViewChapterSplitTimes.Items(i).SubItems(0).Text = "Chapter " & startChapterNumber
                Else
                    ListViewChapterSplitTimes.Items(i).SubItems(0).Text = GetCustomName(i)
                End If

                ListViewChapterSplitTimes.Items(i).Tag = startChapterNumber
                startChapterNumber = startChapterNumber + 1
            Else

                If Not IsCustomNamed(i) Then
                    ListViewChapterSplitTimes.Items(i).SubItems(0).Text = ""
                Else
                    ListViewChapterSplitTimes.Items(i).SubItems(0).Text = GetCustomName(i)
                End If
            End If
            i += 1
        End While
        ListViewChapterSplitTimes.ResumeLayout()


    End Sub
    ''' <summary>
    ''' Merging is done by the delete-split button's own Click handler. PerformClick runs that
    ''' handler only while the button can be selected, which means enabled and visible.
    ''' </summary>
    Private Sub MergeChapters(ByVal sender As Object, ByVal e As System.EventArgs) Handles MergeMenuItem.Click
        Me.ButtonDeleteSplit.PerformClick()

    End Sub

    ''' <summary>
    ''' Returns True when newChapterIndex lies in the half-open range from oldChapterIndex up to,
    ''' but not including, oldChapterIndex + numOfChapters. For example, old 1 with 3 chapters gives
    ''' True for 1, 2 and 3 and False for 4.
    ''' </summary>
    Private Function isNewChapterFromOldChapterByIndex(ByVal oldChapterIndex As Integer, ByVal numOfChapters As Integer, ByVal newChapterIndex As Integer) As Boolean
        If newChapterIndex >= oldChapterIndex And newChapterIndex < oldChapterIndex + numOfChapters Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Splits one selected chapter into equal parts. It needs exactly one selected row, ticks it,
    ''' asks for a step seeded from the minute and second boxes, and then inserts split times
    ''' between the row's start and end. Any exception, such as box text that does not convert to
    ''' Short, is caught and ends the handler with no change.
    ''' </summary>
    Private Sub AutoSegmentAChapter(ByVal sender As Object, ByVal e As System.EventArgs) Handles AutoSegMenuItem.Click

        Try
            If (ListViewChapterSplitTimes.Items.Count < 1) Then
                Return
            End If

            If (ListViewChapterSplitTimes.SelectedItems.Count < 1) Then
                Return
            End If

            If (ListViewChapterSplitTimes.SelectedItems.Count > 1) Then
                MsgBox("Please select one chapter only.", MsgBoxStyle.Exclamation, "ElvaRia Video Editor")
                Return
            End If

            Dim selected As ListViewItem = ListViewChapterSplitTimes.SelectedItems(0)
            If IsNothing(selected) Then
                Return
            End If

            If (Not selected.Checked) Then
                selected.Checked = True
            End If

            Dim form As New AutoSegmentForm(CType(autoInsertMinutesTextBox.Text.Trim, Short), CType(autoInsertSecondsTextBox.Text.Trim, Short))
            form.ShowDialog()
            form.Dispose()

            ' The step is read once the dialog has closed. A step of 0 makes
            ' AutoInsertSplitsIntoAChapter return without change.
            Dim timeInSec As Integer = form.SplitEverySeconds
            ' Sub-items 1 and 2 hold the row's start and end as plain ref time numbers, not
            ' formatted text, so they parse straight to Long.
            Dim lviStartTime As Long = Convert.ToInt64(selected.SubItems(1).Text.Trim)
            Dim lviEndTime As Long = Convert.ToInt64(selected.SubItems(2).Text.Trim)
            ' Insert Splits into your selected chapter
            AutoInsertSplitsIntoAChapter(timeInSec, lviStartTime, lviEndTime, selected.Index)

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' A bad seconds box falls back to 0 and a bad minutes box to 5. A total of zero or less becomes 5 minutes.
    ''' For example, 2 and 30 give 150 s.
    ''' </summary>
    Private Sub AutoInsertSplits()
        Dim seconds As Integer = 5
        Dim minutes As Integer = 0
        Dim splitEverySeconds As Long

        Try
            seconds = CType(autoInsertSecondsTextBox.Text, Integer)
        Catch ex As Exception
            autoInsertSecondsTextBox.Text = "00"
            seconds = 0
        End Try

        Try
            minutes = CType(autoInsertMinutesTextBox.Text, Integer)
        Catch ex As Exception
            autoInsertMinutesTextBox.Text = "5"
            minutes = 5
        End Try

        ' Negative entries can add up to zero or less, for example 1 minute and -60 seconds. In
        ' that case both boxes are reset, so the boxes show the step that is actually used.
        Try
            If seconds + 60 * minutes <= 0 Then
                autoInsertMinutesTextBox.Text = "5"
                minutes = 5
                autoInsertSecondsTextBox.Text = "00"
                seconds = 0
            End If
        Catch ex As Exception
            autoInsertMinutesTextBox.Text = "5"
            minutes = 5
        End Try

        ' The step in seconds goes to the whole-timeline overload together with the input file
        ' name. For example, 5 minutes and 0 seconds give 300.
        splitEverySeconds = CType(seconds + 60 * minutes, Long)
        AutoInsertSplits(TextBoxInput.Text, splitEverySeconds)

    End Sub

    ' Only auto segment the whole timeline, discarding any insert splits information.
    Private Sub AutoInsertSplits(ByVal filename As String, ByVal splitEverySeconds As Long)
        ' The warning appears only in advanced mode with more than one row, and choosing No leaves
        ' everything as it was. Any other path drops all current splits and markers.
        If ((ListViewChapterSplitTimes.Items.Count > 1) And advancedMode) Then
            Dim msgBoxResult As MsgBoxResult = MsgBox("Auto segmenting the video will remove any existing chapter segmentations which you have already created. Do you wish to continue?", MsgBoxStyle.YesNo + MsgBoxStyle.Information, "ElvaRia Video Editor")
            If msgBoxResult = MsgBoxResult.No Then
                Return
            End If
        End If
        Dim times As Double
        Dim numOfTimes As Integer
        Dim i As Integer = 1
        ResetChapterTimesArray()
        RemoveSplitLabels()
        ' times is the step in minutes, and numOfTimes is the resulting chapter count. Adding
        ' 0.499 makes the rounding act as a ceiling for nearly any remainder. For example, a 1000
        ' s video with a 300 s step gives 1000 / 60 / 5 = 3.33; adding 0.499 gives 3.83, which
        ' converts to 4, so splits go at 300, 600 and 900 s. A 900 s video gives 3.499, which
        ' converts to 3, so no split lands on the end.
        times = splitEverySeconds / 60
        numOfTimes = Convert.ToInt32(0.499 + CType(player.Duration, Integer) / 60 / times)

        While (i < numOfTimes)

            ' Seconds times ONE_HUNDRED_NANO_SECS gives the ref time units used throughout
            ' chapterRefTimes. These times are appended after the end entry added by
            ' ResetChapterTimesArray, so the list is not in time order at this point.
            chapterRefTimes.Add(splitEverySeconds * i * ONE_HUNDRED_NANO_SECS)
            i += 1
        End While
        DisplayChapterSplits()

    End Sub

    ' Auto segment the selected chapter.
    ' splitEverySeconds --- 
    ' startRefTime --- The start position of your selected ListViewItem. i.e. selectedLVI.SubItems(1).Text 
    ' stopRefTime  --- The stop position of your selected ListViewItem. i.e. selecteDLVI.SubItems(2).Text
    ' lviIndex --- The position index within the LVI for your selectedLVI. i.e selectedLVI.Index
    Private Sub AutoInsertSplitsIntoAChapter(ByVal splitEverySeconds As Integer, ByVal startRefTime As Long, ByVal stopRefTime As Long, ByVal lviIndex As Integer)

        ' A zero step leaves nothing to insert, so it is turned away before the division below.
        If splitEverySeconds = 0 Then
            Return
        End If

        ' Calculate how many following segments need be generated within your selected chapter
        Dim times As Double = CType(splitEverySeconds, Double) / 60
        ' durationTime is the chapter length in seconds and times is the step in minutes.
        ' numOfTimes is the number of pieces, using the same 0.499 rounding as the whole-timeline
        ' version. For example, a chapter from 0 to 600 s with a 150 s step gives 600 / 60 / 2.5 =
        ' 4, so splits go at 150, 300 and 450 s.
        Dim durationTime As Double = CType(stopRefTime - startRefTime, Double) / ONE_HUNDRED_NANO_SECS
        Dim numOfTimes As Integer = Convert.ToInt32(0.499 + CType(durationTime, Integer) / 60 / times)

        ' Fewer than two pieces means the chapter is no longer than about one step, so there is
        ' nothing to split.
        If numOfTimes < 2 Then
            Return
        End If

        Dim newPoints As New List(Of Long)
        Dim i As Integer = 1
        While (i < numOfTimes)
            ' i is widened to Long so the product is worked out in Long, and each point is an
            ' offset from the chapter start.
            Dim refTimes As Long = splitEverySeconds * CType(i, Long) * ONE_HUNDRED_NANO_SECS + startRefTime
            newPoints.Add(refTimes)
            i += 1
        End While

        Dim ref As Long
        Dim matchFlag As Boolean = False
        ' The new points go right after the entry equal to the chapter start. This keeps
        ' chapterRefTimes sorted, because every point lies between that start and the next entry.
        ' The inner For Each runs at most once, and both loops exit right after InsertRange,
        ' because a List(Of T) enumerator throws if the list changes and it moves on.
        For Each ref In chapterRefTimes
            If ref.CompareTo(startRefTime) = 0 Then
                ' We need to insert the list before the ref in if ref equals start time
                For Each newPoint In newPoints
                    chapterRefTimes.InsertRange(chapterRefTimes.IndexOf(ref) + 1, newPoints)
                    matchFlag = True
                    Exit For
                Next
            End If
            If matchFlag = True Then
                Exit For
            End If
        Next

        ' numOfTimes is passed as the new piece count, so the display keeps the ticks of rows
        ' outside the chapter and checks every piece.
        DisplayChapterSplitsAfterAutoSegment(lviIndex, numOfTimes)
    End Sub

    'with these time stamps
    Private Sub AddSplitLabel(ByVal splitPointRerTime As Long)
        ' Draws one split marker: a 1 by 22 pixel orange label placed over the slider at the
        ' time's share of the full duration, clamped to the fill's left and right edges. For
        ' example, with the fill at left 16 and 400 pixels wide, a split a quarter of the way
        ' through the video lands at x 116. Any exception, such as the conversion failing on a
        ' zero duration, is swallowed and no marker is added.
        Try
            Dim lbl As New Label
            lbl.Size = New Drawing.Size(1, 22)
            lbl.BackColor = Color.FromArgb(255, 255, 93, 0)
            lbl.Enabled = False
            'calculate the correct position in the LBLTotal

            Dim xPos As Integer = LabelCurrentFrameFill.Location.X + Convert.ToInt32(splitPointRerTime / player.DurationInRefTime * LabelCurrentFrameFill.Width)

            Dim maxXPos As Integer = LabelCurrentFrameFill.Location.X + LabelCurrentFrameFill.Width
            If (xPos > maxXPos) Then
                xPos = maxXPos
            End If
            If (xPos < LabelCurrentFrameFill.Location.X) Then
                xPos = LabelCurrentFrameFill.Location.X
            End If

            ' The marker's top sits 8 pixels above the fill. Adding it to grpVideoPreview and
            ' keeping it in splitMarkers lets RemoveSplitLabels take it down later.
            lbl.Location = New Point(xPos, LabelCurrentFrameFill.Location.Y - 8)

            'store it so we can delete later
            splitMarkers.Add(lbl)

            'add to screen
            grpVideoPreview.Controls.Add(lbl)
            ' BringToFront keeps the marker above the slider controls in the same group box.
            lbl.Show()
            lbl.Refresh()
            lbl.BringToFront()

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Removes every marker from the group box and disposes it. Walking the list from the end means
    ''' removing an entry never shifts one that has not yet been visited.
    ''' </summary>
    Private Sub RemoveSplitLabels()

        For i As Integer = splitMarkers.Count - 1 To 0 Step -1


            grpVideoPreview.Controls.Remove(CType(splitMarkers(i), Label))
            CType(splitMarkers(i), Label).Dispose()

            splitMarkers.Remove(splitMarkers(i))


        Next

    End Sub


    ''' <summary>
    ''' Leaves exactly two times, the start and the full duration, which is one chapter covering the
    ''' whole video with no split.
    ''' </summary>
    Private Sub ResetChapterTimesArray()

        chapterRefTimes.Clear()

        chapterRefTimes.Add(0)
        chapterRefTimes.Add(player.DurationInRefTime)


    End Sub


#Region " Class Specific Helper Functions ..."
    ''' <summary>
    ''' Shows the player's current position split into hour, minute and second parts. Refresh
    ''' repaints each label at once rather than waiting for the message loop.
    ''' </summary>
    Private Sub UpdateMovieInfo()
        'update video length info was hidden


        'update video time information
        Dim strings As String() = TimeNotationInArray(player.CurrentPosition)


        currentHourLabel.Text = strings(0)
        currentMinuteLabel.Text = strings(1)
        currentSecondLabel.Text = strings(2)

        currentHourLabel.Refresh()
        currentMinuteLabel.Refresh()
        currentSecondLabel.Refresh()

    End Sub
    Private Sub ClearMovieInfo()

        LabelVideoCurTimeValue.Text = ""
        LabelVideoCurFrameValue.Text = ""
        LabelTotalTimeValue.Text = ""
    End Sub
    ''' <summary>
    ''' Asks for an output folder. On OK it makes sure splits exist, then stops playback, shows the
    ''' wait cursor and disables the form. It returns False only when advanced mode has no split, so
    ''' a cancelled dialog also returns True.
    ''' </summary>
    Public Function SplitVideo() As Boolean
        'ask user for an output folder
        Dim fBrowserDialog As New FolderBrowserDialog
        fBrowserDialog.Description = "Please select the folder to save the split video files to."
        Dim retResult As DialogResult = fBrowserDialog.ShowDialog()
        If retResult = Windows.Forms.DialogResult.OK Then
            ' if not in advanced mode, we need to run 
            If advancedMode = False Then

                ' PerformClick does nothing on a disabled button, so the auto-split button is
                ' enabled just long enough for its handler to run.
                ButtonAutoSplit.Enabled = True
                ButtonAutoSplit.PerformClick()
                ButtonAutoSplit.Enabled = False

            End If

            'need to have at least one split
            If (advancedMode = True And chapterRefTimes.Count <= 2) Then

                ' A count of two means only the start and end, with no split. This check applies
                ' only in advanced mode.
                MsgBox("Please insert at least one split point in the video.", MsgBoxStyle.Information, "ElvaRia Video Editor")
                Return False
            End If

            Cursor = Cursors.WaitCursor
            Refresh()

            player.Open("")
            player.[Stop]()


            Enabled = False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns the editor to the no-video state. chapterRefTimes is left empty, not as the
    ''' two-entry start and end list that ResetChapterTimesArray builds.
    ''' </summary>
    Private Sub UnloadVideo()

        TextBoxInput.Text = ""

        'stop video playback
        player.[Stop]()


        'clear listview
        ListViewChapterSplitTimes.Items.Clear()
        chapterRefTimes.Clear()

        'disable all buttons
        DisableVideoEditButtons()

        UpdateMovieInfo()
        Cursor = Cursors.Default

    End Sub

#End Region

#Region "Class Specific Properties"
    ''' <summary>
    ''' Setting the property stores the value and then clicks ButtonSwitch, so its Click handler
    ''' applies the mode. This happens on every set, even when the value does not change.
    ''' </summary>
    Public Property IsAdvancedMode() As Boolean
        Get
            Return advancedMode
        End Get
        Set(ByVal value As Boolean)
            advancedMode = value
            'change user interface
            ButtonSwitch.PerformClick()
        End Set
    End Property


    ''' <summary>
    ''' Returns the fileList array itself, so callers see, and can change, the same elements the
    ''' form holds.
    ''' </summary>
    Public ReadOnly Property SpltFileList() As String()
        Get
            Return fileList
        End Get
    End Property

    Public Property SplitFilesLocation() As String
        Get
            Return outputLocation
        End Get
        Set(ByVal value As String)
            outputLocation = value
        End Set
    End Property

#End Region


#Region "Movie navigation"

    ''' <summary>
    ''' Positions the two slider thumbs. The blue one tracks the whole video from the player's own
    ''' position rather than curPos; the yellow one tracks curPos within the chapter holding it.
    ''' Both ratios are clamped to 0..1 and mapped onto the fill width plus a fixed 16 pixel offset.
    ''' For example, a chapter from 100 to 300 with curPos 150 gives 0.25, and on a 200 pixel fill
    ''' the yellow thumb goes to x 66.
    ''' </summary>
    Private Sub UpdateSlider(ByVal curPos As Long, ByVal updateBlueBar As Boolean, ByVal updateYellowBar As Boolean)
        Try
            'update blue bar
            If updateBlueBar Then
                Dim percentDone = player.CurrentPositionIn100NanoSec / CType(player.DurationInRefTime, Double)
                If percentDone > 1.0 Then
                    percentDone = 1.0
                End If
                If percentDone < 0 Then
                    percentDone = 0
                End If

                currentPosButton.Location = New Point(16 + Convert.ToInt32(percentDone * LabelCurrentFrameFill.Width), currentPosButton.Location.Y)
            End If

            ' update yellow bar
            If updateYellowBar Then
                ' The chapter bounds are stored in fields because MoveChapterSlider maps the
                ' yellow thumb back to a time using them.
                Dim currentChapterIndex = GetCurrentChapterAt(curPos)
                currentChapterStart = GetChapterStart(currentChapterIndex)
                currentChapterEnd = GetChapterEnd(currentChapterIndex)

                ' A zero-length chapter makes this ratio NaN, which passes both clamps. Converting
                ' it to Integer then throws, and the Catch logs it.
                Dim percentDoneCurChap = (curPos - currentChapterStart) / CType((currentChapterEnd - currentChapterStart), Double)
                If percentDoneCurChap > 1.0 Then
                    percentDoneCurChap = 1.0
                End If
                If percentDoneCurChap < 0 Then
                    percentDoneCurChap = 0
                End If

                chapterCurrentPosButton.Location = New Point(16 + CType(percentDoneCurChap * ChapterLabelCurrentFrameFill.Width, Integer), chapterCurrentPosButton.Location.Y)
            End If
        Catch ex As Exception
            Log(String.Format("An error occurred while updating the slider. Details: {0}", ex.ToString))
        End Try
    End Sub
    ''' <summary>
    ''' Seeks the whole video to the mouse's x position over the fill while the thumb is dragged.
    ''' </summary>
    Private Sub MoveSlider()
        Try
            Dim p As Point = grpVideoPreview.PointToClient(Control.MousePosition)

            Dim curPositionButtonLocation = p.X

            ' While _currentPosBtnLastXPosition is above 0, moves within the thumb's width from
            ' that x are ignored, so a drag does not jump until the mouse leaves that span.
            ' Leaving it on either side clears the value, so later moves update again.
            If _currentPosBtnLastXPosition > 0 Then
                If _currentPosBtnLastXPosition <= curPositionButtonLocation And curPositionButtonLocation <= _currentPosBtnLastXPosition + currentPosButton.Width Then
                    ' Mouse position is inside currentPosButton
                    ' Therefore skip this update
                    Return
                End If
                If curPositionButtonLocation < _currentPosBtnLastXPosition Then
                    _currentPosBtnLastXPosition = 0
                ElseIf curPositionButtonLocation > _currentPosBtnLastXPosition + currentPosButton.Width Then
                    _currentPosBtnLastXPosition = 0
                End If

            End If
            ' maxPos holds the fill's left edge and minPos its right edge, and the mouse x is
            ' clamped between them.
            Dim maxPos As Integer = LabelCurrentFrameFill.Left
            Dim minPos As Integer = LabelCurrentFrameFill.Left + LabelCurrentFrameFill.Width
            If curPositionButtonLocation > minPos Then
                curPositionButtonLocation = minPos
            ElseIf curPositionButtonLocation < maxPos Then
                curPositionButtonLocation = maxPos
            End If

            ' The thumb is centred on the mouse, and the seek is the fill fraction times the
            ' duration. For example, left 16, width 400 and the mouse at 216 give 0.5, which is
            ' half of DurationInRefTime.
            currentPosButton.Location = New Point(curPositionButtonLocation - Convert.ToInt32(currentPosButton.Width / 2.0), currentPosButton.Location.Y)

            player.CurrentPositionIn100NanoSec = Convert.ToInt64((curPositionButtonLocation - LabelCurrentFrameFill.Left) / CType(LabelCurrentFrameFill.Width, Double) * CType(player.DurationInRefTime, Double))
        Catch ex As Exception
            Log(String.Format("An error occurred while moving the slider. Details: {0}", ex.ToString))
        End Try
    End Sub
    ''' <summary>
    ''' Seeks within the current chapter only, using currentChapterStart and currentChapterEnd as
    ''' last set by UpdateSlider with its yellow bar enabled. The same skip-inside-thumb and clamp
    ''' rules as MoveSlider apply.
    ''' </summary>
    Public Sub MoveChapterSlider()
        Try
            Dim p As Point = grpVideoPreview.PointToClient(Control.MousePosition)

            Dim curPositionButtonLocation = p.X

            If _chapterCurrentPosBtnLastXPosition > 0 Then
                If _chapterCurrentPosBtnLastXPosition <= curPositionButtonLocation And curPositionButtonLocation <= _chapterCurrentPosBtnLastXPosition + chapterCurrentPosButton.Width Then
                    ' Mouse position is inside currentPosButton
                    ' Therefore skip this update
                    Return
                End If
                If curPositionButtonLocation < _chapterCurrentPosBtnLastXPosition Then
                    _chapterCurrentPosBtnLastXPosition = 0
                ElseIf curPositionButtonLocation > _chapterCurrentPosBtnLastXPosition + chapterCurrentPosButton.Width Then
                    _chapterCurrentPosBtnLastXPosition = 0
                End If
            End If
            Dim maxPos = ChapterLabelCurrentFrameFill.Left
            Dim minPos = ChapterLabelCurrentFrameFill.Left + ChapterLabelCurrentFrameFill.Width
            If curPositionButtonLocation > minPos Then
                curPositionButtonLocation = minPos
            ElseIf curPositionButtonLocation < maxPos Then
                curPositionButtonLocation = maxPos
            End If
            chapterCurrentPosButton.Location = New Point(Convert.ToInt32(curPositionButtonLocation - currentPosButton.Width / 2.0), chapterCurrentPosButton.Location.Y)

            ' Suppose PositionButtonPosition = CurrentChapterStart +  ((CurrentChapterEnd -CurrentChapterStart) * 
            ' (CurrentPosButtonPosition - ChapterLabelCurrentFrameFill.Left)/ChapterLabelCurrentFrameFill.Width)


            Dim currentChapterDuration As Long = currentChapterEnd - currentChapterStart

            ' For example, a chapter from 1000 to 3000 with the mouse a quarter of the way along
            ' the fill seeks to 1000 + 0.25 * 2000 = 1500.
            player.CurrentPositionIn100NanoSec = currentChapterStart + Convert.ToInt64((curPositionButtonLocation - ChapterLabelCurrentFrameFill.Left) / CType(ChapterLabelCurrentFrameFill.Width, Double) * CType(currentChapterDuration, Double))


        Catch ex As Exception
            Log(String.Format("An error occurred while moving the chapter slider. Details: {0}", ex.ToString))
        End Try
    End Sub

    ''' <summary>
    ''' Fills frames(0) to frames(14) with copies of original at rising opacity for a fade-in. alpha
    ''' starts at 0 and grows by 0.1 per frame until clamped at 1.0, so roughly the first ten frames
    ''' fade in and the rest are opaque. frames must already hold at least 15 slots, and it is
    ''' filled in place.
    ''' </summary>
    Private Sub LoadBitmapFrames(ByVal original As Bitmap, ByRef frames As Bitmap())
        Dim alpha As Single = 0
        For i = 0 To 15 - 1
            Dim newBitmap As New Bitmap(original, original.Size)

            Dim g As Graphics = Graphics.FromImage(newBitmap)

            ' The copy is cleared to transparent so that only the faded drawing below shows, not
            ' the copied pixels.
            g.Clear(Color.Transparent)

            ' Draw the original bitmap onto the new bitmap
            ' while applying the transparency ColorMatrix.
            Dim transparencyMatrix As New ColorMatrix()
            transparencyMatrix.Matrix00 = 1
            transparencyMatrix.Matrix11 = 1
            transparencyMatrix.Matrix22 = 1
            transparencyMatrix.Matrix44 = 1
            ' Matrix33 scales the alpha channel. The other diagonal entries keep the colour
            ' channels and the constant term unchanged.
            transparencyMatrix.Matrix33 = alpha

            Dim imageAttrib As New ImageAttributes()
            imageAttrib.SetColorMatrix(transparencyMatrix)
            g.DrawImage(original, New Rectangle(0, 0, original.Width, original.Height), 0, 0, original.Width, original.Height, GraphicsUnit.Pixel, imageAttrib)
            imageAttrib.Dispose()
            g.Dispose()

            frames(i) = newBitmap
            alpha += 0.1F
            If alpha >= 1.0F Then
                alpha = 1.0F
            End If
        Next
    End Sub

    ''' <summary>
    ''' Moves the position by fSpan ref time units, which may be negative, clamping the result to 0
    ''' and to the full duration. It also restarts the navigation fade-in by resetting the frame
    ''' index and enabling fadeInTimer. For example, at 2 s a step of -5 s lands at 0.
    ''' </summary>
    Private Sub LeftFrameNavigate(ByVal fSpan As Long)


        Try
            navigatePicLocationY = 296
            imageIndex = 0
            fadedIn = False
            fadeInTimer.Enabled = True

            If (player.CurrentPositionIn100NanoSec + fSpan) < 0 Then
                player.CurrentPositionIn100NanoSec = 0

            ElseIf (player.CurrentPositionIn100NanoSec + fSpan) > player.DurationInRefTime Then
                player.CurrentPositionIn100NanoSec = player.DurationInRefTime
            Else
                player.CurrentPositionIn100NanoSec += fSpan
            End If

        Catch ex As Exception
            Log(String.Format("An error occurred while doing left frame navigation. Details: {0}", ex.ToString))
        End Try


    End Sub

#End Region


    ''' <summary>
    ''' Toggles between play and pause. It picks the fade-in frame set from navigateFrameList (index
    ''' 9 when pausing, 8 when playing) and sets the button text to the next action.
    ''' </summary>
    Private Sub PlayerToggleStateChange()

        Try
            'change the button state
            If player.State = PlayerState.Playing Then
                currentFrames = CType(navigateFrameList(9), Bitmap())
                navigatePicLocationY = 296
                imageIndex = 0
                fadedIn = False
                fadeInTimer.Enabled = True


                'pause the video ,and show image button
                player.Pause()
                stateToggleButton.Text = "Play"

                'force it to render 1 frame
                Dim secondsToMove As Double = Convert.ToDouble(IIf(player.CurrentPosition + 0.5 < player.Duration, 0.5, -0.5))
                ' The two opposite half-second steps leave the position where it was. Within half
                ' a second of Duration the first step goes back instead, so the forward step is
                ' never clamped at the end.
                LeftFrameNavigate(Convert.ToInt64(secondsToMove * ONE_HUNDRED_NANO_SECS))
                LeftFrameNavigate(Convert.ToInt64(-secondsToMove * ONE_HUNDRED_NANO_SECS))


            Else
                currentFrames = CType(navigateFrameList(8), Bitmap())
                navigatePicLocationY = 296
                imageIndex = 0
                fadedIn = False
                fadeInTimer.Enabled = True

                'play the video, and show video button
                player.Play()
                stateToggleButton.Text = "Pause"

            End If

        Catch ex As Exception

            Log("Encountered an exception in PlayerToggleStateChange" + vbCrLf + ex.Message)

        End Try
    End Sub


#End Region


End Class
