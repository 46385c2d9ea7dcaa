' Holds alert hits for XML serialization under an AlertsHits root with a nested AlertsHits array
' of Item elements. Each QItem records a keyword match against a broadcast: its channel, title,
' EPG identifier, start and stop times, a further date, its texts, whether it was submitted and
' its tuner. QItem orders by ID and treats items as duplicates by keyword, EPG identifier and that
' further date, so List.Sort and List.Contains on AlertsHitList follow those rules.
Imports ElvaRia.Components.Configuration
Namespace Utility
<Serializable()> _
<Xml.Serialization.XmlRoot("AlertsHits", IsNullable:=True)> _
Public Class XmlAlertsHit

    ''' <summary>
    ''' Creating the list here lets a new instance serialize an empty array and accept hits at once.
    ''' </summary>
    Sub New()
        AlertsHitList = New List(Of QItem)
    End Sub

    <Xml.Serialization.XmlArray("AlertsHits")> _
    <Xml.Serialization.XmlArrayItem(ElementName:="Item", IsNullable:=True, Type:=GetType(QItem))> _
    Public Property AlertsHitList() As List(Of QItem)

    <System.Xml.Serialization.XmlType("XmlAlertsHitQItem", AnonymousType:=True)> _
    Public Class QItem
        Implements IComparable(Of QItem)

        <System.Xml.Serialization.XmlAttribute("ID", DataType:="long")> _
        Public Property ID As Long

        <System.Xml.Serialization.XmlAttribute("Keyword", DataType:="string")> _
        Public Property Keyword As String

        <System.Xml.Serialization.XmlAttribute("Channel", DataType:="string")> _
        Public Property Channel As String


        <Xml.Serialization.XmlAttribute("Title", DataType:="string")> _
        Public Property Title As String

        <Xml.Serialization.XmlAttribute("TitleID", DataType:="long")> _
        Public Property TitleID As Long


        <System.Xml.Serialization.XmlAttribute("EPGID", DataType:="string")> _
        Public Property EPGID() As String = String.Empty


        ''' <summary>
        ''' The dateTime attributes are written in XML Schema date-time form, not through
        ''' CV247Utility's string formatting.
        ''' </summary>
        <System.Xml.Serialization.XmlAttribute("BroadcastTimeStart", DataType:="dateTime")> _
        Public Property BroadcastTimeStart() As Date


        <System.Xml.Serialization.XmlAttribute("BroadcastTimeStop", DataType:="dateTime")> _
        Public Property BroadcastTimeStop() As Date

        <System.Xml.Serialization.XmlAttribute("Subtitme", DataType:="dateTime")> _
        Public Property Subtitme As Date

        <System.Xml.Serialization.XmlAttribute("Description", DataType:="string")> _
        Public Property Description As String

        <System.Xml.Serialization.XmlAttribute("Subtext", DataType:="string")> _
        Public Property Subtext As String

        <System.Xml.Serialization.XmlAttribute("Submitted", DataType:="boolean")> _
        Public Property Submitted As Boolean = False

        <System.Xml.Serialization.XmlAttribute("TunerFriendlyID", DataType:="int")> _
        Public Property TunerFriendlyID As Integer = 0


        ''' <summary>
        ''' Dates are formatted with CV247Utility.ToLongTimeShortDateString; string fields left as
        ''' Nothing, such as Keyword or Title, print as empty text.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim w As Integer = 20
            Return "ID:".PadRight(w) + ID.ToString + vbCrLf + _
            "Keyword:".PadRight(w) + Keyword + vbCrLf + _
            "Channel:".PadRight(w) + Channel + vbCrLf + _
            "Title:".PadRight(w) + Title + vbCrLf + _
            "Titleid:".PadRight(w) + TitleID.ToString + vbCrLf + _
            "EPGID:".PadRight(w) + EPGID.ToString + vbCrLf + _
            "Broadcasttimestart:".PadRight(w) + CV247Utility.Instance.ToLongTimeShortDateString(BroadcastTimeStart) + vbCrLf + _
            "Broadcasttimestop:".PadRight(w) + CV247Utility.Instance.ToLongTimeShortDateString(BroadcastTimeStop) + vbCrLf + _
            "Subtime:".PadRight(w) + CV247Utility.Instance.ToLongTimeShortDateString(Subtitme) + vbCrLf + _
            "Description:".PadRight(w) + Description + vbCrLf + _
            "Subtext:".PadRight(w) + Subtext + vbCrLf + _
            "Submitted:".PadRight(w) + Submitted.ToString + vbCrLf + _
            "TunerFriendlyID:".PadRight(w) + TunerFriendlyID.ToString
        End Function

        ''' <summary>
        ''' Orders by ID alone, ascending, so List.Sort gives hits with equal IDs no defined
        ''' relative order.
        ''' </summary>
        Public Function CompareTo(ByVal other As QItem) As Integer Implements System.IComparable(Of QItem).CompareTo
            Return Collections.Comparer.Default.Compare(Me.ID, other.ID)
        End Function

        Public Overrides Function Equals(ByVal value As Object) As Boolean
            ' Nothing or a non-QItem argument is never equal.
            If (value Is Nothing) OrElse Not (TypeOf value Is QItem) Then
                Return False
            End If
            Dim other As QItem = CType(value, QItem)
            ' Two hits are equal when their keyword, their EPG identifier and their Subtitme, to
            ' the exact tick, all match; ID, channel, title and broadcast times are ignored.
            ' Keyword has no default, so it must be set on this instance or the call throws.
            Return (Me.Keyword.Equals(other.Keyword)) AndAlso (EPGID.Equals(other.EPGID)) AndAlso (Date.Compare(Subtitme, other.Subtitme) = 0)
        End Function
    End Class
End Class
End Namespace
