' Defines the XML shape of a list of unfinished EPG items: an XmlEPGUnfinished root whose
' ItemQueue holds Item entries. Each entry has a numeric ID, a tuner number, an EPG ID, a source,
' a channel, a title, and start and stop times. Tuner is written as a child element, while the
' rest are attributes. Items sort by tuner and then start time, match on ID, EPGID and tuner, and
' hash on ID joined with EPGID; Clone copies all fields into a new item.
Imports System.Xml.Serialization
Imports System.Text


Namespace Utility

    ''' <summary>
    ''' The root element name matches the class name, so a document must use XmlEPGUnfinished as its
    ''' root to deserialize.
    ''' </summary>
    <System.Serializable(), XmlRoot("XmlEPGUnfinished", IsNullable:=True)> _
    Public Class XmlEPGUnfinished

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The constructor does not create this list, so it is Nothing until a caller assigns one
        ''' or deserialization supplies it.
        ''' </summary>
        Private _ItemQueue As List(Of QItem)
        ''' <summary>
        ''' Each entry is written as an Item element inside the ItemQueue wrapper.
        ''' </summary>
        <XmlArray("ItemQueue"), XmlArrayItem(ElementName:="Item", IsNullable:=True, Type:=GetType(XmlEPGUnfinished.QItem))> _
        Public Property ItemQueue() As List(Of QItem)
            Get
                Return Me._ItemQueue
            End Get
            Set(ByVal Value As List(Of QItem))
                Me._ItemQueue = Value
            End Set
        End Property


        <XmlType("XmlEPGUnfinishedQItem", AnonymousType:=True)> _
        Public Class QItem
            Implements IComparable(Of QItem)
            Implements IEquatable(Of QItem)

            ''' <summary>
            ''' Fills the strings with empty values; ID stays 0, and StartTime and StopTime stay
            ''' DateTime.MinValue until they are set.
            ''' </summary>
            Sub New()
                Tuner = 0
                EPGID = String.Empty
                Source = String.Empty
                Channel = String.Empty
                Title = String.Empty
            End Sub

            Private _ID As Long
            <Xml.Serialization.XmlAttribute(AttributeName:="ID", DataType:="long")> _
            Public Property ID() As Long
                Get
                    Return Me._ID
                End Get
                Set(ByVal Value As Long)
                    Me._ID = Value
                End Set
            End Property

            Private _Tuner As Byte
            ''' <summary>
            ''' Unlike the other members, this uses XmlElement, so Tuner appears as a child element
            ''' of Item rather than as an attribute.
            ''' </summary>
            <Xml.Serialization.XmlElement(ElementName:="Tuner", DataType:="unsignedByte")> _
            Public Property Tuner() As Byte
                Get
                    Return Me._Tuner
                End Get
                Set(ByVal Value As Byte)
                    Me._Tuner = Value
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

            Private _Title As String
            <Xml.Serialization.XmlAttribute(AttributeName:="Title", DataType:="string")> _
            Public Property Title() As String
                Get
                    Return Me._Title
                End Get
                Set(ByVal Value As String)
                    Me._Title = Value
                End Set
            End Property

            ''' <summary>
            ''' Serialized with the xsd dateTime type; CompareTo uses it as the second sort key
            ''' after Tuner.
            ''' </summary>
            Private _StartTime As DateTime
            <Xml.Serialization.XmlAttribute(AttributeName:="StartTime", DataType:="dateTime")> _
            Public Property StartTime() As DateTime
                Get
                    Return Me._StartTime
                End Get
                Set(ByVal Value As DateTime)
                    Me._StartTime = Value
                End Set
            End Property

            Private _StopTime As DateTime
            <Xml.Serialization.XmlAttribute(AttributeName:="StopTime", DataType:="dateTime")> _
            Public Property StopTime() As DateTime
                Get
                    Return Me._StopTime
                End Get
                Set(ByVal Value As DateTime)
                    Me._StopTime = Value
                End Set
            End Property

            ''' <summary>
            ''' StartTime and StopTime use DateTime.ToString, so their text follows the current
            ''' culture; the last line has no trailing newline.
            ''' </summary>
            Public Overrides Function ToString() As String
                Dim padding As Integer = 25
                Dim resultBuilder As New StringBuilder()

                resultBuilder.Append("ID:".PadRight(padding)) : resultBuilder.Append(Me.ID.ToString()) : resultBuilder.AppendLine()
                resultBuilder.Append("Tuner:".PadRight(padding)) : resultBuilder.Append(Me.Tuner.ToString()) : resultBuilder.AppendLine()
                resultBuilder.Append("EPGID:".PadRight(padding)) : resultBuilder.Append(Me.EPGID) : resultBuilder.AppendLine()
                resultBuilder.Append("Channel:".PadRight(padding)) : resultBuilder.Append(Me.Channel) : resultBuilder.AppendLine()
                resultBuilder.Append("Title:".PadRight(padding)) : resultBuilder.Append(Me.Title) : resultBuilder.AppendLine()
                resultBuilder.Append("StartTime:".PadRight(padding)) : resultBuilder.Append(Me.StartTime.ToString()) : resultBuilder.AppendLine()
                resultBuilder.Append("StopTime:".PadRight(padding)) : resultBuilder.Append(Me.StopTime.ToString()) : resultBuilder.AppendLine()
                resultBuilder.Append("Source:".PadRight(padding)) : resultBuilder.Append(Me.Source)

                Return resultBuilder.ToString
            End Function

#Region "IComparable interface"

            ''' <summary>
            ''' Sorts by Tuner first and uses StartTime only to break ties. For example, tuner 0 at
            ''' 22:00 comes before tuner 1 at 20:00, and two tuner 0 items are ordered by their
            ''' start times.
            ''' </summary>
            Public Function CompareTo(ByVal other As QItem) As Integer Implements IComparable(Of QItem).CompareTo
                Dim result As Integer = Comparer.Default.Compare(Me.Tuner, other.Tuner)

                If (result = 0) Then
                    result = Comparer.Default.Compare(Me.StartTime, other.StartTime)
                End If

                Return result
            End Function

#End Region

#Region "IEquatable interface"

            ''' <summary>
            ''' Equality needs ID, EPGID and Tuner to match; Title, Source, Channel and the times
            ''' are ignored. EPGID is compared with ordinal String.Equals and relies on the
            ''' constructor's non-null default.
            ''' </summary>
            Public Overloads Function Equals(ByVal other As QItem) As Boolean Implements System.IEquatable(Of QItem).Equals
                If other Is Nothing Then
                    Return False
                Else
                    Return (Me.ID.Equals(other.ID) AndAlso Me.EPGID.Equals(other.EPGID) AndAlso Me.Tuner = other.Tuner)
                End If
            End Function

            ''' <summary>
            ''' Nothing or any other type returns False before the cast is attempted.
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
            ''' Joins ID and EPGID as text, so ID 12 with EPGID "ab" hashes the string "12ab". Tuner
            ''' is left out, which stays consistent with Equals because equal items share ID and
            ''' EPGID. Different pairs can produce the same text, such as 1 with "2ab", which only
            ''' causes a hash collision.
            ''' </summary>
            Public Overrides Function GetHashCode() As Integer
                Return (Me.ID & Me.EPGID).GetHashCode
            End Function

            ''' <summary>
            ''' Copies all eight properties into a new item; every field is a value type or a
            ''' string, so the copy shares no mutable state with the original.
            ''' </summary>
            Public Function Clone() As XmlEPGUnfinished.QItem
                Dim newQItem As New QItem()

                newQItem.ID = Me.ID
                newQItem.Tuner = Me.Tuner
                newQItem.EPGID = Me.EPGID
                newQItem.Channel = Me.Channel
                newQItem.Title = Me.Title
                newQItem.StartTime = Me.StartTime
                newQItem.StopTime = Me.StopTime
                newQItem.Source = Me.Source

                Return newQItem
            End Function
        End Class

    End Class

End Namespace
