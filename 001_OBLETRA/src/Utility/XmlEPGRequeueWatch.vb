' Defines the XML shape of the requeue watch list: an EPGRequeueWatch root whose ItemQueue holds
' QueueItem entries. Each entry describes one EPG event by record ID, EPG ID, receive time,
' conversion profile, source, channel, resolution, region and caption page, all written as
' attributes. The constructor fills every string with an empty value, so the comparison methods
' never meet Nothing by default. Items sort by ReceiveTime, compare equal on ID, EPGID and
' Resolution, and hash on ID read as a GUID. XmlEPGRequeue.QItem inherits from this item and
' reuses these fields.
Imports System.Xml.Serialization
Imports System.Text
Imports CaptureAndConvert.Graphs

Namespace Utility

    ''' <summary>
    ''' The root element name is EPGRequeueWatch; deserializing a document with any other root, such
    ''' as EPGRequeue, fails.
    ''' </summary>
    <System.Serializable(), System.Xml.Serialization.XmlRoot("EPGRequeueWatch", IsNullable:=True)> _
    Public Class XmlEPGRequeueWatch
        ''' <summary>
        ''' The constructor does not create this list, so ItemQueue is Nothing until it is assigned
        ''' or filled by deserialization.
        ''' </summary>
        Private _ItemQueue As System.Collections.Generic.List(Of XmlEPGRequeueWatch.QItem)
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Written as an ItemQueue wrapper with one QueueItem element per entry; IsNullable lets
        ''' Nothing entries appear as xsi:nil elements.
        ''' </summary>
        <XmlArray("ItemQueue"), XmlArrayItem(ElementName:="QueueItem", IsNullable:=True, Type:=GetType(XmlEPGRequeueWatch.QItem))> _
        Public Property ItemQueue() As List(Of XmlEPGRequeueWatch.QItem)
            Get
                Return Me._ItemQueue
            End Get
            Set(ByVal Value As List(Of XmlEPGRequeueWatch.QItem))
                Me._ItemQueue = Value
            End Set
        End Property

        <System.Xml.Serialization.XmlType("XmlEPGRequeueWatchQItem", AnonymousType:=True)> _
        Public Class QItem
            Implements System.IComparable(Of QItem)
            Implements System.IEquatable(Of QItem)

            ''' <summary>
            ''' Sets every string to empty so that Equals and ToString can call methods on them, and
            ''' sets RegionCode to SYD. ReceiveTime is left at DateTime.MinValue, so new items
            ''' without a receive time sort ahead of all others.
            ''' </summary>
            Public Sub New()
                Me.ID = String.Empty
                Me.EPGID = String.Empty
                Me.ConversionProfile = String.Empty
                Me.Source = String.Empty
                Me.Channel = String.Empty
                Me.Resolution = String.Empty
                Me.RegionCode = Cloud247DataCentre.SYD
                Me.CaptionCompositePageId = String.Empty
            End Sub

            ' A unique record ID.
            Private _ID As String
            ''' <summary>
            ''' The record ID takes part in equality and is the only input to the hash code.
            ''' </summary>
            <Xml.Serialization.XmlAttribute(AttributeName:="ID", DataType:="string")> _
            Public Property ID() As String
                Get
                    Return Me._ID
                End Get
                Set(ByVal Value As String)
                    Me._ID = Value
                End Set
            End Property

            Private _EPGID As String
            <Xml.Serialization.XmlAttribute(AttributeName:="EPGID", DataType:="string")> _
            Public Property EPGID() As String
                Get
                    Return Me._EPGID
                End Get
                Set(ByVal Value As String)
                    Me._EPGID = Value
                End Set
            End Property

            ''' <summary>
            ''' Serialized with the xsd dateTime type; it is the only key CompareTo uses.
            ''' </summary>
            Private _ReceiveTime As System.DateTime
            <Xml.Serialization.XmlAttribute(AttributeName:="ReceiveTime", DataType:="dateTime")> _
            Public Property ReceiveTime() As System.DateTime
                Get
                    Return Me._ReceiveTime
                End Get
                Set(ByVal Value As System.DateTime)
                    Me._ReceiveTime = Value
                End Set
            End Property

            Private _ConversionProfile As String
            <Xml.Serialization.XmlAttribute(AttributeName:="ConversionProfile", DataType:="string")> _
            Public Property ConversionProfile() As String
                Get
                    Return Me._ConversionProfile
                End Get
                Set(ByVal Value As String)
                    Me._ConversionProfile = Value
                End Set
            End Property

            Private _Source As String
            <Xml.Serialization.XmlAttribute(AttributeName:="Source", DataType:="string")> _
            Public Property Source() As String
                Get
                    Return Me._Source
                End Get
                Set(ByVal Value As String)
                    Me._Source = Value
                End Set
            End Property

            Private _Channel As String
            <Xml.Serialization.XmlAttribute(AttributeName:="Channel", DataType:="string")> _
            Public Property Channel() As String
                Get
                    Return Me._Channel
                End Get
                Set(ByVal Value As String)
                    Me._Channel = Value
                End Set
            End Property

            Private _Resolution As String
            <Xml.Serialization.XmlAttribute(AttributeName:="Resolution", DataType:="string")> _
            Public Property Resolution() As String
                Get
                    Return Me._Resolution
                End Get
                Set(ByVal Value As String)
                    Me._Resolution = Value
                End Set
            End Property

            ''' <summary>
            ''' An enum written without a DataType, so the attribute holds the member name, such as
            ''' SYD for the constructor default; a name the enum does not define makes
            ''' deserialization fail.
            ''' </summary>
            Private _RegionCode As Cloud247DataCentre
            <Xml.Serialization.XmlAttribute(AttributeName:="RegionCode")> _
            Public Property RegionCode() As Cloud247DataCentre
                Get
                    Return Me._RegionCode
                End Get
                Set(ByVal Value As Cloud247DataCentre)
                    Me._RegionCode = Value
                End Set
            End Property

            Private _CaptionCompositePageId As String
            <Xml.Serialization.XmlAttribute(AttributeName:="CaptionCompositePageId", DataType:="string")> _
            Public Property CaptionCompositePageId() As String
                Get
                    Return Me._CaptionCompositePageId
                End Get
                Set(ByVal Value As String)
                    Me._CaptionCompositePageId = Value
                End Set
            End Property

            ''' <summary>
            ''' Builds one label-value line per field with labels padded to 25 characters, so "ID:"
            ''' is followed by 22 spaces and then the value. The last line has no trailing newline,
            ''' and the derived ToString adds its own break after this text.
            ''' </summary>
            Public Overloads Overrides Function ToString() As String
                Dim padding As Integer = 25
                Dim resultBuilder As New StringBuilder()

                resultBuilder.Append("ID:".PadRight(padding)) : resultBuilder.Append(Me.ID.ToString()) : resultBuilder.AppendLine()
                resultBuilder.Append("EPGID:".PadRight(padding)) : resultBuilder.Append(Me.EPGID) : resultBuilder.AppendLine()
                ' ReceiveTime is formatted by ToLongTimeShortDateString rather than
                ' DateTime.ToString, so that helper sets its display format.
                resultBuilder.Append("ReceiveTime:".PadRight(padding)) : resultBuilder.Append(CV247Utility.Instance().ToLongTimeShortDateString(Me.ReceiveTime)) : resultBuilder.AppendLine()
                resultBuilder.Append("ConversionProfile:".PadRight(padding)) : resultBuilder.Append(Me.ConversionProfile) : resultBuilder.AppendLine()
                resultBuilder.Append("Source:".PadRight(padding)) : resultBuilder.Append(Me.Source) : resultBuilder.AppendLine()
                resultBuilder.Append("Channel:".PadRight(padding)) : resultBuilder.Append(Me.Channel) : resultBuilder.AppendLine()
                resultBuilder.Append("Resolution:".PadRight(padding)) : resultBuilder.Append(Me.Resolution) : resultBuilder.AppendLine()
                resultBuilder.Append("RegionCode:".PadRight(padding)) : resultBuilder.Append(Me.RegionCode.ToString) : resultBuilder.AppendLine()
                resultBuilder.Append("CaptionCompositePageId:".PadRight(padding)) : resultBuilder.Append(Me.CaptionCompositePageId)

                Return resultBuilder.ToString
            End Function

#Region "IComparable interface"
            ''' <summary>
            ''' Orders only by ReceiveTime, so sorting the queue puts the oldest items first. Two
            ''' items with equal times compare as 0, and List.Sort may leave them in either order.
            ''' </summary>
            Public Function CompareTo(ByVal other As QItem) As Integer Implements System.IComparable(Of QItem).CompareTo
                Return Comparer.Default.Compare(Me.ReceiveTime, other.ReceiveTime)
            End Function

#End Region

#Region "IEquatable interface"
            ''' <summary>
            ''' Equality ignores ReceiveTime, Source, Channel, ConversionProfile, RegionCode and
            ''' CaptionCompositePageId. Two entries with the same ID, EPGID and Resolution therefore
            ''' count as duplicates even when they were received at different times. The comparisons
            ''' are ordinal and case-sensitive.
            ''' </summary>
            Public Overloads Function Equals(ByVal other As QItem) As Boolean Implements System.IEquatable(Of QItem).Equals
                If other Is Nothing Then
                    Return False
                Else
                    Return (Me.ID.Equals(other.ID) AndAlso Me.EPGID.Equals(other.EPGID) AndAlso Me.Resolution.Equals(other.Resolution))
                End If
            End Function

            ''' <summary>
            ''' Nothing or any other type returns False. A derived XmlEPGRequeue.QItem passes the
            ''' type check and is compared on the same three fields.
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
            ''' The hash uses only ID, which stays consistent with Equals because equal items share
            ''' ID. ID must be text that System.Guid can parse; the constructor's empty default or
            ''' any non-GUID value makes New Guid throw FormatException.
            ''' </summary>
            Public Overrides Function GetHashCode() As Integer
                Dim keyGuid As New System.Guid(Me.ID)
                Return keyGuid.GetHashCode
            End Function

            ''' <summary>
            ''' Copies every serialized field into a new base item. The derived requeue class has
            ''' its own Clone that also copies its extra fields.
            ''' </summary>
            Public Function Clone() As XmlEPGRequeueWatch.QItem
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

                Return newQItem
            End Function
        End Class
    End Class

End Namespace
