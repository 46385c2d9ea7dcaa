Imports System.Xml.Serialization
Imports System.Text

Imports CaptureAndConvert.Graphs

Namespace Utility
    ''' <summary>
    ''' Data class definitions for xml for Timers.
    ''' </summary>
    <Serializable()> _
    <XmlRoot("EPGEventQueue", IsNullable:=True)> _
    Public Class XmlEPGQueue

#Region "Private Properties"
        ''' <summary>
        ''' Starts as an empty list, so a newly built queue can be enumerated without a null check.
        ''' The setter can still replace it with Nothing.
        ''' </summary>
        Private _EPGEventList As List(Of QItem) = New List(Of QItem)
#End Region

#Region "Public Attributes"
        ''' <summary>
        ''' IsNullable lets a Nothing entry round-trip as an element marked xsi:nil instead of being
        ''' dropped.
        ''' </summary>
        <XmlArray("EPGEventList"), XmlArrayItem(ElementName:="EPGEvent", IsNullable:=True, Type:=GetType(XmlEPGQueue.QItem))> _
        Public Property EPGEventList() As List(Of QItem)
            Get
                Return Me._EPGEventList
            End Get
            Set(ByVal value As List(Of QItem))
                Me._EPGEventList = value
            End Set
        End Property
#End Region

        ''' <summary>
        ''' Each nested QItem has its own XML type name. Without it the serializer would see several
        ''' types named QItem in the same mapping.
        ''' </summary>
        <XmlType("XmlEPGQueueQItem", AnonymousType:=True)> _
        Public Class QItem
            Implements IComparable(Of QItem)
            Implements IEquatable(Of QItem)

            ''' <summary>
            ''' The Queue Item ID.
            ''' </summary>
            Private _ID As Long = 0
            ''' <summary>
            ''' The queue item ID returned from the EPG Source.
            ''' </summary>
            Private _EPGID As String = String.Empty
            ''' <summary>
            ''' The FriendlyName on the tuner card that the timer is to be scheduled against.
            ''' </summary>
            Private _TunerFriendlyID As Byte = 0
            ''' <summary>
            ''' The EPGEvent EPGService.
            ''' </summary>
            Private _Source As String = String.Empty
            ''' <summary>
            ''' The Channel or Service Name as it appears in the EPG.
            ''' </summary>
            Private _Channel As String = String.Empty
            ''' <summary>
            ''' Identifies if the EPGEvent has been submitted.
            ''' </summary>
            Private _Submitted As Boolean = False
            ''' <summary>
            ''' The timestamp that an item was updated.
            ''' </summary>
            Private _SubmitTime As String = String.Empty
            ''' <summary>
            ''' The CRIDItem and CRIDSeries are identifiers from the source EPG used to identify an individual 
            ''' Timer item or all items within a series.
            ''' </summary>
            Private _CRIDItem As String = String.Empty
            Private _CRIDSeries As String = String.Empty
            ''' <summary>
            ''' The EPGStartTime would normally come from the data obtained from the EPG.
            ''' </summary>
            Private _EPGStartTime As String = String.Empty
            ''' <summary>
            ''' The EPGStopTime would normally come from the data obtained from the EPG.
            ''' </summary>
            Private _EPGStopTime As String = String.Empty

#Region "Public Properties"

            ''' <summary>
            ''' The Queue Item ID.
            ''' </summary>
            <Xml.Serialization.XmlAttribute(AttributeName:="ID", DataType:="long")> _
            Public Property ID() As Long
                Get
                    Return Me._ID
                End Get
                Set(ByVal Value As Long)
                    Me._ID = Value
                End Set
            End Property
            ''' <summary>
            ''' The EPGEvent ID.
            ''' </summary>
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
            ''' The FriendlyName on the tuner card that the timer is to be scheduled against.
            ''' </summary>
            <Xml.Serialization.XmlAttribute(AttributeName:="TunerFriendlyID", DataType:="unsignedByte")> _
            Public Property TunerFriendlyID() As Byte
                Get
                    Return Me._TunerFriendlyID
                End Get
                Set(ByVal Value As Byte)
                    Me._TunerFriendlyID = Value
                End Set
            End Property
            ''' <summary>
            ''' The EPGEvent EPGService.
            ''' </summary>
            <Xml.Serialization.XmlAttribute(AttributeName:="Source", DataType:="string")> _
            Public Property Source() As String
                Get
                    Return Me._Source
                End Get
                Set(ByVal Value As String)
                    Me._Source = Value
                End Set
            End Property
            ''' <summary>
            ''' The Channel or Service Name as it appears in the EPG.
            ''' </summary>
            <Xml.Serialization.XmlAttribute(AttributeName:="Channel", DataType:="string")> _
            Public Property Channel() As String
                Get
                    Return Me._Channel
                End Get
                Set(ByVal Value As String)
                    Me._Channel = Value
                End Set
            End Property

            ''' <summary>
            ''' Whether the timer info for this event has been submitted.
            ''' </summary>
            <Xml.Serialization.XmlAttribute(AttributeName:="Submitted", DataType:="boolean")> _
            Public Property Submitted() As Boolean  ' Represents if the Timer info has been submitted
                Get
                    Return Me._Submitted
                End Get
                Set(ByVal Value As Boolean)
                    Me._Submitted = Value
                End Set
            End Property

            ''' <summary>
            ''' The timestamp that an item was updated.
            ''' </summary>
            <Xml.Serialization.XmlAttribute(AttributeName:="SubmitTime", DataType:="string")> _
            Public Property SubmitTime() As String
                Get
                    Return Me._SubmitTime
                End Get
                Set(ByVal Value As String)
                    Me._SubmitTime = Value
                End Set
            End Property

            <Xml.Serialization.XmlAttribute(AttributeName:="CRIDItem", DataType:="string")> _
            Public Property CRIDItem() As String
                Get
                    Return Me._CRIDItem
                End Get
                Set(ByVal Value As String)
                    Me._CRIDItem = Value
                End Set
            End Property

            <Xml.Serialization.XmlAttribute(AttributeName:="CRIDSeries", DataType:="string")> _
            Public Property CRIDSeries() As String
                Get
                    Return Me._CRIDSeries
                End Get
                Set(ByVal Value As String)
                    Me._CRIDSeries = Value
                End Set
            End Property

            ''' <summary>
            ''' The EPGStartTime would normally come from the data obtained from the EPG.
            ''' </summary>
            <Xml.Serialization.XmlAttribute(AttributeName:="EPGStartTime", DataType:="string")> _
            Public Property EPGStartTime() As String
                Get
                    Return Me._EPGStartTime
                End Get
                Set(ByVal Value As String)
                    Me._EPGStartTime = Value
                End Set
            End Property
            ''' <summary>
            ''' The EPGStopTime would normally come from the data obtained from the EPG.
            ''' </summary>
            <Xml.Serialization.XmlAttribute(AttributeName:="EPGStopTime", DataType:="string")> _
            Public Property EPGStopTime() As String
                Get
                    Return Me._EPGStopTime
                End Get
                Set(ByVal Value As String)
                    Me._EPGStopTime = Value
                End Set
            End Property

#End Region

            ''' <summary>
            ''' Multi-line dump for logs. Labels are padded to 20 characters, so "TunerFriendlyID:"
            ''' (16 characters) gets 4 spaces before its value.
            ''' </summary>
            Public Overrides Function ToString() As String
                Dim padding As Integer = 20
                Dim resultBuilder As New StringBuilder()

                resultBuilder.Append("ID:".PadRight(padding)) : resultBuilder.Append(Me.ID.ToString()) : resultBuilder.AppendLine()
                resultBuilder.Append("EPGID:".PadRight(padding)) : resultBuilder.Append(Me.EPGID) : resultBuilder.AppendLine()
                resultBuilder.Append("TunerFriendlyID:".PadRight(padding)) : resultBuilder.Append(Me.TunerFriendlyID.ToString()) : resultBuilder.AppendLine()
                resultBuilder.Append("Source:".PadRight(padding)) : resultBuilder.Append(Me.Source) : resultBuilder.AppendLine()
                resultBuilder.Append("Channel:".PadRight(padding)) : resultBuilder.Append(Me.Channel) : resultBuilder.AppendLine()
                resultBuilder.Append("Submitted:".PadRight(padding)) : resultBuilder.Append(Me.Submitted.ToString()) : resultBuilder.AppendLine()
                resultBuilder.Append("CRIDItem:".PadRight(padding)) : resultBuilder.Append(Me.CRIDItem) : resultBuilder.AppendLine()
                resultBuilder.Append("CRIDSeries:".PadRight(padding)) : resultBuilder.Append(Me.CRIDSeries) : resultBuilder.AppendLine()

                resultBuilder.Append("EPGStartTime:".PadRight(padding)) : resultBuilder.Append(Me.EPGStartTime) : resultBuilder.AppendLine()
                ' The last line has no trailing newline, so a caller can add its own separator.
                resultBuilder.Append("EPGStopTime:".PadRight(padding)) : resultBuilder.Append(Me.EPGStopTime)

                Return resultBuilder.ToString
            End Function

#Region "IComparable interface"

            ''' <summary>
            ''' Orders by ID alone, ascending. This is not the Equals rule: two items with the same
            ''' ID sort together even when they differ in tuner or EPG identity. A Nothing argument
            ''' throws NullReferenceException.
            ''' </summary>
            Public Function CompareTo(other As QItem) As Integer Implements IComparable(Of QItem).CompareTo
                Return Comparer.Default.Compare(Me.ID, other.ID)
            End Function

#End Region

#Region "IEquatable interface"

            ''' <summary>
            ''' Anything that is not a QItem, including Nothing, is never equal.
            ''' </summary>
            Public Overrides Function Equals(value As [Object]) As [Boolean]
                If (value Is Nothing) OrElse Not (TypeOf value Is QItem) Then
                    Return False
                End If

                Return Equals(DirectCast(value, QItem))
            End Function

            ''' <summary>
            ''' Two items are equal when they share a tuner and their EPGID, CRIDItem and CRIDSeries
            ''' match under EPG.Equals. ID, Channel, Source, Submitted and the time fields are
            ''' ignored. A Nothing argument throws NullReferenceException at the tuner check.
            ''' </summary>
            Public Overloads Function Equals(other As QItem) As Boolean Implements IEquatable(Of QItem).Equals
                ' Check TunerFriendlyID
                If Me.TunerFriendlyID <> other.TunerFriendlyID Then Return False

                ' The identity fields are copied into EPG objects so that this rule always follows
                ' EPG.Equals.
                Dim thisEPG As New EPG
                thisEPG.ID = Me.EPGID
                thisEPG.CRIDItem = Me.CRIDItem
                thisEPG.CRIDSeries = Me.CRIDSeries

                Dim otherEPG As New EPG
                otherEPG.ID = other.EPGID
                otherEPG.CRIDItem = other.CRIDItem
                otherEPG.CRIDSeries = other.CRIDSeries

                Return thisEPG.Equals(otherEPG)
            End Function
#End Region

            ''' <summary>
            ''' Wraps the event in a throwaway QItem so the match uses exactly the Equals rule
            ''' above. The fields it leaves empty are ones Equals ignores.
            ''' </summary>
            Public Function IsSameEPGEvent(ByVal epgItem As EPG, ByVal tunerfriendlyID As Byte) As Boolean
                Return Me.Equals(New QItem With {.EPGID = epgItem.ID, .TunerFriendlyID = tunerfriendlyID, .CRIDItem = epgItem.CRIDItem, .CRIDSeries = epgItem.CRIDSeries})
            End Function

            ''' <summary>
            ''' Copies every field. All of them are strings or value types, so setting properties on
            ''' the copy does not change this item.
            ''' </summary>
            Public Function Clone() As QItem
                Dim newQItem As New XmlEPGQueue.QItem
                newQItem.ID = Me.ID
                newQItem.EPGID = Me.EPGID
                newQItem.Channel = Me.Channel
                newQItem.Source = Me.Source
                newQItem.Submitted = Me.Submitted
                newQItem.SubmitTime = Me.SubmitTime
                newQItem.TunerFriendlyID = Me.TunerFriendlyID
                newQItem.CRIDItem = Me.CRIDItem
                newQItem.CRIDSeries = Me.CRIDSeries
                newQItem.EPGStartTime = Me.EPGStartTime
                newQItem.EPGStopTime = Me.EPGStopTime

                Return newQItem
            End Function

            ''' <summary>
            ''' Only checks that text is present. It does not check that the text parses as a date.
            ''' </summary>
            Public Function IsValidEPGStartTime() As Boolean
                Return Not String.IsNullOrEmpty(Me.EPGStartTime)
            End Function

            Public Function EPGStartTimeValue() As System.DateTime
                ' DateTime.MinValue stands for "no time". Callers should test for it rather than
                ' expect an exception.
                If String.IsNullOrEmpty(Me.EPGStartTime) = True Then Return DateTime.MinValue ' return empty date

                Return CV247Utility.Instance.ParseDate(Me.EPGStartTime, False)
            End Function

            Public Function EPGStopTimeValue() As System.DateTime
                If String.IsNullOrEmpty(Me.EPGStopTime) = True Then Return DateTime.MinValue ' return empty date

                Return CV247Utility.Instance.ParseDate(Me.EPGStopTime, False)
            End Function

            ''' <summary>
            ''' Same MinValue convention as the EPG start and stop times.
            ''' </summary>
            Public Function EPGSubmitTimeValue() As System.DateTime
                If String.IsNullOrEmpty(Me.SubmitTime) = True Then Return DateTime.MinValue ' return empty date

                Return CV247Utility.Instance.ParseDate(Me.SubmitTime, False)
            End Function
        End Class
    End Class

End Namespace
