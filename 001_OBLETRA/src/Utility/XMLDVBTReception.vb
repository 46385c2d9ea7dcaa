' Holds a list of DVB-T reception samples for XML serialization. The list is written under a
' Statistics root as a Params array, and each Param element carries one sample's time, frequency,
' lock, presence, strength and quality as attributes.
Namespace Utility
<Serializable()> _
<Xml.Serialization.XmlRoot("Statistics", IsNullable:=True)> _
Public Class XmlDVBTReception
    ''' <summary>
    ''' The list is created here so that a new instance serializes an empty Params array and callers
    ''' can add samples straight away.
    ''' </summary>
    Sub New()
        ItemQueue = New List(Of QItem)
    End Sub

    <Xml.Serialization.XmlArray("Params")> _
    <Xml.Serialization.XmlArrayItem(ElementName:="Param", IsNullable:=True, Type:=GetType(QItem))> _
    Public Property ItemQueue() As List(Of QItem)

    <System.Xml.Serialization.XmlType("XmlDVBTReceptionQItem", AnonymousType:=True)> _
    Public Class QItem
        <System.Xml.Serialization.XmlAttribute("Time", DataType:="string")> _
        Public Property LogTime() As String = CV247Utility.Instance().GetDateTimeMinValueIn24hrs()

        <System.Xml.Serialization.XmlAttribute("Frequency", DataType:="int")> _
        Public Property Frequency() As Integer = 0

        <System.Xml.Serialization.XmlAttribute("SignalLock", DataType:="boolean")> _
        Public Property SignalLock() As Boolean = False

        <System.Xml.Serialization.XmlAttribute("SignalPresent", DataType:="boolean")> _
        Public Property SignalPresent() As Boolean = False

        <System.Xml.Serialization.XmlAttribute("SignalStreangth", DataType:="int")> _
        Public Property SignalStreangth() As Integer = 0

        <System.Xml.Serialization.XmlAttribute("SignalQuality", DataType:="int")> _
        Public Property SignalQuality() As Integer = 0

        ''' <summary>
        ''' Builds one "Name: value" line per property, and the last line has no trailing line
        ''' break.
        ''' </summary>
        Public Function [ToString]() As String
            Dim mResult As String = ""
            mResult &= ("Time: " & LogTime & vbCrLf)
            mResult &= ("Frequency: " & Frequency.ToString & vbCrLf)
            mResult &= ("SignalLock: " & SignalLock.ToString & vbCrLf)
            mResult &= ("SignalPresent: " & SignalPresent.ToString & vbCrLf)
            mResult &= ("SignalStreangth: " & SignalStreangth.ToString & vbCrLf)
            mResult &= ("SignalQuality: " & SignalQuality.ToString)
            Return mResult
        End Function
    End Class

End Class
End Namespace
