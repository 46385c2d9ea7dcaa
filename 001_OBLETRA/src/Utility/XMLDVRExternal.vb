' Maps a VideoRecorderLog XML document that holds one EditQueue element. Its QItem names a
' recording by ID, title, file name and source, and the source type separates external files from
' other sources.
Namespace Utility
<Serializable()> _
<Xml.Serialization.XmlRoot("VideoRecorderLog", IsNullable:=True)> _
Public Class XmlDVRExternal
    <Xml.Serialization.XmlElement(ElementName:="EditQueue")> _
    Public Property QueueItem() As QItem

    Sub New()

    End Sub

    Public Function [ToString]() As String
        Return String.Empty
    End Function

    <System.Xml.Serialization.XmlType("XmlDVRExternalQItem", AnonymousType:=True)> _
    Public Class QItem
        ''' <summary>
        ''' SourceType is compared as text; "1" marks an external file and is the default.
        ''' </summary>
        Public Const SOURCE_TYPE_EXTERNAL As String = "1"
        Public Const SOURCE_TYPE_TITLES As String = "3"

        <Xml.Serialization.XmlElement(ElementName:="ID", DataType:="string")> _
        Public Property ID() As String = String.Empty

        <Xml.Serialization.XmlElement(ElementName:="Title", DataType:="string")> _
        Public Property Title() As String = String.Empty

        <Xml.Serialization.XmlElement(ElementName:="Filename", DataType:="string")> _
        Public Property Filename() As String = String.Empty

        <Xml.Serialization.XmlElement(ElementName:="SourceType", DataType:="string")> _
        Public Property SourceType As String = SOURCE_TYPE_EXTERNAL

        <Xml.Serialization.XmlElement(ElementName:="SourceName", DataType:="string")> _
        Public Property SourceName As String = "External"

        Public Function IsExternalFile() As Boolean
            Return SourceType = SOURCE_TYPE_EXTERNAL
        End Function

        ''' <summary>
        ''' For a non-external item, the tuner number is the second character of the ID converted to
        ''' Byte, so ID "A2B" gives 2. An ID shorter than two characters, or a non-digit in that
        ''' position, makes the call throw. External files give 0.
        ''' </summary>
        Public Function GetTunerFriendlyID() As Byte
            If Not IsExternalFile() Then
                Return CByte(Me.ID.Substring(1, 1))
            Else
                Return 0
            End If
        End Function
    End Class
End Class
End Namespace
