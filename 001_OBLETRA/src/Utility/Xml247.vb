' Defines XmlSerializer data types for accounts and for event queues. Xml247Account writes only
' its byte-array properties, while Xml247AccountLegacy writes plain integers under the same root
' element name. Xml247Event and Xml247EventWatch wrap a List(Of QItem) behind ICollection, which
' XmlSerializer writes as a sequence of item elements using Add and the integer indexer. Each
' nested QItem stores its time as text and parses it for sorting and age checks. Items are matched
' on event name, time text and source, and that match drives Contains, IndexOf and Remove.
Imports System.Xml.Serialization
Imports System.Xml

Namespace Utility
''' <summary>
''' Only the byte-array properties reach the XML. The integer properties are marked XmlIgnore, so
''' after deserialization they hold their -1 or 0 defaults.
''' </summary>
<Serializable(), XmlRoot("CV247Account", IsNullable:=True)> _
Public Class Xml247Account

#Region "Serialized Properties"
    <XmlIgnore()> _
    Public Property CV247AccountID As Integer = -1

    <XmlIgnore()> _
    Public Property CV247CustomerID As Integer = -1

    <XmlIgnore()> _
    Public Property NumberOfActiveLicences As Integer = 0

#End Region

#Region "Serialized: BASE64"
    ''' <summary>
    ''' XmlSerializer writes Byte() values as base64 text; each default is an empty array, not
    ''' Nothing.
    ''' </summary>
    Public Property CV247AccountIDBytes As Byte() = New Byte() {}

    Public Property CV247CustomerIBytes As Byte() = New Byte() {}

    Public Property NumberOfActiveLicencesBytes As Byte() = New Byte() {}
#End Region


    ''' <summary>
    ''' Declared Overloads rather than Overrides, so this empty result appears only when called
    ''' through an Xml247Account reference; calls through Object use the inherited ToString.
    ''' </summary>
    Public Overloads Function ToString() As String
        Return String.Empty
    End Function

    ''' <summary>
    ''' The -1 default counts as invalid; 0 and any positive ID count as valid.
    ''' </summary>
    Public Function IsValidCustomerID() As Boolean
        Return Me.CV247CustomerID > -1
    End Function
End Class

''' <summary>
''' Shares the root name of Xml247Account, so a serializer for this class accepts the same root
''' element but reads the IDs as plain integer elements.
''' </summary>
<Serializable(), XmlRoot("CV247Account", IsNullable:=True)> _
Public Class Xml247AccountLegacy

#Region "Serialized"
    Public Property CV247AccountID As Integer = -1

    Public Property CV247CustomerID As Integer = -1
#End Region

    Public Overloads Function ToString() As String
        Return String.Empty
    End Function

    Public Function IsValidCustomerID() As Boolean
        Return Me.CV247CustomerID > -1
    End Function
End Class


''' <summary>
''' XmlSerializer handles an ICollection type through a public one-argument Add and a Default
''' Item(Integer) indexer, both defined below.
''' </summary>
<SerializableAttribute(),
XmlRootAttribute("CV247EventQueue", IsNullable:=True)>
Public Class Xml247Event
    Implements ICollection

    Public Sub New()
        Me.ItemQueue = New List(Of QItem)
    End Sub

    ''' <summary>
    ''' Protected, so XmlSerializer does not write the list as a property; items reach the XML only
    ''' through the collection members.
    ''' </summary>
    Protected Property ItemQueue As List(Of QItem)


    ''' <summary>
    ''' Contains, IndexOf and Remove match by QItem.Equals, so an item with a different ID or
    ''' Description but the same event name, time text and source counts as the same item.
    ''' </summary>
    Public Function Contains(ByVal value As QItem) As Boolean
        Return Me.ItemQueue.Contains(value)
    End Function

    Default Public Property Item(ByVal index As Integer) As QItem
        Get
            Return Me.ItemQueue.Item(index)
        End Get
        Set(ByVal value As QItem)
            Me.ItemQueue.Item(index) = value
        End Set
    End Property

    Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
        Get
            Return Me.ItemQueue.Count()
        End Get
    End Property

    Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Returns the collection itself, and IsSynchronized reports False; no member here takes a
    ''' lock.
    ''' </summary>
    Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
        Get
            Return Me
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.ICollection.GetEnumerator
        Return Me.ItemQueue.GetEnumerator()
    End Function


    ''' <summary>
    ''' Orders items by parsed event time through QItem.CompareTo, earliest first.
    ''' </summary>
    Public Sub Sort()
        Me.ItemQueue.Sort()
    End Sub

    ''' <summary>
    ''' Meaningful only after Sort, since it compares by event time; it finds an item with the same
    ''' time, not one that is Equal.
    ''' </summary>
    Public Function BinarySearch(ByVal item As QItem) As Integer
        Return Me.ItemQueue.BinarySearch(item)
    End Function


    Public Function IndexOf(ByVal item As QItem) As Integer
        Return Me.ItemQueue.IndexOf(item)
    End Function


    Public Sub Clear()
        Me.ItemQueue.Clear()
    End Sub


    ''' <summary>
    ''' Returns the count after adding, not the new index: adding to a two-item queue returns 3.
    ''' </summary>
    Public Function Add(ByVal newValue As QItem) As Integer
        Me.ItemQueue.Add(newValue)
        Return Me.ItemQueue.Count()
    End Function


    Public Sub CopyTo(ByVal array As Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
        Me.ItemQueue.CopyTo(array, index)
    End Sub


    Public Function Remove(ByVal item As QItem) As Boolean
        Return Me.ItemQueue.Remove(item)
    End Function

    ''' <summary>
    ''' Returns the first match in list order, or Nothing when none matches.
    ''' </summary>
    Public Function Find(ByVal match As Predicate(Of QItem)) As QItem
        Return Me.ItemQueue.Find(match)
    End Function


    Public Function FindAll(ByVal match As Predicate(Of QItem)) As List(Of QItem)
        Return Me.ItemQueue.FindAll(match)
    End Function


    ''' <summary>
    ''' Throws, as List.RemoveRange does, when index and count do not describe a range inside the
    ''' list.
    ''' </summary>
    Public Sub RemoveRange(ByVal index As Integer, ByVal count As Integer)
        Me.ItemQueue.RemoveRange(index, count)
    End Sub

    ''' <summary>
    ''' The distinct XML type name keeps this QItem from clashing with Xml247EventWatch.QItem, which
    ''' has the same class name.
    ''' </summary>
    <XmlTypeAttribute("Xml247EventQItem", AnonymousType:=True)>
    Public Class QItem
        Implements IComparable(Of QItem)
        Implements IEquatable(Of QItem)

        ''' <summary>
        ''' XmlSerializer calls this constructor, so attributes missing from the XML keep these
        ''' defaults, including the time text from GetDateTimeMinValueIn24hrs.
        ''' </summary>
        Public Sub New()
            ID = 0
            Country = SupportedCountry.AUS
            Region = Cloud247DataCentre.SYD
            EventSource = ""
            EventTime = CV247Utility.Instance.GetDateTimeMinValueIn24hrs()
            EventName = CV247Events.Other
            Description = String.Empty
            Submit = False
        End Sub


        ''' <summary>
        ''' Each property is written as an XML attribute of the item element, and enum values such
        ''' as Country are written by member name.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute(AttributeName:="ID", DataType:="long")>
        Public Property ID As Long

        <System.Xml.Serialization.XmlAttributeAttribute(AttributeName:="Country")>
        Public Property Country As SupportedCountry

        <System.Xml.Serialization.XmlAttributeAttribute(AttributeName:="Region")>
        Public Property Region As Cloud247DataCentre


        <System.Xml.Serialization.XmlAttributeAttribute(AttributeName:="Source", DataType:="string")>
        Public Property EventSource As String

        ''' <summary>
        ''' Kept as text; EventTimeValue parses it whenever a DateTime is needed.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute(AttributeName:="Time", DataType:="string")>
        Public Property EventTime As String

        <System.Xml.Serialization.XmlAttributeAttribute(AttributeName:="Event")>
        Public Property EventName As CV247Events

        <System.Xml.Serialization.XmlAttributeAttribute(AttributeName:="Description", DataType:="string")>
        Public Property Description As String

        <System.Xml.Serialization.XmlAttributeAttribute(AttributeName:="Submit", DataType:="boolean")>
        Public Property Submit As Boolean

        Public Function EventTimeValue() As DateTime
            Return CV247Utility.Instance.ParseDate(Me.EventTime, False)
        End Function

        ''' <summary>
        ''' Each label is padded to 20 characters and followed by its value on its own line, e.g.
        ''' "ID:" plus 17 spaces, then the number. The last line has no trailing line break.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim pad As Integer = 20

            Return ("ID:").PadRight(pad) + Me.ID.ToString + vbCrLf _
            + ("Country:").PadRight(pad) + Me.Country.ToString() + vbCrLf _
            + ("Region:").PadRight(pad) + Me.Region.ToString() + vbCrLf _
            + ("Event Name:").PadRight(pad) + Me.EventName.ToString() + vbCrLf _
            + ("Event Source:").PadRight(pad) + Me.EventSource.ToString() + vbCrLf _
            + ("Event Time:").PadRight(pad) + Me.EventTime + vbCrLf _
            + ("Description:").PadRight(pad) + Me.Description + vbCrLf _
            + ("Submit:").PadRight(pad) + Me.Submit.ToString()
        End Function

        ''' <summary>
        ''' Unlike ToString, this joins Country and Region, giving "AUS - SYD" for the defaults. It
        ''' also reformats the parsed time, omits Submit, ends with a line break, and puts one tab
        ''' instead of two after Description.
        ''' </summary>
        Public Function ToDisplayText() As String
            Dim pad As Integer = 20

            Return ("ID:").PadRight(pad) + vbTab + vbTab + Me.ID.ToString + vbCrLf _
            + ("Region:").PadRight(pad) + vbTab + vbTab + Me.Country.ToString() + " - " + Me.Region.ToString() + vbCrLf _
            + ("Host:").PadRight(pad) + vbTab + vbTab + Me.EventSource.ToString() + vbCrLf _
            + ("Time:").PadRight(pad) + vbTab + vbTab + CV247Utility.Instance.ToGeneralDateLongTime(CV247Utility.Instance.ParseDate(Me.EventTime, False)) + vbCrLf _
            + ("Event:").PadRight(pad) + vbTab + vbTab + Me.EventName.ToString() + vbCrLf _
            + ("Description:").PadRight(pad) + vbTab + Me.Description + vbCrLf
        End Function


#Region "IComparable(Of QItem)  / To sort"
        ''' <summary>
        ''' Compares parsed ticks, so the earlier event sorts first whatever the format of its time
        ''' text.
        ''' </summary>
        Public Function CompareTo(ByVal other As QItem) As Integer Implements IComparable(Of QItem).CompareTo
            Return Comparer.Default.Compare(Me.EventTimeValue.Ticks, other.EventTimeValue.Ticks)
        End Function
#End Region


#Region "IEquatable"
        'Mandatory as it implement IEquatable Interface.  
        Public Overloads Function Equals(ByVal other As QItem) As Boolean Implements IEquatable(Of QItem).Equals
            ' Compares EventTime as text, so two items for the same instant written in different
            ' formats are not equal, even though CompareTo returns 0 for them.
            Return Me.EventName.Equals(other.EventName) AndAlso
                Me.EventTime.Equals(other.EventTime) AndAlso
                Me.EventSource = other.EventSource
        End Function

        ''' <summary>
        ''' Returns False for Nothing or any other type; otherwise applies the typed comparison.
        ''' </summary>
        Public Overrides Function Equals(ByVal value As Object) As Boolean
            If value Is Nothing OrElse Not TypeOf value Is QItem Then Return False

            Return Equals(DirectCast(value, QItem))
        End Function

        Public Function CanBeDeleted() As Boolean
            ' Uses local Now. An event 7 days in the past gives TotalDays 7 and returns True,
            ' while one exactly 6 days old, or any future event, returns False.
            If Me.EventTimeValue() < Now Then
                ' wait for more than 6 days before deleting it.
                Dim t As TimeSpan = New TimeSpan(Now.Ticks - Me.EventTimeValue.Ticks)
                Return (t.TotalDays > 6)
            End If
            Return False
        End Function

#End Region
    End Class



End Class

''' <summary>
''' The same list wrapper as Xml247Event, under root "CV247Event", with AddRange added and no
''' FindAll. Its items carry no country, region or Submit.
''' </summary>
<SerializableAttribute(), XmlRootAttribute("CV247Event", IsNullable:=True)>
Public Class Xml247EventWatch
    Implements ICollection


    Public Sub New()
        Me.ItemQueue = New List(Of QItem)
    End Sub

    Protected Property ItemQueue As List(Of QItem)

    Public Function Contains(ByVal value As QItem) As Boolean
        Return Me.ItemQueue.Contains(value)
    End Function

    Default Public Property Item(ByVal index As Integer) As QItem
        Get
            Return Me.ItemQueue.Item(index)
        End Get
        Set(ByVal value As QItem)
            Me.ItemQueue.Item(index) = value
        End Set
    End Property

    Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
        Get
            Return Me.ItemQueue.Count()
        End Get
    End Property

    Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
        Get
            Return Me
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.ICollection.GetEnumerator
        Return Me.ItemQueue.GetEnumerator()
    End Function


    Public Sub Sort()
        Me.ItemQueue.Sort()
    End Sub

    Public Function BinarySearch(ByVal item As QItem) As Integer
        Return Me.ItemQueue.BinarySearch(item)
    End Function

    Public Function IndexOf(ByVal item As QItem) As Integer
        Return Me.ItemQueue.IndexOf(item)
    End Function

    Public Sub Clear()
        Me.ItemQueue.Clear()
    End Sub

    Public Function Add(ByVal newValue As QItem) As Integer
        Me.ItemQueue.Add(newValue)
        Return Me.ItemQueue.Count()
    End Function

    ''' <summary>
    ''' Appends in the given order, without sorting or checking for equal items.
    ''' </summary>
    Public Sub AddRange(ByVal collection As IEnumerable(Of QItem))
        Me.ItemQueue.AddRange(collection)
    End Sub


    Public Sub CopyTo(ByVal array As Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
        Me.ItemQueue.CopyTo(array, index)
    End Sub

    Public Function Remove(ByVal item As QItem) As Boolean
        Return Me.ItemQueue.Remove(item)
    End Function

    Public Function Find(ByVal match As Predicate(Of QItem)) As QItem
        Return Me.ItemQueue.Find(match)
    End Function

    Public Sub RemoveRange(ByVal index As Integer, ByVal count As Integer)
        Me.ItemQueue.RemoveRange(index, count)
    End Sub

    <XmlTypeAttribute("Xml247EventWatchQItem", AnonymousType:=True)>
    Public Class QItem
        Implements IComparable(Of QItem)

        Public Sub New()
            ID = 0
            EventSource = ""
            EventTime = CV247Utility.Instance.GetDateTimeMinValueIn24hrs()
            EventName = CV247Events.Other
            Description = String.Empty
        End Sub

        <System.Xml.Serialization.XmlAttributeAttribute(AttributeName:="ID", DataType:="long")>
        Public Property ID As Long

        <System.Xml.Serialization.XmlAttributeAttribute(AttributeName:="Source", DataType:="string")>
        Public Property EventSource As String

        <System.Xml.Serialization.XmlAttributeAttribute(AttributeName:="Time", DataType:="string")>
        Public Property EventTime As String

        <System.Xml.Serialization.XmlAttributeAttribute(AttributeName:="Event")>
        Public Property EventName As CV247Events

        <System.Xml.Serialization.XmlAttributeAttribute(AttributeName:="Description", DataType:="string")>
        Public Property Description As String

        ''' <summary>
        ''' True for every event name except None, RecordingServiceRunning and
        ''' EPGReportingServiceRunning.
        ''' </summary>
        Public Function IsAlertEvent() As Boolean
            Return Me.EventName <> CV247Events.None AndAlso
                Me.EventName <> CV247Events.RecordingServiceRunning AndAlso
                Me.EventName <> CV247Events.EPGReportingServiceRunning
        End Function

        Public Function EventTimeValue() As DateTime
            Return CV247Utility.Instance.ParseDate(Me.EventTime, False)
        End Function

        Public Overrides Function ToString() As String
            Dim pad As Integer = 20

            Return ("ID:").PadRight(pad) + Me.ID.ToString + vbCrLf _
            + ("Event Name:").PadRight(pad) + Me.EventName.ToString() + vbCrLf _
            + ("Event Source:").PadRight(pad) + Me.EventSource.ToString() + vbCrLf _
            + ("Event Time:").PadRight(pad) + Me.EventTime + vbCrLf _
            + ("Description:").PadRight(pad) + Me.Description
        End Function

#Region "IComparable(Of QItem)  / To sort"
        Public Function CompareTo(ByVal other As QItem) As Integer Implements IComparable(Of QItem).CompareTo
            Return Comparer.Default.Compare(Me.EventTimeValue.Ticks, other.EventTimeValue.Ticks)
        End Function
#End Region

#Region "IEquatable"
        ''' <summary>
        ''' This QItem does not implement IEquatable, so List.Contains, IndexOf and Remove fall back
        ''' to this override. It matches on event name, time text and source, ignoring ID and
        ''' Description.
        ''' </summary>
        Public Overrides Function Equals(ByVal value As Object) As Boolean
            Dim other As QItem

            If value Is Nothing OrElse Not TypeOf value Is QItem Then Return False

            other = DirectCast(value, QItem)
            Return Me.EventName.Equals(other.EventName) AndAlso
            Me.EventTime.Equals(other.EventTime) AndAlso
            Me.EventSource = other.EventSource

        End Function

        ''' <summary>
        ''' Same rule as Xml247Event.QItem: True only for past events more than six days old.
        ''' </summary>
        Public Function CanBeDeleted() As Boolean
            If Me.EventTimeValue() < Now Then
                ' wait for more than 6 days before deleting it.
                Dim t As TimeSpan = New TimeSpan(Now.Ticks - Me.EventTimeValue.Ticks)
                Return (t.TotalDays > 6)
            End If
            Return False
        End Function
#End Region

    End Class

End Class

End Namespace
