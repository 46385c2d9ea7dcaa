' A Windows Forms list of tracked items fed by the track manager: StartTrack subscribes to the
' manager's TrackAdded event and loads every current listener, and later listeners arrive through
' that handler. AddTrack adds the rows, accepting only categories that match the Filter regex, and
' it caps the list at MaxCount by dropping the oldest row. Listener Changed and StatusChanged
' events and manager TrackAdded events are marshalled onto the UI thread with Invoke before the
' list is touched. EndTrack undoes every subscription and empties the list.
Option Strict On
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

Public Class TrackView
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Maps a listener ID to its ListViewItem and holds exactly the IDs of the rows shown, so
    ''' AddTrack, RemoveIfExceedMax and EndTrack change the table and the list together.
    ''' </summary>
    Private _trackItems As New Hashtable
    ''' <summary>
    ''' Built from Filter; Nothing means every category is accepted.
    ''' </summary>
    Private _filterRegex As Regex
    Private _filter As String
    Private _maxCount As Integer = 100

    Private Delegate Sub TrackDelegate(ByVal id As Guid)

    ' Create object used for synchronization
    Private Shared _syncLockObj As New Object()

    Public Sub New()
        InitializeComponent()
    End Sub

    <System.ComponentModel.Category("Track")> _
    <System.ComponentModel.DefaultValue("")> _
    Public Property Filter() As String
        Get
            Return _filter
        End Get
        Set(ByVal Value As String)
            ' Setting Filter only affects tracks added later; rows already shown are not filtered
            ' again.
            If Not Object.Equals(_filter, Value) Then
                _filter = Value

                If (_filter IsNot Nothing AndAlso _filter IsNot String.Empty) Then
                    _filterRegex = New Regex(_filter)
                Else
                    _filterRegex = Nothing
                End If

            End If
        End Set
    End Property

    Private Function GetProcentageText(ByVal track As ITrackListener) As String
        ' Value is scaled against the range width without subtracting MinValue: Value 25, MinValue
        ' 0 and MaxValue 200 give 2500 / 200 = 12.5, shown as "12.50%".
        Dim progress As Double = CDbl(track.Value * 100) / CDbl(track.MaxValue - track.MinValue)
        Return String.Format("{0:f2}%", progress)
    End Function

    <System.ComponentModel.Category("Track")> _
    <System.ComponentModel.DefaultValue(100)> _
    Public Property MaxCount() As Integer
        Get
            Return _maxCount
        End Get
        Set(ByVal Value As Integer)
            If Not Object.Equals(_maxCount, Value) Then
                _maxCount = Value
            End If
        End Set
    End Property

    Public Sub StartTrack()
        SyncLock _syncLockObj
            ListView.SuspendLayout()

            Try
                ' Removing the handler before adding it keeps a single subscription when
                ' StartTrack is called again.
                RemoveHandler TrackManagerAccessor.Manager("").TrackAdded, AddressOf TrackManagerTrackAdded
                AddHandler TrackManagerAccessor.Manager("").TrackAdded, AddressOf TrackManagerTrackAdded

                Dim listeners As IEnumerable = TrackManagerAccessor.Manager("").GetListeners()
                ' AddTrack skips IDs already present, so a listener that also arrives through
                ' TrackAdded is not listed twice.
                For Each tracker As ITrackListener In listeners
                    AddTrack(tracker)
                Next
            Finally
                ListView.ResumeLayout()
            End Try
        End SyncLock
    End Sub

    Public Sub TrackManagerTrackAdded(ByVal sender As Object, ByVal id As Guid)
        ' The manager may raise TrackAdded off the UI thread; Invoke runs the Guid overload on the
        ' UI thread and blocks until it finishes.
        Me.Invoke(New TrackDelegate(AddressOf TrackManagerTrackAdded), id)

    End Sub

    Private Sub TrackManagerTrackAdded(ByVal id As Guid)
        ListView.SuspendLayout()
        Try
            Dim tracker As ITrackListener = TrackManagerAccessor.Manager("").GetListenerByID(id)
            ' A listener the manager no longer knows is ignored.
            If tracker IsNot Nothing Then
                AddTrack(tracker)
            End If
        Finally
            ListView.ResumeLayout()
        End Try
    End Sub

    Public Sub TrackChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim track As ITrackListener = DirectCast(sender, ITrackListener)
        ' Handles both Changed and StatusChanged; the sender must be an ITrackListener or
        ' DirectCast throws.
        Me.Invoke(New TrackDelegate(AddressOf UpdateTrack), track.ID)
    End Sub

    Private Sub UpdateTrack(ByVal id As Guid)
        SyncLock _syncLockObj
            ' Hashtable returns Nothing for a missing key, so an update for a row already dropped
            ' by RemoveIfExceedMax or EndTrack does nothing.
            Dim item As ListViewItem = DirectCast(_trackItems(id), ListViewItem)

            If item IsNot Nothing Then
                Dim track As ITrackListener = DirectCast(item.Tag, ITrackListener)

                Dim prog As Single = CSng(track.Value / 100)

                Dim newValue As String = GetProcentageText(track)
                ' Each column is written only when its text differs. The subitems are name,
                ' category, percent, status, start time, duration and URI in that order, as
                ' AddTrack builds them.
                If (newValue <> item.SubItems(2).Text) Then
                    item.SubItems(2).Text = newValue
                End If
                newValue = track.Status
                If (newValue <> item.SubItems(3).Text) Then
                    item.SubItems(3).Text = newValue
                End If
                newValue = track.StartTime.ToString()
                If (newValue <> item.SubItems(4).Text) Then
                    item.SubItems(4).Text = newValue
                End If
                Dim dur As TimeSpan = track.Duration
                ' Only the Hours part is shown, so days are dropped: 1 day 2 h 3 min 4 s displays
                ' as "02:03:04".
                newValue = String.Format("{0:d2}:{1:d2}:{2:d2}", dur.Hours, dur.Minutes, dur.Seconds)
                If (newValue <> item.SubItems(5).Text) Then
                    item.SubItems(5).Text = newValue
                End If
            End If
        End SyncLock
    End Sub

    Public Sub AddTrack(ByVal track As ITrackListener)
        If (Not _trackItems.Contains(track.ID)) Then
            ' The filter is matched against Category, not Name.
            If (_filterRegex Is Nothing OrElse _filterRegex.IsMatch(track.Category)) Then

                ' Runs before the insert: with 100 rows and MaxCount 100, one row is dropped and
                ' one added, so the count stays at 100.
                RemoveIfExceedMax()

                Dim item As New ListViewItem(track.Name)

                item.SubItems.Add(track.Category)
                item.SubItems.Add(GetProcentageText(track))

                item.SubItems.Add(track.Status)

                item.SubItems.Add(track.StartTime.ToString())

                ' Duration starts at zero and is refreshed by UpdateTrack on the first Changed or
                ' StatusChanged event.
                item.SubItems.Add("00:00:00")
                item.SubItems.Add(track.Uri)

                item.Tag = track
                _trackItems.Add(track.ID, item)

                ' Inserting at index 0 puts the newest row first, so the last row is the oldest.
                ListView.Items.Insert(0, item)

                ' The handlers are attached after the row and table entry exist, so any later
                ' event finds its item.
                AddHandler track.Changed, AddressOf TrackChanged
                AddHandler track.StatusChanged, AddressOf TrackChanged
            End If

        End If
    End Sub

    Private Sub RemoveIfExceedMax()
        If (ListView.Items.Count >= MaxCount) Then
            ' The last row is the oldest; its table entry and handlers go with it, so later events
            ' for it are ignored.
            Dim index As Integer = ListView.Items.Count - 1
            Dim track As ITrackListener = CType(ListView.Items(index).Tag, ITrackListener)

            _trackItems.Remove(track.ID)

            RemoveHandler track.Changed, AddressOf TrackChanged
            RemoveHandler track.StatusChanged, AddressOf TrackChanged

            ListView.Items.RemoveAt(index)
        End If
    End Sub

    Public Sub EndTrack()
        SyncLock _syncLockObj
            RemoveHandler TrackManagerAccessor.Manager("").TrackAdded, AddressOf TrackManagerTrackAdded
            _trackItems.Clear()

            For Each item As ListViewItem In ListView.Items
                Dim track As ITrackListener = DirectCast(item.Tag, ITrackListener)

                ' Detaching each row's handlers stops listeners from keeping this control
                ' referenced or calling into it.
                RemoveHandler track.Changed, AddressOf TrackChanged
                RemoveHandler track.StatusChanged, AddressOf TrackChanged
            Next

            ListView.Items.Clear()
        End SyncLock
    End Sub

    Private Sub ListView_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListView.DoubleClick
        If (ListView.SelectedIndices.Count > 0) Then
            Dim item As ListViewItem = ListView.SelectedItems(0)

            If (item IsNot Nothing) Then
                ' Column 6 holds the URI set in AddTrack; Process.Start opens it with the shell's
                ' default handler.
                Dim uri As String = item.SubItems(6).Text
                If Not String.IsNullOrEmpty(uri) Then
                    Process.Start(uri)
                End If

            End If
        End If

    End Sub

End Class
