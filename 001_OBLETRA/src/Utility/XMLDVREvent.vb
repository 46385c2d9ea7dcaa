' Keeps a queue of DVR tuner events that serializes to XML under a DVREventQueue root. Each QItem
' describes one tuned channel, its scheduled, actual and stop times, its capture file and its
' conversion status. The outer class wraps a protected List and exposes it through ICollection, an
' integer indexer and Add, which is the shape XmlSerializer uses for collection types. QItem
' supplies the order used by Sort and BinarySearch and the equality used by Contains, IndexOf and
' Remove, so changing either changes how the queue orders and finds events.
Imports ElvaRia.Components.Configuration
Imports CaptureAndConvert

Namespace Utility
<Serializable()> _
<Xml.Serialization.XmlRoot("DVREventQueue", _
    IsNullable:=True)> _
Public Class XmlDVREvent
    Implements ICollection

    ''' <summary>
    ''' Because this is protected, callers reach items only through the members below, and
    ''' serialization goes through the indexer, Count and Add.
    ''' </summary>
    Protected Property ItemQueue() As List(Of QItem)

    Sub New()
        ItemQueue = New List(Of QItem)
    End Sub

    Public Function Contains(ByVal value As QItem) As Boolean
        Return ItemQueue.Contains(value)
    End Function

    Default Public Property Item(ByVal index As Integer) As QItem
        Get
            Return ItemQueue.Item(index)
        End Get
        Set(ByVal newValue As QItem)
            ItemQueue(index) = newValue
        End Set
    End Property

    Public ReadOnly Property Count() As Integer Implements ICollection.Count
        Get
            Return ItemQueue.Count()
        End Get
    End Property

    ''' <summary>
    ''' Always returns False because the wrapper adds no locking; SyncRoot returns this instance for
    ''' callers that lock on their own.
    ''' </summary>
    Public ReadOnly Property IsSynchronized() As Boolean Implements ICollection.IsSynchronized
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property SyncRoot() As Object Implements ICollection.SyncRoot
        Get
            ' Return a reference to the current instance.
            Return Me
        End Get
    End Property

    ''' <summary>
    ''' Enumerates the live list, so adding or removing items inside a For Each over the queue makes
    ''' the enumerator throw.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return ItemQueue.GetEnumerator()
    End Function

    ''' <summary>
    ''' Orders items with QItem.CompareTo, first by TunerFriendlyID and then by parsed StartTime.
    ''' </summary>
    Sub Sort()
        ItemQueue.Sort()
    End Sub

    ''' <summary>
    ''' Gives a meaningful result only after Sort, because it searches by the same CompareTo order;
    ''' a miss returns the bitwise complement of the insertion point.
    ''' </summary>
    Public Function BinarySearch(ByVal item As QItem) As Integer
        Return ItemQueue.BinarySearch(item)
    End Function
    ''' <summary>
    ''' Matches through QItem.Equals, so an item with a different StopTime or CaptureFile still
    ''' counts as found when its channel fields, StartTime and Status agree.
    ''' </summary>
    Public Function IndexOf(ByVal item As QItem) As Integer
        Return ItemQueue.IndexOf(item)
    End Function

    Sub Clear()
        ItemQueue.Clear()
    End Sub

    ''' <summary>
    ''' Returns the new count, which is the added item's index plus one, not the index itself.
    ''' </summary>
    Public Function Add(ByVal newValue As QItem) As Integer
        ItemQueue.Add(newValue)
        Return ItemQueue.Count
    End Function

    Public Sub CopyTo(ByVal array As Array, ByVal index As Integer) Implements ICollection.CopyTo
        ItemQueue.ToArray.CopyTo(array, index)
    End Sub

    Public Function Remove(ByVal item As QItem) As Boolean
        Return ItemQueue.Remove(item)
    End Function

    Public Function RemoveAll(ByVal match As Predicate(Of QItem)) As Integer
        Return ItemQueue.RemoveAll(match)
    End Function

    Public Function Find(ByVal match As Predicate(Of QItem)) As QItem
        Return ItemQueue.Find(match)
    End Function

    Public Function FindAll(ByVal match As Predicate(Of QItem)) As List(Of QItem)
        Return ItemQueue.FindAll(match)
    End Function

    <System.Xml.Serialization.XmlType("XmlDVREventQItem", AnonymousType:=True)> _
    Public Class QItem
        Implements IComparable(Of QItem)
        <System.Xml.Serialization.XmlAttribute("ID", DataType:="long")> _
        Public Property ID As Long = 0

        <System.Xml.Serialization.XmlAttribute("TunerFriendlyID", DataType:="unsignedByte")> _
        Public Property TunerFriendlyID As Byte = 0

        <System.Xml.Serialization.XmlAttribute("Action")> _
        Public Property Action As TunerActions = TunerActions.IDLE


        <System.Xml.Serialization.XmlAttribute("VideoSource")>
        Public Property VideoSource() As TunerInput = TunerInput.TUNER

        <Xml.Serialization.XmlAttribute("Channel", DataType:="string")> _
        Public Property Channel() As String = String.Empty

        <Xml.Serialization.XmlAttribute("Frequency", DataType:="int")> _
        Public Property Frequency As Integer = 0

        <Xml.Serialization.XmlAttribute("ONID", DataType:="int")> _
        Public Property ONID As Integer = 0

        <Xml.Serialization.XmlAttribute("TSID", DataType:="int")> _
        Public Property TSID As Integer = 0

        <Xml.Serialization.XmlAttribute("SID", DataType:="int")> _
        Public Property SID As Integer = 0

        <Xml.Serialization.XmlAttribute("StartTime", DataType:="string")>
        Public Property StartTime As String = CV247Utility.Instance.GetDateTimeMinValueIn24hrs()

        <Xml.Serialization.XmlAttribute("StartTimeActual", DataType:="string")> _
        Public Property StartTimeActual As String = CV247Utility.Instance.GetDateTimeMinValueIn24hrs()

        <Xml.Serialization.XmlAttribute("StopTime", DataType:="string")> _
        Public Property StopTime As String = CV247Utility.Instance.GetDateTimeMinValueIn24hrs()

        <Xml.Serialization.XmlAttribute("CaptureFile", DataType:="string")>
        Public Property CaptureFile As String = String.Empty

        <Xml.Serialization.XmlAttribute("Status")>
        Public Property Status As ConversionStatus = ConversionStatus.Queuing

        ''' <summary>
        ''' Not written to XML, so every deserialized item starts with False here.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnore()> _
        Public Property IsValidSBEProfile As Boolean = False


        ''' <summary>
        ''' Each of these three methods reparses its stored string through CV247Utility.ParseDate on
        ''' every call.
        ''' </summary>
        Public Function StartTimeValue() As Date
            Return CV247Utility.Instance().ParseDate(Me.StartTime, False)
        End Function

        Public Function StartTimeActualValue() As Date
            Return CV247Utility.Instance().ParseDate(Me.StartTimeActual, False)
        End Function

        Public Function StopTimeValue() As Date
            Return CV247Utility.Instance().ParseDate(Me.StopTime, False)
        End Function

        ''' <summary>
        ''' Labels are padded to 20 characters except Frequency, ONID, TSID and SID. CStr prints
        ''' Status as its numeric value, while Action and VideoSource print their enum names.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim w As Integer = 20
            Return "ID:".PadRight(w) + ID.ToString + vbCrLf + _
                    "TunerFriendlyID:".PadRight(w) + TunerFriendlyID.ToString + vbCrLf + _
                    "VideoSource:".PadRight(w) + VideoSource.ToString + vbCrLf + _
                    "Action:".PadRight(w) + Action.ToString + vbCrLf + _
                    "Channel:".PadRight(w) + Channel + vbCrLf + _
                    "Frequency: " + Frequency.ToString + vbCrLf + _
                    "ONID: " + ONID.ToString + vbCrLf + _
                    "TSID: " + TSID.ToString + vbCrLf + _
                    "SID: " + SID.ToString + vbCrLf + _
                    "StartTime:".PadRight(w) + StartTime + vbCrLf + _
                    "StartTimeActual:".PadRight(w) + StartTimeActual + vbCrLf + _
                    "StopTime:".PadRight(w) + StopTime + vbCrLf + _
                    "CaptureFile:".PadRight(w) + CaptureFile + vbCrLf + _
                    "Status:".PadRight(w) + CStr(Status) + vbCrLf + _
                    "IsValidSBEProfile:".PadRight(w) + IsValidSBEProfile.ToString
        End Function

        'Implement IComparable CompareTo method to provide default sort order.
        Public Function CompareTo(ByVal other As QItem) As Integer Implements System.IComparable(Of QItem).CompareTo
            ' Items on the same tuner sort by start time; otherwise the tuner ID alone decides.
            ' For example, tuner 0 at 22:00 sorts before tuner 1 at 08:00, and on tuner 1 an 08:00
            ' start sorts before a 22:00 start.
            If Me.TunerFriendlyID = other.TunerFriendlyID Then
                Return Collections.Comparer.Default.Compare(Me.StartTimeValue.Ticks, other.StartTimeValue.Ticks)
            End If
            Return Collections.Comparer.Default.Compare(Me.TunerFriendlyID, other.TunerFriendlyID)

        End Function

        Public Overrides Function Equals(ByVal value As Object) As Boolean
            If (value Is Nothing) OrElse Not (TypeOf value Is QItem) Then
                Return False
            End If
            Dim other As QItem = CType(value, QItem)
            ' Action, VideoSource, Channel, StartTimeActual, StopTime and CaptureFile are ignored
            ' here. StartTime is compared as text, so two strings for the same moment written
            ' differently are not equal.
            Return (Me.TunerFriendlyID = other.TunerFriendlyID) AndAlso _
                    (Me.Frequency = other.Frequency) AndAlso _
                    (Me.ONID = other.ONID) AndAlso _
                    (Me.TSID = other.TSID) AndAlso _
                    (Me.SID = other.SID) AndAlso _
                    (Me.StartTime.Equals(other.StartTime)) AndAlso _
                    (Me.Status.Equals(other.Status))
        End Function

        ''' <summary>
        ''' Uses the same tuner and tuning fields as Equals but leaves out StartTime and Status, so
        ''' two recordings of one channel at different times match; Nothing gives False.
        ''' </summary>
        Public Function IsSameChannel(ByVal m_item As QItem) As Boolean
            If IsNothing(m_item) Then Return False
            Return (TunerFriendlyID = m_item.TunerFriendlyID) AndAlso _
                         (Frequency = m_item.Frequency) AndAlso _
                         (ONID = m_item.ONID) AndAlso _
                         (TSID = m_item.TSID) AndAlso _
                         (SID = m_item.SID)
        End Function

        Public Function CanBeDeleted() As Boolean
            ' An item can be deleted only once its stop time is more than six days past. A stop 7
            ' days ago gives 7 > 6 and True, while a stop exactly 6 days ago or a future stop
            ' gives False.
            If StopTimeValue() < Now Then
                Return New TimeSpan(Now.Ticks - StopTimeValue.Ticks).TotalDays > 6
            End If

            Return False
        End Function

        Public Function IsScheduleCaptureItem() As Boolean
            Return (Action = TunerActions.START_CAPTURE_SCHEDULE)
        End Function

        Public Function IsScheduleStartTimeExpired() As Boolean
            ' Returns True when the start has passed or falls within the next five seconds. With
            ' Now at 12:00:00, a 12:00:03 start is before 12:00:05 and so counts as expired.
            Return StartTimeValue() < Now.AddSeconds(5)
        End Function

    End Class


End Class
End Namespace
