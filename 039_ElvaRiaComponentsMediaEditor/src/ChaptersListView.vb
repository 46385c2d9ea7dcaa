' Keeps a ListView of media chapters in step with a MediaEditController. The controller calls the
' IMediaEditListener handlers when chapters are added, changed or removed, when the time offset
' changes, or when the selection moves, and the control then updates only the affected rows. Each
' row's Tag holds its MediaChapter. That Tag is how rows are found again and how list edits
' (renaming, checking, selecting) are written back to the chapter or the controller. Refresh
' rebuilds all rows from Controller.Media.Chapters, and the other handlers assume the rows already
' mirror that collection. The _lockSelecting flag stops selection changes from bouncing back and
' forth between the list and the controller.
Imports ElvaRia.Components.MediaEditor.Controls

Partial Public Class ChaptersListView
    Implements IMediaEditListener

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.


    End Sub


    ''' <summary>
    ''' Set by the controller that owns this view. Every handler that reads Controller or
    ''' _controller needs it set, and TimespanToString also needs its Media.
    ''' </summary>
    Private _controller As MediaEditController

    <System.ComponentModel.Browsable(False)> _
    Public Property Controller() As MediaEditController Implements IMediaEditListener.Controller
        Get
            Return _controller
        End Get
        Set(ByVal Value As MediaEditController)
            _controller = Value
        End Set
    End Property


    ''' <summary>
    ''' Adds the media's UserFriendlyOffsetTime and turns the sum into a DateTime counted from tick
    ''' zero, so only a time of day shows. For example, start 00:01:30 with offset 01:00:00 gives
    ''' 01:01:30 in the current culture's long time format. Sums of a day or more lose the day part,
    ''' and a negative sum makes the DateTime constructor throw.
    ''' </summary>
    Private Function TimespanToString(ByVal value As TimeSpan) As String
        Dim newTime As New DateTime(value.Add(Controller.Media.UserFriendlyOffsetTime).Ticks)
        Return newTime.ToLongTimeString()
    End Function

    Private Function HasSubtitlesToString(ByVal value As Boolean) As String
        Return CType(IIf(value, "Yes", "No"), String)
    End Function

    ''' <summary>
    ''' Enabled chapters show as normal rows and disabled ones on grey. This is called both on
    ''' creation and whenever Enabled changes, so the two places stay in step.
    ''' </summary>
    Private Sub SetListViewItemColor(ByVal item As ListViewItem, ByVal chapter As MediaChapter)
        If (chapter.Enabled) Then
            item.BackColor = Color.White
            item.ForeColor = Color.FromArgb(0, 72, 72, 72)
        Else
            item.BackColor = Color.FromArgb(215, 215, 215)
            item.ForeColor = Color.FromArgb(151, 151, 151)
        End If

    End Sub

    ''' <summary>
    ''' Builds a row with the text first, then the start, end and subtitle columns, so the sub-item
    ''' indexes 0 to 3 used elsewhere follow this order. A virtual chapter shows its VirtualChapter
    ''' text, falling back to Name when that text is empty.
    ''' </summary>
    Private Function CreateListViewItem(ByVal chapter As MediaChapter) As ListViewItem
        Dim ret As ListViewItem = New ListViewItem(If(chapter.IsVirtualChapter AndAlso Not String.IsNullOrEmpty(chapter.VirtualChapter), chapter.VirtualChapter, chapter.Name))
        ret.Tag = chapter
        ret.SubItems.Add(TimespanToString(chapter.StartTime))
        ret.SubItems.Add(TimespanToString(chapter.EndTime))
        ret.SubItems.Add(HasSubtitlesToString(chapter.HasSubtitles))
        ret.Checked = chapter.Enabled

        SetListViewItemColor(ret, chapter)

        Return ret
    End Function

    ''' <summary>
    ''' Linear search by Tag; returns Nothing when the chapter has no row.
    ''' </summary>
    Private Function FindListViewItem(ByVal chapter As MediaChapter) As ListViewItem
        For Each item As ListViewItem In Me.ListView.Items
            If Object.Equals(chapter, item.Tag) Then
                Return item
            End If
        Next
        Return Nothing
    End Function

    Private Sub HandleChapterAdded(ByVal e As MediaChapterEventArgs) Implements IMediaEditListener.HandleChapterAdded
        Dim item As ListViewItem
        item = CreateListViewItem(e.Chapter)
        ' Inserting at the chapter's position in the controller's collection keeps row order equal
        ' to chapter order. The chapter must already be in that collection.
        Dim index As Integer = Controller.Media.Chapters.IndexOf(e.Chapter)
        Me.ListView.Items.Insert(index, item)
    End Sub

    Private Sub HandleChapterChanged(ByVal e As MediaChapterEventArgs) Implements IMediaEditListener.HandleChapterChanged
        Dim item As ListViewItem = FindListViewItem(e.Chapter)

        If Not IsNothing(item) Then
            ' Each case refreshes only the column tied to the changed property; unknown property
            ' names are ignored.
            Select Case e.PropertyName
                Case "Name"
                    If e.Chapter.IsVirtualChapter Then
                        If item.SubItems(0).Text <> e.Chapter.VirtualChapter Then
                            item.SubItems(0).Text = e.Chapter.VirtualChapter
                        End If
                    ElseIf item.SubItems(0).Text <> e.Chapter.Name Then
                        item.SubItems(0).Text = e.Chapter.Name
                    End If
                Case "VirtualChapter"
                    If item.SubItems(0).Text <> e.Chapter.VirtualChapter Then
                        item.SubItems(0).Text = If(Not String.IsNullOrEmpty(e.Chapter.VirtualChapter), e.Chapter.VirtualChapter, e.Chapter.Name)
                    End If
                Case "StartTime"
                    item.SubItems(1).Text = TimespanToString(e.Chapter.StartTime)
                Case "EndTime"
                    item.SubItems(2).Text = TimespanToString(e.Chapter.EndTime)
                Case "HasSubtitles"
                    ' HasSubtitles is the only case marshalled through Invoke, so this row update
                    ' runs on the control's thread. Invoke needs the window handle to exist.
                    Me.Invoke(New SyncHasSubtitles(AddressOf InvokeHasSubtitles), item, e.Chapter.HasSubtitles)
                Case "Enabled"
                    ' Compared first so that an unchanged value neither fires ItemCheck again nor
                    ' repaints the row.
                    If item.Checked <> e.Chapter.Enabled Then
                        item.Checked = e.Chapter.Enabled
                        SetListViewItemColor(item, e.Chapter)
                    End If
            End Select
        End If
    End Sub


    Private Delegate Sub SyncHasSubtitles(ByVal item As ListViewItem, ByVal hasSubtitles As Boolean)

    Private Sub InvokeHasSubtitles(ByVal item As ListViewItem, ByVal hasSubtitles As Boolean)
        item.SubItems(3).Text = HasSubtitlesToString(hasSubtitles)
    End Sub


    Private Sub HandleChapterRemoved(ByVal e As MediaChapterEventArgs) Implements IMediaEditListener.HandleChapterRemoved
        Dim item As ListViewItem = FindListViewItem(e.Chapter)
        Me.ListView.Items.Remove(item)
    End Sub

    ''' <summary>
    ''' Recomputes the start and end columns of every row. This is needed when the offset changes,
    ''' because the stored times themselves stay the same. Every row's Tag must be a MediaChapter.
    ''' </summary>
    Private Sub EvalDispalyTimes()
        For Each item As ListViewItem In Me.ListView.Items
            Dim chapter As MediaChapter = CType(item.Tag, MediaChapter)
            item.SubItems(1).Text = TimespanToString(chapter.StartTime)
            item.SubItems(2).Text = TimespanToString(chapter.EndTime)
        Next
    End Sub

    Private Sub HandleMediaInfoChanged(ByVal e As MediaInfoEventArgs) Implements IMediaEditListener.HandleMediaInfoChanged
        Select Case e.PropertyName
            Case "UserFriendlyOffsetTime"
                EvalDispalyTimes()
        End Select
    End Sub

    Private _lockSelecting As Boolean = False

    ''' <summary>
    ''' Rebuilds every row and copies each chapter's selection state from the controller.
    ''' _lockSelecting is held so that setting item.Selected does not push a partial selection back
    ''' through ListView_SelectedIndexChanged. The Finally block clears the flag even if building a
    ''' row throws.
    ''' </summary>
    Private Sub Refresh() Implements IMediaEditListener.Refresh
        _lockSelecting = True
        Try
            Me.ListView.Items.Clear()
            For Each chapter As MediaChapter In _controller.Media.Chapters
                Dim item As ListViewItem = CreateListViewItem(chapter)
                Me.ListView.Items.Add(item)
                item.Selected = _controller.Selection.GetComponentSelected(item.Tag)
            Next
        Finally
            _lockSelecting = False
        End Try
    End Sub

    Private Sub ResumeLayout() Implements IMediaEditListener.ResumeLayout
        Me.ListView.EndUpdate()
    End Sub

    ''' <summary>
    ''' BeginUpdate and EndUpdate must be called in pairs so that redraws held back during a bulk
    ''' change are released.
    ''' </summary>
    Private Sub SuspendLayout() Implements IMediaEditListener.SuspendLayout
        Me.ListView.BeginUpdate()
    End Sub

    ''' <summary>
    ''' Pulls the selection from the controller into the rows, touching only rows that differ. It
    ''' returns at once when the change started in this list, which stops a loop from list to
    ''' controller and back to list.
    ''' </summary>
    Public Sub HandleSelectionChanged(ByVal e As System.EventArgs) Implements IMediaEditListener.HandleSelectionChanged
        If _lockSelecting Then
            Return
        End If
        _lockSelecting = True
        For Each item As ListViewItem In Me.ListView.Items
            Dim newSelected As Boolean = _controller.Selection.GetComponentSelected(item.Tag)

            If item.Selected <> newSelected Then
                item.Selected = newSelected
            End If
        Next
        _lockSelecting = False
    End Sub

    ''' <summary>
    ''' Pushes the list's selected chapters to the controller, replacing its selection. Any
    ''' exception from the controller is shown to the user instead of being propagated.
    ''' </summary>
    Private Sub ListView_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _listView.SelectedIndexChanged
        If _lockSelecting Then
            Return
        End If
        _lockSelecting = True
        Try
            Dim selection As ArrayList = New ArrayList(Me.ListView.SelectedItems.Count)
            For Each item As ListViewItem In Me.ListView.SelectedItems
                selection.Add(item.Tag)
            Next
            Controller.Selection.SetSelectedComponents(selection, SelectionTypes.Replace)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        Finally
            _lockSelecting = False
        End Try
    End Sub

    Private Sub ListView_AfterLabelEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.LabelEditEventArgs) Handles _listView.AfterLabelEdit
        ' A Nothing label means the edit was abandoned. Blank or whitespace-only text is rejected
        ' with CancelEdit, so the old text stays.
        If Not IsNothing(e.Label) AndAlso e.Label.Trim <> String.Empty Then
            Dim chapter As MediaChapter = CType(Me.ListView.Items(e.Item).Tag, MediaChapter)

            ' Writes to VirtualChapter or Name to match what the row displays, and marks the
            ' chapter CustomNamed only when the text actually changed.
            If chapter.IsVirtualChapter Then
                If Not chapter.VirtualChapter.Equals(e.Label) Then
                    chapter.VirtualChapter = e.Label
                    chapter.CustomNamed = True
                End If
            Else
                If chapter.Name <> e.Label Then
                    chapter.Name = e.Label
                    chapter.CustomNamed = True
                End If
            End If
        Else
            e.CancelEdit = True
        End If
    End Sub

    ''' <summary>
    ''' Set on every mouse down. It is True when the press falls within the first 20 pixels from the
    ''' left, which is taken as the checkbox area.
    ''' </summary>
    Private _clickOnCheckBox As Boolean
    Private Sub ListView_ItemCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles _listView.ItemCheck
        Dim chapter As MediaChapter = CType(Me.ListView.Items(e.Index).Tag, MediaChapter)
        ' Only a click in the checkbox area may toggle Enabled. Any other check change, such as
        ' one from the keyboard, is forced back to the chapter's current state, so the checkbox
        ' keeps matching the model.
        If _clickOnCheckBox Then
            chapter.Enabled = (e.NewValue = CheckState.Checked)
            SetListViewItemColor(Me.ListView.Items(e.Index), chapter)
        Else
            e.NewValue = CType(IIf(chapter.Enabled, CheckState.Checked, CheckState.Unchecked), CheckState)
        End If
    End Sub


    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    <System.ComponentModel.Category("ListView")> _
    Public ReadOnly Property ListView() As System.Windows.Forms.ListView
        Get
            Return _listView
        End Get
    End Property

    Private Sub ListView_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles _listView.MouseDown
        _clickOnCheckBox = e.X <= 20
    End Sub

    Public Sub HandleMediaInfoLoaded(ByVal e As MediaInfoEventArgs) Implements IMediaEditListener.HandleMediaInfoLoaded

    End Sub

    Private Sub _listView_DrawColumnHeader(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawListViewColumnHeaderEventArgs) Handles _listView.DrawColumnHeader
        ' Draws only the header text, in a 14-pixel font and the same grey as enabled rows. The
        ' font is created and disposed on each paint.
        Using listViewHeaderFont As Font = New Font("Segoe UI", 14, FontStyle.Regular, GraphicsUnit.Pixel, 0)

            TextRenderer.DrawText(e.Graphics, e.Header.Text, listViewHeaderFont, e.Bounds, Color.FromArgb(72, 72, 72))
        End Using

    End Sub
End Class
