' Shows one row per track listener from a TracksSource, newest at the top, with cell text computed
' from TrackColumnHeader settings. The view listens to the source's TrackAdded and StatusChanged
' events and to each listener's Changed event, and marshals every update to the UI thread before
' touching rows. Two maps tie each listener to its row and each track ID to its listener; AddTrack
' and RemoveItem keep them in step with the rows. Columns come from the designer or from XML
' passed to Configure, and a double-click runs an optional command on the selected track.
Imports System
Imports System.Xml
Imports System.Collections
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Design
Imports System.Reflection

#Region " Classes "

Public Class TrackListView

    ''' <summary>
    ''' Maps each listener to its ListViewItem, so a Changed event can find the row to update.
    ''' </summary>
    Private _trackItems As New Hashtable
    ''' <summary>
    ''' Maps a track ID to its listener, so a track already shown never gets a second row.
    ''' </summary>
    Private _idTracks As New Hashtable

    Private _maxCount As Integer = 100
    Private _commandType As Type
    Private _tracksSource As TracksSource = Nothing

    ''' <summary>
    ''' Shadowed only to attach the column editor and content serialization, so the designer creates
    ''' TrackColumnHeader columns.
    ''' </summary>
    <Editor(GetType(TrackColumnHeaderCollectionEditor), GetType(UITypeEditor)), _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Content)> _
    Public Shadows ReadOnly Property Columns() As ListView.ColumnHeaderCollection
        Get
            Return MyBase.Columns
        End Get
    End Property

    <DefaultValue(100)> Public Property MaxCount() As Integer
        Get
            Return _maxCount
        End Get
        Set(ByVal Value As Integer)
            If Not Object.Equals(_maxCount, Value) Then
                _maxCount = Value
            End If
        End Set
    End Property

    Public Property CommandType() As Type
        Get
            Return _commandType
        End Get
        Set(ByVal Value As Type)
            If Not Object.Equals(_commandType, Value) Then
                _commandType = Value
            End If
        End Set
    End Property

    <TypeConverter(GetType(TracksSourceConverter)), DefaultValue(CType(Nothing, String))> _
    Public Property TracksSource() As ElvaRia.Tracking.TracksSource
        Get
            Return _tracksSource
        End Get
        Set(ByVal Value As ElvaRia.Tracking.TracksSource)
            ' Unhooks the old source before hooking the new one, so only the current source can
            ' add or clear rows.
            If Not Object.Equals(_tracksSource, Value) Then
                If Not (_tracksSource Is Nothing) Then
                    RemoveHandler _tracksSource.TrackAdded, AddressOf TracksSourceTrackAdded
                    RemoveHandler _tracksSource.StatusChanged, AddressOf TrackSourceStatusChanged
                End If
                _tracksSource = Value
                If Not (Value Is Nothing) Then
                    AddHandler _tracksSource.TrackAdded, AddressOf TracksSourceTrackAdded
                    AddHandler _tracksSource.StatusChanged, AddressOf TrackSourceStatusChanged
                End If
            End If
        End Set
    End Property

    Private Sub TracksSourceTrackAdded(ByVal sender As Object, ByVal e As TrackAddedEventArgs)
        ' Source events arrive on the remoting thread of a one-way call. BeginInvoke lets it return
        ' at once: the add makes remote calls whose callbacks can come back over the connection that
        ' thread serves, so waiting here (Invoke) deadlocks under Mono. Needs the control's handle.
        Me.BeginInvoke(New TrackAddedHandler(AddressOf InvokTrackAdd), New Object() {sender, e})
    End Sub

    Private Sub TrackSourceStatusChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Invoke waits until the UI thread finishes. Online loads every listener from the source,
        ' Disposed removes every row, and other statuses are ignored.
        If _tracksSource.Status = TrackStatus.Online Then
            Me.Invoke(New MethodInvoker(AddressOf AddTracks))
        ElseIf _tracksSource.Status = TrackStatus.Disposed Then
            Me.Invoke(New MethodInvoker(AddressOf ClearTracks))
        End If
    End Sub

    Private Sub ClearTracks()
        ' Copies the rows first, because RemoveItem removes them from Items during the loop.
        Dim items As ArrayList = New ArrayList(MyBase.Items)
        Dim item As ListViewItem
        For Each item In items
            RemoveItem(item)
        Next
    End Sub

    Private Sub AddTracks()
        Me.SuspendLayout()
        Dim track As ITrackListener
        For Each track In Me.TracksSource.GetTrackListeners
            ' A listener for a track already shown is disposed, and the row keeps the listener it
            ' already holds for that ID.
            If Not _idTracks.Contains(track.ID) Then
                AddTrack(track)
            Else
                track.Dispose()
            End If
        Next
        ' Selects the top row when nothing is selected yet.
        If Me.SelectedIndices.Count = 0 And Me.Items.Count > 0 Then
            MyBase.Items(0).Selected = True
        End If
        Me.ResumeLayout()
    End Sub

    Private Sub InvokeTrackChanged(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        Me.SuspendLayout()
        Dim index As Integer
        For index = 0 To MyBase.Columns.Count - 1
            Dim colHeader As TrackColumnHeader = CType(MyBase.Columns(index), TrackColumnHeader)
            ' Recomputes only cells whose bound property matches the changed one, ignoring case,
            ' plus every custom-eval column, whose text may depend on any property. For example, a
            ' change to "Progress" updates a column bound to "progress". Column index i maps to
            ' subitem i, because subitem 0 holds the item text.
            If colHeader.CustomEval OrElse CaseInsensitiveComparer.Default.Compare(e.PropertyName, colHeader.PropertyName) = 0 Then
                Dim text As String = GetDisplayText(index, DirectCast(sender, ITrackListener))
                Dim item As ListViewItem = DirectCast(_trackItems(sender), ListViewItem)
                ' Writing only when the text differs avoids repainting unchanged cells.
                If item.SubItems(index).Text <> text Then
                    item.SubItems(index).Text = text
                End If
            End If
        Next
        Me.ResumeLayout()
    End Sub

    Private Function GetDisplayText(ByVal index As Integer, ByVal track As ITrackListener) As String
        Dim colHeader As TrackColumnHeader = CType(MyBase.Columns(index), TrackColumnHeader)
        Dim val As Object = Nothing
        If Not colHeader.CustomEval Then
            If Not colHeader.PropertyName Is Nothing Then
                ' Names starting with a colon select fixed listener fields. Any other name reads
                ' the listener's property of that name, and a missing property shows as empty.
                Select Case colHeader.PropertyName.ToLower
                    Case ":id" : val = track.ID
                    Case ":category" : val = track.Category
                    Case ":name" : val = track.Name
                    Case ":status" : val = track.Status
                    Case Else
                        val = track(colHeader.PropertyName)
                        If val Is Nothing Then val = String.Empty
                End Select
            Else
                val = String.Empty
            End If
            ' With FormatString "{0:D4}" and a value of 42, the cell shows "0042". With
            ' FormatString "{0}", FormatProvider TimeSpanFormatter and a span of 1 h 2 min 3 s, it
            ' shows "01:02:03".
            If colHeader.FormatString <> "" Then
                If colHeader.FormatProvider Is Nothing Then
                    Return String.Format(colHeader.FormatString, val)
                Else
                    Return String.Format(DirectCast(Activator.CreateInstance(colHeader.FormatProvider), IFormatProvider), colHeader.FormatString, New Object() {val})
                End If
            Else
                Return val.ToString
            End If
        Else
            ' A new evaluator is created for every cell it fills, so EvaluatorType must be set and
            ' the type needs a public parameterless constructor.
            Return DirectCast(Activator.CreateInstance(colHeader.EvaluatorType), ITrackListViewEvaluator).Eval(track)
        End If
    End Function

    Private Sub TrackChanged(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        ' Changed may be raised off the UI thread. BeginInvoke queues the update on the UI thread
        ' without making the raising thread wait.
        Me.BeginInvoke(New TrackChangedHandler(AddressOf InvokeTrackChanged), New Object() {sender, e})
    End Sub

    Private Sub RemoveItem(ByVal item As ListViewItem)
        Dim track As ITrackListener = DirectCast(item.Tag, ITrackListener)
        ' Disposes and unhooks the listener, then drops it from both maps and from the rows, so
        ' none of the three keeps an entry the others lack.
        track.Dispose()
        RemoveHandler track.Changed, AddressOf TrackChanged
        _idTracks.Remove(track.ID)
        _trackItems.Remove(track)
        MyBase.Items.Remove(item)
    End Sub

    Private Sub RemoveIfExceedMax()
        ' New rows go in at the top, so the bottom row is the oldest and is the one evicted. With
        ' MaxCount 100 and 100 rows, one row is removed before the next insert, leaving 100.
        If MyBase.Items.Count >= MaxCount Then
            Dim item As ListViewItem = MyBase.Items(MyBase.Items.Count - 1)
            RemoveItem(item)
        End If
    End Sub

    Private Sub AddTrack(ByVal track As ITrackListener)
        RemoveIfExceedMax()
        Dim item As ListViewItem = Nothing
        Dim i As Integer
        ' The first column becomes the item text and the rest become subitems, matching the
        ' indices InvokeTrackChanged uses. With no columns, an item with empty text is used.
        For i = 0 To MyBase.Columns.Count - 1
            If item Is Nothing Then
                item = New ListViewItem(GetDisplayText(i, track))
            Else
                item.SubItems.Add(GetDisplayText(i, track))
            End If
        Next
        If item Is Nothing Then
            item = New ListViewItem(String.Empty)
        End If

        ' Hashtable.Add throws if the ID is already present, so both callers check _idTracks
        ' first.
        _idTracks.Add(track.ID, track)

        item.Tag = track
        _trackItems.Add(track, item)
        MyBase.Items.Insert(0, item)

        ' Changed is hooked last, after the row is in _trackItems, which InvokeTrackChanged reads.
        AddHandler track.Changed, AddressOf TrackChanged
    End Sub

    Private Sub InvokTrackAdd(ByVal sender As Object, ByVal e As TrackAddedEventArgs)
        Me.SuspendLayout()
        ' The track may already be shown if a status change loaded all listeners first. Otherwise
        ' its listener is fetched from the source's manager by ID.
        If Not _idTracks.Contains(e.ID) Then
            AddTrack(Me.TracksSource.Manager.GetListenerByID(e.ID))
        End If

        If Me.SelectedIndices.Count = 0 And Me.Items.Count > 0 Then
            MyBase.Items(0).Selected = True
        End If

        Me.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Rebuilds the view from XML. maxCount defaults to 100, and command names an ICommand type.
    ''' Each column element gives text, width (default 60), textAlign (an enum name, default Left),
    ''' property, format, customVal, evaluator and formatProvider. Malformed numbers, booleans or
    ''' alignments throw, and a type name that is not found leaves that setting Nothing.
    ''' </summary>
    Public Sub Configure(ByVal element As XmlElement)

        MaxCount = CInt(GetAttribute(element, "maxCount", "100"))
        Dim command As String = GetAttribute(element, "command", String.Empty)
        If command <> String.Empty Then
            CommandType = Type.GetType(command)
        End If
        ' Existing columns are replaced, not merged.
        MyBase.Columns.Clear()
        Dim colNode As XmlElement
        For Each colNode In element.SelectNodes("column")
            Dim column As New TrackColumnHeader
            column.Text = colNode.GetAttribute("text")
            column.Width = Integer.Parse(GetAttribute(colNode, "width", "60"))
            column.TextAlign = CType([Enum].Parse(GetType(HorizontalAlignment), GetAttribute(colNode, "textAlign", HorizontalAlignment.Left.ToString)), HorizontalAlignment)
            column.PropertyName = GetAttribute(colNode, "property", String.Empty)
            column.FormatString = GetAttribute(colNode, "format", String.Empty)
            column.CustomEval = Boolean.Parse(GetAttribute(colNode, "customVal", Boolean.FalseString))
            Dim evaluator As String = GetAttribute(colNode, "evaluator", String.Empty)
            If evaluator <> String.Empty Then
                column.EvaluatorType = Type.GetType(evaluator)
            End If
            Dim formatProvider As String = GetAttribute(colNode, "formatProvider", String.Empty)
            If formatProvider <> String.Empty Then
                column.FormatProvider = Type.GetType(formatProvider)
            End If
            MyBase.Columns.Add(column)
        Next
    End Sub

    ''' <summary>
    ''' XmlElement.GetAttribute returns an empty string for a missing attribute, so this helper
    ''' tells missing from empty. A column with no width attribute gets "60", while width="" reaches
    ''' Integer.Parse and throws.
    ''' </summary>
    Private Function GetAttribute(ByVal element As XmlElement, ByVal name As String, ByVal [default] As String) As String
        If element.HasAttribute(name) Then
            Return element.GetAttribute(name)
        Else
            Return [default]
        End If
    End Function

    Private Sub TrackListView_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.DoubleClick
        If Me.SelectedIndices.Count = 1 AndAlso Not Me.CommandType Is Nothing Then
            ' Creates a new command object for each double-click and passes it the listener stored
            ' in the row's Tag. Nothing happens with zero or several rows selected, or with no
            ' CommandType.
            DirectCast(Activator.CreateInstance(Me.CommandType), ICommand).Execute(DirectCast(Me.SelectedItems(0).Tag, ITrackListener))
        End If
    End Sub
End Class

#End Region
