' Defines the XML shape of the requeue list: an EPGRequeue root holding an ItemQueue of QueueItem
' entries, each an XmlEPGRequeue.QItem that extends the watch item with submission and recording
' state. Submitted and SubmitTime are written as attributes. The recording tick counts and Status
' are XmlIgnore, so they exist only in memory and come back with the constructor's zero and
' fresh-status values after a reload. Items sort by the inherited ReceiveTime, match on ID, EPGID
' and Resolution, and hash on ID read as a GUID.
Imports System.Xml.Serialization
Imports System.Text
Imports CaptureAndConvert.Graphs

Namespace Utility

    ''' <summary>
    ''' The root element is EPGRequeue, which differs from the watch list's root, so a file written
    ''' by one of the two serializers cannot be read by the other.
    ''' </summary>
    <System.Serializable(), System.Xml.Serialization.XmlRoot("EPGRequeue", IsNullable:=True)> _
    Public Class XmlEPGRequeue
        ''' <summary>
        ''' The constructor does not create this list, so ItemQueue is Nothing until a caller
        ''' assigns a list or deserialization supplies one; callers must set it before adding items.
        ''' </summary>
        Private _ItemQueue As System.Collections.Generic.List(Of XmlEPGRequeue.QItem)
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Written as an ItemQueue wrapper element with one QueueItem child per entry; IsNullable
        ''' lets a Nothing entry round-trip as an xsi:nil element instead of being dropped.
        ''' </summary>
        <XmlArray("ItemQueue"), XmlArrayItem(ElementName:="QueueItem", IsNullable:=True, Type:=GetType(XmlEPGRequeue.QItem))> _
        Public Property ItemQueue() As List(Of XmlEPGRequeue.QItem)
            Get
                Return Me._ItemQueue
            End Get
            Set(ByVal Value As List(Of XmlEPGRequeue.QItem))
                Me._ItemQueue = Value
            End Set
        End Property

        ''' <summary>
        ''' Inherits ID, EPGID, ReceiveTime, Resolution and the other watch fields, so each
        ''' QueueItem element carries the base attributes alongside Submitted and SubmitTime.
        ''' </summary>
        <System.Xml.Serialization.XmlType("XmlEPGRequeueQItem", AnonymousType:=True)> _
        Public Class QItem
            Inherits OBLETRA.Utility.XmlEPGRequeueWatch.QItem
            Implements System.IComparable(Of QItem)
            Implements System.IEquatable(Of QItem)

            ''' <summary>
            ''' XmlSerializer also runs this constructor when reading, which is how the XmlIgnore
            ''' members get their zero and fresh-status values after a reload.
            ''' </summary>
            Public Sub New()
                ' The base constructor sets the inherited strings to empty, and Equals below
                ' depends on this because it calls methods on ID, EPGID and Resolution.
                MyBase.New()
                Me.Submitted = False
                Me.SubmitTime = String.Empty
                Me.RecordingStartTime = 0
                Me.RecordingStopTime = 0
                Me.RecordingStopTimeActual = 0
                ' Each new item starts with Sent False and a try count of zero.
                Me.Status = New EPGEventStatus With {.Sent = False, .NumberOfTries = 0}
            End Sub

            Private _Submitted As Boolean
            <Xml.Serialization.XmlAttribute(AttributeName:="Submitted", DataType:="boolean")> _
            Public Property Submitted() As Boolean
                Get
                    Return Me._Submitted
                End Get
                Set(ByVal Value As Boolean)
                    Me._Submitted = Value
                End Set
            End Property

            Private _SubmitTime As String
            <Xml.Serialization.XmlAttribute(AttributeName:="SubmitTime", DataType:="string")> _
            Public Property SubmitTime() As String
                Get
                    Return Me._SubmitTime
                End Get
                Set(ByVal Value As String)
                    Me._SubmitTime = Value
                End Set
            End Property

            ''' <summary>
            ''' Holds a DateTime tick count, as ToString converts it with New DateTime(ticks); the
            ''' value is not serialized, and ToString treats zero or less as unset.
            ''' </summary>
            Private _RecordingStartTime As Long
            <Xml.Serialization.XmlIgnore()> _
            Public Property RecordingStartTime() As Long
                Get
                    Return Me._RecordingStartTime
                End Get
                Set(ByVal Value As Long)
                    Me._RecordingStartTime = Value
                End Set
            End Property

            Private _RecordingStopTime As Long
            <Xml.Serialization.XmlIgnore()> _
            Public Property RecordingStopTime() As Long
                Get
                    Return Me._RecordingStopTime
                End Get
                Set(ByVal Value As Long)
                    Me._RecordingStopTime = Value
                End Set
            End Property

            Private _RecordingStopTimeActual As Long
            <Xml.Serialization.XmlIgnore()> _
            Public Property RecordingStopTimeActual() As Long
                Get
                    Return Me._RecordingStopTimeActual
                End Get
                Set(ByVal Value As Long)
                    Me._RecordingStopTimeActual = Value
                End Set
            End Property

            ''' <summary>
            ''' Not written to XML, so Sent and NumberOfTries are lost on save and reset by the
            ''' constructor on load.
            ''' </summary>
            Private _Status As EPGEventStatus
            <Xml.Serialization.XmlIgnore()> _
            Public Property Status() As EPGEventStatus
                Get
                    Return Me._Status
                End Get
                Set(ByVal Value As EPGEventStatus)
                    Me._Status = Value
                End Set
            End Property

            ''' <summary>
            ''' Appends the base text first, then this class's fields with labels padded to 25
            ''' characters. Each recording tick value above zero becomes a DateTime formatted by
            ''' ToDateTimeString_ISO8601, and any other value prints as the text 0. For example,
            ''' RecordingStopTimeActual = 0 prints 0.
            ''' </summary>
            Public Overloads Overrides Function ToString() As String
                Dim padding As Integer = 25
                Dim resultBuilder As New StringBuilder()

                resultBuilder.Append(MyBase.ToString)
                resultBuilder.AppendLine()
                resultBuilder.Append("Submitted:".PadRight(padding)) : resultBuilder.Append(Me.Submitted.ToString()) : resultBuilder.AppendLine()
                resultBuilder.Append("SubmitTime:".PadRight(padding)) : resultBuilder.Append(Me.SubmitTime) : resultBuilder.AppendLine()
                resultBuilder.Append("RecordingStartTime:".PadRight(padding)) : resultBuilder.Append(If(Me.RecordingStartTime > 0, OBLETRA.Utility.CV247Utility.Instance.ToDateTimeString_ISO8601(New System.DateTime(Me.RecordingStartTime)), "0")) : resultBuilder.AppendLine()
                resultBuilder.Append("RecordingStopTime:".PadRight(padding)) : resultBuilder.Append(If(Me.RecordingStopTime > 0, OBLETRA.Utility.CV247Utility.Instance.ToDateTimeString_ISO8601(New System.DateTime(Me.RecordingStopTime)), "0")) : resultBuilder.AppendLine()
                resultBuilder.Append("RecordingStopTimeActual:".PadRight(padding)) : resultBuilder.Append(If(Me.RecordingStopTimeActual > 0, OBLETRA.Utility.CV247Utility.Instance.ToDateTimeString_ISO8601(New System.DateTime(Me.RecordingStopTimeActual)), "0")) : resultBuilder.AppendLine()
                resultBuilder.Append("EPGEventStatus:".PadRight(padding)) : resultBuilder.Append(Me.Status.ToString)

                Return resultBuilder.ToString
            End Function

#Region "IComparable interface"
            ''' <summary>
            ''' Orders by the inherited ReceiveTime, so List.Sort puts the earliest-received item
            ''' first; Status and submit state play no part.
            ''' </summary>
            Public Function CompareTo(ByVal other As QItem) As Integer Implements System.IComparable(Of QItem).CompareTo
                Return Comparer.Default.Compare(Me.ReceiveTime, other.ReceiveTime)
            End Function

#End Region

#Region "IEquatable interface"
            ''' <summary>
            ''' Uses ordinal String.Equals on ID, EPGID and Resolution. An item that differs only in
            ''' Submitted, Status or recording times still counts as equal, so a list's Contains or
            ''' Remove will match it.
            ''' </summary>
            Public Overloads Function Equals(ByVal other As QItem) As Boolean Implements System.IEquatable(Of QItem).Equals
                If other Is Nothing Then
                    Return False
                Else
                    Return (Me.ID.Equals(other.ID) AndAlso Me.EPGID.Equals(other.EPGID) AndAlso Me.Resolution.Equals(other.Resolution))
                End If
            End Function

            ''' <summary>
            ''' Only an instance of this QItem or a subclass passes the type check; a plain
            ''' XmlEPGRequeueWatch.QItem returns False here.
            ''' </summary>
            Public Overrides Function Equals(ByVal value As Object) As Boolean
                If (value Is Nothing) OrElse Not (TypeOf value Is QItem) Then
                    Return False
                Else
                    Return Me.Equals(DirectCast(value, QItem))
                End If
            End Function
#End Region

            ''' <summary>
            ''' The hash comes only from ID parsed as a GUID, which stays consistent with Equals
            ''' because equal items share ID. ID must be GUID text, since the Guid constructor
            ''' throws FormatException for anything else, including the empty default.
            ''' </summary>
            Public Overrides Function GetHashCode() As Integer
                Dim keyGuid As New System.Guid(Me.ID)
                Return keyGuid.GetHashCode
            End Function

            ''' <summary>
            ''' Copies every inherited and own field into a new item. Status is assigned as is, so
            ''' if EPGEventStatus is a reference type, the clone and the original share one status
            ''' object.
            ''' </summary>
            Public Function Clone() As XmlEPGRequeue.QItem
                Dim newQItem As New QItem()
                newQItem.ID = Me.ID
                newQItem.EPGID = Me.EPGID
                newQItem.ReceiveTime = Me.ReceiveTime
                newQItem.ConversionProfile = Me.ConversionProfile
                newQItem.Channel = Me.Channel
                newQItem.Resolution = Me.Resolution
                newQItem.RegionCode = Me.RegionCode
                newQItem.Source = Me.Source
                newQItem.CaptionCompositePageId = Me.CaptionCompositePageId
                newQItem.Submitted = Me.Submitted
                newQItem.SubmitTime = Me.SubmitTime
                newQItem.RecordingStartTime = Me.RecordingStartTime
                newQItem.RecordingStopTime = Me.RecordingStopTime
                newQItem.RecordingStopTimeActual = Me.RecordingStopTimeActual
                newQItem.Status = Me.Status
                Return newQItem
            End Function

            ''' <summary>
            ''' Empty or missing SubmitTime yields DateTime.MinValue as the not-set marker, so
            ''' callers compare against MinValue. Any other text goes to ParseDate.
            ''' </summary>
            Public Function EPGSubmitTimeValue() As System.DateTime
                If String.IsNullOrEmpty(Me.SubmitTime) = True Then Return DateTime.MinValue ' return empty date

                Return CV247Utility.Instance.ParseDate(Me.SubmitTime, False)
            End Function
        End Class
    End Class

End Namespace
