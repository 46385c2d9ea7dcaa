Namespace Utility
''' <summary>
''' The DVR optimise (transcode) request of one recording: the ".add" file in the capture folder, holding one
''' AddQueue item with the chapters to keep and the library metadata.
''' </summary>
<Serializable()> _
<Xml.Serialization.XmlRoot("VideoRecorderLog", IsNullable:=True)> _
Public Class XmlDVROptimise
    <Xml.Serialization.XmlElement(ElementName:="AddQueue")> _
    Public Property QueueItem() As QItem

    Sub New()

    End Sub

    <System.Xml.Serialization.XmlType("XmlDVROptimiseQItem", AnonymousType:=True)> _
    Public Class QItem
        Public Property ID() As String = String.Empty
        Public Property Title() As String = String.Empty
        Public Property Filename() As String = String.Empty
        ''' <summary>
        ''' "1" for an external file, "0" for a tuner recording.
        ''' </summary>
        Public Property SourceType As String = XmlDVRExternal.QItem.SOURCE_TYPE_EXTERNAL
        Public Property IconResource As String = String.Empty
        ''' <summary>
        ''' Chapter names, the split points ("1|2"), their times ("0|end") and the chapters to keep.
        ''' </summary>
        Public Property ChapterNames As String = String.Empty
        Public Property SplitPoints As String = String.Empty
        Public Property SplitRefTimePoints As String = String.Empty
        Public Property RequiredChapters As String = String.Empty
        ''' <summary>
        ''' The message of the last failed transcode; empty when none failed.
        ''' </summary>
        Public Property TranscodeError As String = String.Empty
        Public Property Description As String = String.Empty
        Public Property Series As String = String.Empty
        Public Property Rating As String = String.Empty
        Public Property Channel As String = String.Empty
        Public Property BroadcastDate As String = String.Empty
        Public Property Year As String = String.Empty
        Public Property Creator As String = String.Empty

        Public Function IsExternalFile() As Boolean
            Return SourceType = XmlDVRExternal.QItem.SOURCE_TYPE_EXTERNAL
        End Function

        Public Function IsTranscodeError() As Boolean
            Return Not String.IsNullOrEmpty(TranscodeError)
        End Function

        Public Overrides Function ToString() As String
            Dim w As Integer = 20
            Return "ID:".PadRight(w) & ID & vbCrLf &
                   "Title:".PadRight(w) & Title & vbCrLf &
                   "Filename:".PadRight(w) & Filename & vbCrLf &
                   "SourceType:".PadRight(w) & SourceType & vbCrLf &
                   "SplitPoints:".PadRight(w) & SplitPoints & vbCrLf &
                   "RequiredChapters:".PadRight(w) & RequiredChapters
        End Function
    End Class
End Class

''' <summary>
''' Progress of a tuner's DVB-T channel scan (T&lt;id&gt;_scan_progress.xml), written by the recorder, read by the UI.
''' </summary>
<Serializable()> _
<Xml.Serialization.XmlRoot("ScanDVBTProgress", IsNullable:=True)> _
Public Class XmlDVRScanDVBTProgress
    Sub New()

    End Sub

    ''' <summary>
    ''' Per cent done, 0 to 100.
    ''' </summary>
    Public Property ScanProgress As Integer = 0
    Public Property NumberOfChannelsFound As Integer = 0
End Class

''' <summary>
''' The DVR tuners by friendly ID.
''' </summary>
Public Enum TunerEnum As Byte
    ID_1 = 1
    ID_2
    ID_3
    ID_4
    ID_5
    ID_6
End Enum

''' <summary>
''' A tuner action shown in the DVR's schedule and recording lists: the action and its tuner.
''' </summary>
Public Class TunerScheduleItem
    Public Property m_tuner As OBLETRA.TunerConfig.Tuner
    Public Property tunerFriendlyID As Byte
    Public Property Aborted As Boolean = False

    Public Function IsTunerScheduleCapturingStarted() As Boolean
        Return Not IsNothing(m_tuner) AndAlso m_tuner.IsTunerScheduleCapturingStarted()
    End Function

    Public Overrides Function ToString() As String
        Return "Tuner:".PadRight(20) & tunerFriendlyID.ToString() & vbCrLf & If(IsNothing(m_tuner), String.Empty, m_tuner.ToString())
    End Function
End Class

''' <summary>
''' A recording queued for optimising (transcoding) in the DVR's step 3 list.
''' </summary>
Public Class TunerOptimiseItem
    Public Enum TranscodeMode
        Video
        Audio
        WindowsMediaVideoSourceMode
        WindowsMediaAudioMode
    End Enum

    ''' <summary>
    ''' Columns of the step 3 list.
    ''' </summary>
    Public Enum SubItemIndex
        Title = 0
        Status = 1
    End Enum

    Public Property Item As XmlDVROptimise.QItem
    Public Property TunerFriendlyID As Byte
    Public Property Aborted As Boolean = False
    Public Property TargetObjectType As TranscodeMode = TranscodeMode.Video

    ''' <summary>
    ''' The same optimise request: same tuner and the same item ID and file.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim other As TunerOptimiseItem = TryCast(obj, TunerOptimiseItem)
        If IsNothing(other) OrElse IsNothing(Item) OrElse IsNothing(other.Item) Then Return Object.ReferenceEquals(Me, other)
        Return TunerFriendlyID = other.TunerFriendlyID AndAlso Item.ID = other.Item.ID AndAlso Item.Filename = other.Item.Filename
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return If(IsNothing(Item), 0, (Item.ID & "|" & Item.Filename).GetHashCode())
    End Function
End Class

''' <summary>
''' Orders tuner actions, schedule items and list rows holding them by start time, earliest first.
''' </summary>
Public Class DVRTunerScheduleStartTimeComparer
    Implements IComparer(Of TunerScheduleItem), IComparer(Of OBLETRA.TunerConfig.Tuner), IComparer

    Public Function Compare(ByVal x As OBLETRA.TunerConfig.Tuner, ByVal y As OBLETRA.TunerConfig.Tuner) As Integer Implements IComparer(Of OBLETRA.TunerConfig.Tuner).Compare
        If IsNothing(x) OrElse IsNothing(y) Then Return If(IsNothing(x), 0, 1) - If(IsNothing(y), 0, 1)
        Return x.StartTimeValue().CompareTo(y.StartTimeValue())
    End Function

    Public Function Compare(ByVal x As TunerScheduleItem, ByVal y As TunerScheduleItem) As Integer Implements IComparer(Of TunerScheduleItem).Compare
        Return Compare(If(IsNothing(x), Nothing, x.m_tuner), If(IsNothing(y), Nothing, y.m_tuner))
    End Function

    ''' <summary>
    ''' For ListView sorting: the rows' Tag is the TunerScheduleItem.
    ''' </summary>
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        If TypeOf x Is ListViewItem Then x = DirectCast(x, ListViewItem).Tag
        If TypeOf y Is ListViewItem Then y = DirectCast(y, ListViewItem).Tag
        If TypeOf x Is TunerScheduleItem OrElse TypeOf y Is TunerScheduleItem Then Return Compare(TryCast(x, TunerScheduleItem), TryCast(y, TunerScheduleItem))
        Return Compare(TryCast(x, OBLETRA.TunerConfig.Tuner), TryCast(y, OBLETRA.TunerConfig.Tuner))
    End Function
End Class

''' <summary>
''' Orders DVR event queue items by start time, earliest first.
''' </summary>
Public Class DVREventQueueStartTimeComparer
    Implements IComparer(Of XmlDVREvent.QItem)

    Public Function Compare(ByVal x As XmlDVREvent.QItem, ByVal y As XmlDVREvent.QItem) As Integer Implements IComparer(Of XmlDVREvent.QItem).Compare
        Return x.StartTimeValue().CompareTo(y.StartTimeValue())
    End Function
End Class
End Namespace
