' Shows a running text trace for each track from a TracksSource, built from the track properties
' named in PropertyNames. Source events are handed to the control's thread. TrackAdded and Changed
' events append to per-track StringBuilders kept in _idText, and status changes load or clear all
' tracks. Tracks are kept in insertion order in _tracks and by ID in _idTracks, and the oldest is
' evicted once MaxCount is reached. Setting SelectedId swaps the displayed text to that track's
' buffer. Later changes to the selected track are appended to both the buffer and the box.
Imports System.ComponentModel
Imports System.Collections.Specialized
Imports System.Text
Imports System.Xml

#Region "Class TrackTraceBox"
Public Class TrackTraceBox
    Inherits RichTextBox

#Region "Member Variable"
    ''' <summary>
    ''' The three collections are kept in step: AddTrack fills all of them for a track's ID and
    ''' RemoveItem empties all of them.
    ''' </summary>
    Private _idTracks As New Hashtable()
    ''' <summary>
    ''' Listeners in insertion order; index 0 is the oldest and is the one RemoveIfExceedMax evicts.
    ''' </summary>
    Private _tracks As New ArrayList()
    ''' <summary>
    ''' Maps a track ID to the StringBuilder holding that track's whole trace text.
    ''' </summary>
    Private _idText As New Hashtable()

#End Region

#Region "Limitation Properties"
    ''' <summary>
    ''' Read only when a track is added, so lowering it does not trim existing tracks at once; each
    ''' later add evicts at most one.
    ''' </summary>
    Private _maxCount As Integer = 100
    <DefaultValue(100)> _
    Public Property MaxCount As Integer
        Get
            Return _maxCount
        End Get
        Set(ByVal Value As Integer)
            If Not Object.Equals(_maxCount, Value) Then
                _maxCount = Value
            End If

        End Set
    End Property

#End Region

#Region "Properties Enum"
    ''' <summary>
    ''' Filled by Configure; its order sets the order of lines in a new track's initial trace, and
    ''' IsTrace matches against it ignoring case.
    ''' </summary>
    Private _propertyNames As New StringCollection()

    Public ReadOnly Property PropertyNames() As StringCollection
        Get
            Return _propertyNames
        End Get
    End Property
#End Region

#Region "Selected Track"
    Private _selectedId As Guid = Guid.Empty
    <Browsable(False), DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property SelectedId() As Guid
        Get
            Return _selectedId
        End Get
        Set(ByVal Value As Guid)
            If Not Object.Equals(_selectedId, Value) Then
                _selectedId = Value
                ' An unknown ID, including the Guid.Empty sent when nothing is selected, finds no
                ' buffer and clears the box.
                Dim trace As StringBuilder = CType(_idText(Value), StringBuilder)
                If trace IsNot Nothing Then
                    Text = trace.ToString()
                Else
                    Clear()
                End If
            End If
        End Set
    End Property

#End Region

#Region "Tracks Source"
    Private _tracksSource As TracksSource = Nothing
    <DefaultValue(CStr(Nothing))> _
    <TypeConverter(GetType(TracksSourceConverter))> _
    Public Property TracksSource() As TracksSource
        Get
            Return _tracksSource
        End Get
        Set(ByVal Value As TracksSource)
            If Not Object.Equals(_tracksSource, Value) Then
                If _tracksSource IsNot Nothing Then
                    RemoveHandler _tracksSource.TrackAdded, AddressOf TracksSourceTrackAdded
                    RemoveHandler _tracksSource.StatusChanged, AddressOf TrackSourceStatusChanged
                End If
                _tracksSource = Value
                If Value IsNot Nothing Then
                    ' Source events may arrive off the UI thread, so the handlers below marshal
                    ' the work (added and changed tracks without waiting, as in TrackListView).
                    AddHandler _tracksSource.TrackAdded, AddressOf TracksSourceTrackAdded
                    AddHandler _tracksSource.StatusChanged, AddressOf TrackSourceStatusChanged
                End If
            End If

        End Set
    End Property
    Private Sub TracksSourceTrackAdded(ByVal sender As Object, ByVal e As TrackAddedEventArgs)
        ' BeginInvoke queues the add without blocking the source's thread; InvokTrackAdd then
        ' checks for a duplicate ID on the UI thread.
        Me.BeginInvoke(New TrackAddedHandler(AddressOf InvokTrackAdd), sender, e)
    End Sub
    Private Sub TrackSourceStatusChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Invoke blocks until the UI thread has synchronized the tracks: Online loads every
        ' current listener, Null (no manager) drops them all, and Offline leaves the shown tracks
        ' in place.
        If _tracksSource.Status = TrackStatus.Online Then
            Me.Invoke(New MethodInvoker(AddressOf AddTracks))
        ElseIf _tracksSource.Status = TrackStatus.Null Then
            Me.Invoke(New MethodInvoker(AddressOf ClearTracks))
        End If
    End Sub

    Private Sub ClearTracks()
        ' Iterates over a copy because RemoveItem removes from _tracks during the loop.
        For Each track As ITrackListener In New ArrayList(_tracks)
            RemoveItem(track)
        Next
    End Sub

    Private Sub AddTracks()
        For Each track As ITrackListener In Me.TracksSource.GetTrackListeners()
            ' GetTrackListeners builds new listener objects on each call, so one whose ID is
            ' already held is disposed rather than kept.
            If Not _idTracks.Contains(track.ID) Then
                AddTrack(track)
            Else
                track.Dispose()
            End If
        Next
    End Sub

#End Region

#Region "Handle View Updated"
    Private Function IsTrace(ByVal name As String) As Boolean
        For Each id As String In PropertyNames
            If CaseInsensitiveComparer.Default.Compare(name, id) = 0 Then
                Return True
            End If
        Next
        Return False
    End Function

    Private Sub InvokeTrackChanged(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        If IsTrace(CStr(e.PropertyName)) Then
            Dim track As ITrackListener = CType(sender, ITrackListener)
            Dim trace As StringBuilder = CType(_idText(track.ID), StringBuilder)
            ' Entries are joined with CrLf only between them: a buffer "A" receiving "B" becomes
            ' "A", CrLf, "B", while an empty buffer just receives "B"; the box repeats the same
            ' steps when this track is selected, so the two stay identical.
            If trace.Length > 0 Then
                trace.Append(ControlChars.CrLf)
                If Object.Equals(SelectedId, track.ID) Then
                    AppendText(ControlChars.CrLf)
                End If
            End If
            trace.Append(e.NewValue)
            If Object.Equals(SelectedId, track.ID) Then
                AppendText(CStr(e.NewValue))
            End If
        End If
    End Sub

    Private Sub TrackChanged(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        Me.BeginInvoke(New TrackChangedHandler(AddressOf InvokeTrackChanged), sender, e)
    End Sub

    Private Sub RemoveItem(ByVal track As ITrackListener)
        ' Disposing first and then unhooking Changed stops further change events being queued for
        ' a track that is leaving the maps.
        track.Dispose()
        RemoveHandler track.Changed, AddressOf TrackChanged
        _idTracks.Remove(track.ID)
        _idText.Remove(track.ID)
        _tracks.Remove(track)
    End Sub

    Private Sub RemoveIfExceedMax()
        ' With MaxCount 100 and 100 tracks held, the first one added is removed before the new one
        ' goes in, leaving 100.
        If _tracks.Count >= MaxCount Then
            RemoveItem(CType(_tracks(0), ITrackListener))
        End If
    End Sub

    Private Sub AddTrack(ByVal track As ITrackListener)
        RemoveIfExceedMax()
        Dim trace As New StringBuilder()
        ' Builds the initial trace from current values: with PropertyNames state;msg, where state
        ' is "run" and msg is Nothing, the trace is just "run".
        For Each propertyName As String In PropertyNames
            If track Is Nothing Then
                Continue For
            End If
            If track(propertyName) IsNot Nothing Then
                If trace.Length > 0 Then
                    trace.Append(ControlChars.CrLf)
                End If
                trace.Append(track(propertyName))
            End If
        Next
        ' Hashtable.Add throws on a duplicate ID, so callers check _idTracks first.
        _idTracks.Add(track.ID, track)
        _tracks.Add(track)
        _idText.Add(track.ID, trace)
        AddHandler track.Changed, AddressOf TrackChanged
    End Sub

    Private Sub InvokTrackAdd(ByVal sender As Object, ByVal e As TrackAddedEventArgs)
        SuspendLayout()
        If Not _idTracks.Contains(e.ID) Then
            ' The event carries an ID rather than a listener, so the listener is fetched by ID
            ' from the source's manager.
            AddTrack(Me.TracksSource.Manager.GetListenerByID(e.ID))
        End If
        ResumeLayout()
    End Sub
#End Region

    Public Sub Configure(ByVal element As XmlElement)
        If element.HasAttribute("maxCount") Then
            ' Int32.Parse throws on a non-numeric attribute value.
            MaxCount = Int32.Parse(element.GetAttribute("maxCount"))
        End If

        If element.HasAttribute("trace") Then
            ' Names are split on semicolons and appended to any already present; a trailing
            ' semicolon adds an empty name.
            Dim traceEnumList As String() = element.GetAttribute("trace").Split(";"c)
            For Each traceEnum As String In traceEnumList
                PropertyNames.Add(traceEnum)
            Next
        End If
    End Sub
End Class
#End Region
