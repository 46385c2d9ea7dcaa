' Handles chapter splits and video summary fields for the video edit form, as one part of a
' partial class. Split times are held in chapterRefTimes as ticks, and the list view shows one
' item per span between two of them. customNamedItems maps a span's start ticks to a name the user
' typed, so a rename follows the split time rather than the row. LoadChapterization rebuilds all
' three from an XML file in the default capture folder, and SaveChapterization writes them back
' with the same MediaInfo serializer. The remaining members run the navigation help balloon, the
' ratings combo and the broadcast date calendar.
#Region "Imports statements"

Imports System.IO
Imports System.Collections
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.ComponentModel

Imports ElvaRia
Imports ElvaRia.DVDRIP
Imports ElvaRia.DVDRIP.Primitives.ComObject
Imports ElvaRia.DVDRIP.WindowsMediaOutput
Imports CaptureAndConvert.Utilities
Imports System.Runtime.InteropServices.Marshal
Imports ElvaRia.Components.MediaEditor
Imports System.Xml.Serialization

#End Region

'Option seems to be off for this file. This was done as a result of several changes
'to the original PlaybackForm component. Once the new component is stable, set option strict on.
Partial Public Class VideoEditFormForDirectShow
    Inherits System.Windows.Forms.Form

#Region "Show navigation tooltip logic"

    Private Sub ShowNavigationToolTip(ByVal barLocY As Integer)
        Try
            _showNavigateTooltip.Style = CBalloonToolTip.ttStyleEnum.TTBalloon
            _showNavigateTooltip.Icon = CBalloonToolTip.ttIconType.TTIconInfo
            _showNavigateTooltip.Title = "Press the following shortcut keys to navigate through the show: "
            ' PadRight binds to the string literal before the concatenation, so each backward
            ' entry fills a fixed-width left column. On the F line only " second backward" is
            ' padded, to 27 minus the length of the 0.5 text: 27 - 3 = 24, plus "F: " and "0.5"
            ' gives 30 columns, which lines it up with the A and S lines.
            _showNavigateTooltip.TipText = _
                "A: 60 seconds backward".PadRight(30, " "c) & _
                "L: 60 seconds forward" & vbNewLine & _
                "S: 10 seconds backward".PadRight(30, " "c) & _
                "K: 10 seconds forward" & vbNewLine & _
                "D: 1 second backward".PadRight(31, " "c) & _
                "J: 1 second forward" & vbNewLine & _
                "F: " & Convert.ToString(0.5) & " second backward".PadRight(27 - (0.5).ToString().Length, " "c) & _
                "H: " & Convert.ToString(0.5) & " second forward" & vbNewLine & _
                "G: Pause / Resume"
            _showNavigateTooltip.PopupOnDemand = True
            ' The balloon is created on the preview group's window and then shown relative to the
            ' form. The X offset adds the group's location to convert the label's group-relative X
            ' into form coordinates. The Y offset places it one label height below barLocY.
            _showNavigateTooltip.CreateToolTip(Me.grpVideoPreview.Handle.ToInt32())
            _showNavigateTooltip.Show(Me.ChapterLabelCurrentFrameFill.Location.X + Me.grpVideoPreview.Location.X, _
                barLocY + Me.LabelCurrentFrameFill.Height, _
                Me.Handle.ToInt32())
        Catch ex As Exception
            Log(String.Format("An error occurred while showing the navigation tooltip. Details: {0}", ex.ToString()))
        End Try
    End Sub

    Private Sub HideNavigationToolTip()
        Try
            _showNavigateTooltip.Destroy()
        Catch ex As Exception
            Log(String.Format("An error occurred while hiding the navigation tooltip. Details: {0}", ex.ToString()))
        End Try
    End Sub

    Private Sub Log(ByVal msg As String)
        DVRUtility.Log(msg)
    End Sub

#End Region

#Region "ListView split times"

    ''' <summary>Called when the context menu for the split times list view 
    ''' is shown. Enables or disabled valid menu items depending on the 
    ''' number of selected items.</summary>        
    Private Sub SplitTimesContextMenu_Popup(ByVal sender As Object, ByVal e As EventArgs) Handles SplitTimesContextMenu.Popup
        ' With no selection, all three items are disabled. Rename and auto-segment need exactly
        ' one item, and merge needs at least two.
        Dim itemCount As Integer = Me.ListViewChapterSplitTimes.SelectedIndices.Count
        Me.RenameMenuItem.Enabled = (itemCount = 1)
        Me.AutoSegMenuItem.Enabled = (itemCount = 1)
        Me.MergeMenuItem.Enabled = (itemCount > 1)
    End Sub

    ''' <summary>Begins editing the label on the item currently selected in 
    ''' the list view.</summary>        
    Private Sub RenameMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles RenameMenuItem.Click
        ' Item(0) is safe to index only because the popup handler enables this item when exactly
        ' one row is selected.
        Me.ListViewChapterSplitTimes.SelectedItems.Item(0).BeginEdit()
    End Sub

    ''' <summary>Called when the save button or enter is pressed while the
    ''' listview is in editing mode. Checks the value entered by the user
    ''' to see if it contains a valid text.</summary>     
    Private Sub ListViewChapterSplitTimes_AfterLabelEdit(ByVal sender As Object, ByVal e As LabelEditEventArgs) Handles ListViewChapterSplitTimes.AfterLabelEdit
        ' e.Label is Nothing when the user cancels the edit. Cancelling a blank or whitespace-only
        ' label puts the previous text back.
        If Not e.Label Is Nothing AndAlso e.Label.Trim() <> String.Empty Then
            ' The name is keyed by the span's start ticks rather than by e.Item, so it stays
            ' attached to that split time when rows are rebuilt.
            Dim key As Long = Me.chapterRefTimes(e.Item)
            Me.customNamedItems(key) = e.Label
        Else
            e.CancelEdit = True
        End If
    End Sub

    ''' <summary>
    ''' Both helpers look up the start ticks at the row index, so they assume chapterRefTimes is in
    ''' step with the list view rows.
    ''' </summary>
    Private Function IsCustomNamed(ByVal index As Integer) As Boolean
        Return Me.customNamedItems.Contains(Me.chapterRefTimes(index))
    End Function

    Private Function GetCustomName(ByVal index As Integer) As String
        Return Convert.ToString(Me.customNamedItems(Me.chapterRefTimes(index)))
    End Function

#End Region

#Region "Chapterization Info"

    Public Function ChapterizationFileName() As String
        ' Calling this creates the default capture folder if it is missing, so even a read path
        ' has that side effect.
        Dim defaultRecordingFolder As String = DirectShowUtils.Instance.GetFullPathToDefaultCaptureFolder(CaptureAndConvert.ApplicationSource.VideoEditor)
        If Not Directory.Exists(defaultRecordingFolder) Then
            Directory.CreateDirectory(defaultRecordingFolder)
        End If
        ' For example, a video file "show.wmv" maps to "show.chapterization.xml" in that folder,
        ' whatever folder the video itself is in.
        Return Path.Combine(defaultRecordingFolder, Path.GetFileNameWithoutExtension(Me.videofilename) & ".chapterization.xml")
    End Function

    ''' <summary>
    ''' Returns Nothing when the file does not exist or when opening or deserializing it throws. The
    ''' exception is swallowed, and the stream is closed in Finally either way.
    ''' </summary>
    Public Shared Function GetMediaInfo(ByVal fullPathToChapterizationXmlFile As String) As MediaInfo
        Dim mediaInfoSerializer As New XmlSerializer(GetType(MediaInfo))
        Dim result As MediaInfo = Nothing
        Dim fistream As FileStream = Nothing
        Try
            If File.Exists(fullPathToChapterizationXmlFile) Then
                fistream = New FileStream(fullPathToChapterizationXmlFile, FileMode.Open, FileAccess.Read)
                result = CType(mediaInfoSerializer.Deserialize(fistream), MediaInfo)
            End If
            Return result
        Catch ex As Exception
            Return result
        Finally
            If Not IsNothing(fistream) Then
                fistream.Close()
            End If
        End Try
        Return result
    End Function

    Private Sub LoadChapterization()
        If (File.Exists(Me.ChapterizationFileName) = True) Then
            Me.ListViewChapterSplitTimes.SuspendLayout()

            ' The current splits, split labels and custom names are cleared before the file's
            ' chapters are applied, so stale entries do not mix with loaded ones.
            ResetChapterTimesArray()
            RemoveSplitLabels()
            customNamedItems.Clear()

            Dim mediaInfoSerializer As New XmlSerializer(GetType(MediaInfo))
            Dim info As MediaInfo = VideoEditFormForDirectShow.GetMediaInfo(Me.ChapterizationFileName())
            If (Object.ReferenceEquals(info, Nothing) = False) Then
                Me.txtTitle.Text = info.Caption
                For Each chapter As MediaChapter In info.Chapters
                    ' A chapter starting at zero adds no split time, so only its name and enabled
                    ' state come from the file.
                    If Not Object.Equals(chapter.StartTime, TimeSpan.Zero) Then
                        Me.chapterRefTimes.Add(chapter.StartTime.Ticks)
                    End If
                    ' Custom names are restored under the same start-ticks key that AfterLabelEdit
                    ' and SaveChapterization use.
                    If chapter.CustomNamed Then
                        customNamedItems(chapter.StartTime.Ticks) = chapter.Name
                    End If
                Next
                Me.DisplayChapterSplits()
                ' Checked state is copied by position, so this relies on DisplayChapterSplits
                ' producing rows in the same order and number as info.Chapters.
                For Each item As ListViewItem In Me.ListViewChapterSplitTimes.Items
                    Dim chapter As MediaChapter = info.Chapters(item.Index)
                    item.Checked = chapter.Enabled
                Next

            End If
            Me.ListViewChapterSplitTimes.ResumeLayout()
        End If
    End Sub

    Private Sub SaveChapterization()
        Dim chapterization As MediaInfo = New MediaInfo()
        chapterization.Caption = Me.txtTitle.Text
        ' Each row i spans chapterRefTimes(i) to chapterRefTimes(i + 1), so the array must hold
        ' one more entry than there are rows. For example, refs {0, 600000000, 1200000000} give
        ' two chapters, 0–60 s and 60–120 s, and an overall EndTime of 120 s.
        chapterization.EndTime = TimeSpan.FromTicks(chapterRefTimes(chapterRefTimes.Count - 1))
        For Each item As ListViewItem In Me.ListViewChapterSplitTimes.Items
            Dim chapter As MediaChapter = New MediaChapter()
            chapter.StartTime = TimeSpan.FromTicks(chapterRefTimes(item.Index))
            chapter.EndTime = TimeSpan.FromTicks(chapterRefTimes(item.Index + 1))
            chapter.CustomNamed = IsCustomNamed(item.Index)
            ' A custom name wins over the row text, so a name the user typed is saved even if the
            ' row label was redrawn from the time.
            chapter.Name = Convert.ToString(IIf(chapter.CustomNamed, GetCustomName(item.Index), item.Text))
            chapter.Enabled = item.Checked
            chapterization.Chapters.Add(chapter)
        Next

        Dim chapterizationFileStream As FileStream = Nothing
        Try
            ' FileMode.Create truncates an existing chapterization file, so each save replaces the
            ' whole previous content.
            chapterizationFileStream = New FileStream(ChapterizationFileName(), FileMode.Create, FileAccess.ReadWrite)
            Dim serializer As XmlSerializer = New XmlSerializer(GetType(MediaInfo))
            serializer.Serialize(chapterizationFileStream, chapterization)
        Catch ex As Exception
            Me.Log("An error occurs while saving chapterization information" & vbCrLf & ex.ToString())
        Finally
            If Not chapterizationFileStream Is Nothing Then
                chapterizationFileStream.Close()
            End If
        End Try
    End Sub

#End Region

#Region "Video Summary"

    Private Sub PopulateRatings()
        Try
            Dim ratings As List(Of Rating) = Resources.GetRatingsInfo
            cmbRating.DisplayMember = "Title"
            ' The placeholder with ID 0 always occupies index 0 and is selected, even when no
            ' ratings load, so ID 0 reads as "no rating chosen".
            Dim pleaseChoose As Rating = New Rating()
            pleaseChoose.Title = "Please choose a rating"
            pleaseChoose.ID = 0
            cmbRating.Items.Add(pleaseChoose)
            If Not ratings Is Nothing Then
                For Each r As Rating In ratings
                    cmbRating.Items.Add(r)
                Next
            Else
                Log("No ratings are loaded.")
            End If
            cmbRating.SelectedIndex = 0
        Catch ex As Exception
            Log(String.Format("An error occurred while populating the video ratings. Details: {0}", ex.ToString()))
        End Try
    End Sub

    Private Sub txtBroadcastDate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles txtBroadcastDate.Click
        Me.mncBroadcastDate.Visible = True
        ' The calendar is a child of the form, so the textbox's group-relative position is shifted
        ' by the group's location. The extra 2 pixels leave a gap below the textbox.
        Me.mncBroadcastDate.Location = New System.Drawing.Point(Me.txtBroadcastDate.Location.X + Me.grpVideoSummary.Location.X, Me.txtBroadcastDate.Location.Y + Me.grpVideoSummary.Location.Y + Me.txtBroadcastDate.Height + 2)
    End Sub

    Private Sub txtBroadcastDate_LostFocus(ByVal sender As Object, ByVal e As EventArgs) Handles txtBroadcastDate.LostFocus
        ' Moving focus into the calendar keeps it open, so the user can pick a date after leaving
        ' the textbox.
        If Not Me.mncBroadcastDate.Focused Then
            Me.mncBroadcastDate.Visible = False
        End If
    End Sub

    Private Sub mncBroadcastDate_DateSelected(ByVal sender As Object, ByVal e As DateRangeEventArgs) Handles mncBroadcastDate.DateSelected
        Me.txtBroadcastDate.Text = Me.mncBroadcastDate.SelectionRange.Start.ToShortDateString()
        Me.mncBroadcastDate.Visible = False
    End Sub

    ''' <summary>
    ''' A click on the form or on any listed panel or group dismisses the calendar without changing
    ''' the date text.
    ''' </summary>
    Private Sub VideoEditForm_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseDown, pnlListEdit.MouseDown, grpVideoSummary.MouseDown, grpVideoPreview.MouseDown, grpChapterSummary.MouseDown
        Me.mncBroadcastDate.Visible = False
    End Sub

    ''' <summary>
    ''' Disables the label and input pairs for series, description, rating, channel, broadcast date,
    ''' production year and creator. Title and the chapter list stay editable.
    ''' </summary>
    Private Sub DisableVideoMetadataFields()
        Me.lblSeries.Enabled = False
        Me.txtSeries.Enabled = False
        Me.lblDescription.Enabled = False
        Me.txtDescription.Enabled = False
        Me.lblRating.Enabled = False
        Me.cmbRating.Enabled = False
        Me.lblChannel.Enabled = False
        Me.txtChannel.Enabled = False
        Me.lblBroadcastDate.Enabled = False
        Me.txtBroadcastDate.Enabled = False
        Me.lblProductionYear.Enabled = False
        Me.txtProductionYear.Enabled = False
        Me.lblCreator.Enabled = False
        Me.txtCreator.Enabled = False
    End Sub

#End Region

End Class


#Region "Interfaces"

Public Interface IService
    Sub Initialize()
    Sub Uninitialize()
    Sub OnStart()
    Sub OnEnd()
    Sub OnPause()
    Sub OnContinue()
End Interface

Public Interface IAssertor
    Sub Assert(ByVal context As Hashtable, ByVal services As IServiceProvider)
End Interface

Public Interface ICondition
    Function Execute(ByVal context As Hashtable, ByVal services As IServiceProvider) As Boolean
End Interface

#End Region

#Region "Enums"

Public Enum TunerInputStates
    Idle
    Previewing
    Switching
    Scanning
End Enum

'Values correspond to the indexes in the menu containing the items
Public Enum EditMenuIndex
    EditRecording
    Delete
    ''' <summary>
    ''' The explicit values skip indexes 2 and 5, so Delete is 1, PreviewRecording 3, SaveVideoAs 4,
    ''' AddExistingDR 6, Refresh 7 and DVDRip 8.
    ''' </summary>
    PreviewRecording = 3
    SaveVideoAs
    AddExistingDR = 6
    Refresh
    DVDRip
End Enum

#End Region
