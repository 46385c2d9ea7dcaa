' Defines XML-serializable data shapes for a DVR: a record of removed capture files for one tuner,
' a set of scheduled tuner actions with lookup helpers, and a smil media description whose head
' holds name/content meta pairs. Each type has a parameterless constructor and public read/write
' properties, which XmlSerializer needs to create an instance and fill it. The two tuner-related
' constructors create their child collections up front, so deserialized items can be added and the
' collection enumerated without a null check. XmlDVRTunerAction forwards its indexing, sorting,
' searching and removal calls to its TunerConfig.
Imports System.ServiceProcess
#Region "Comparison Class"
''' <summary>
''' Serializes as a RemoveFile root holding a TunerFriendlyID element followed by RemovedItem
''' elements, each carrying a FileName attribute.
''' </summary>
<Serializable()>
<System.Xml.Serialization.XmlRoot("RemoveFile", IsNullable:=True)>
  Public Class XmlDVRDeletedCaptureItem

        Private _TunerFriendlyID As Byte
        Private _ItemQueue As QItem

        ''' <summary>
        ''' The queue is created here so that deserialization, and any caller's Add, has a list to
        ''' fill.
        ''' </summary>
        Public Sub New()
            Me.TunerFriendlyID = 0
            Me.ItemQueue = New QItem
        End Sub

        ''' <summary>
        ''' unsignedByte matches the Byte range 0 to 255, so values above 255 in the XML fail to
        ''' deserialize.
        ''' </summary>
        <System.Xml.Serialization.XmlElement(elementName:="TunerFriendlyID", DataType:="unsignedByte")>
        Public Property TunerFriendlyID() As Byte
            Get
                Return Me._TunerFriendlyID
            End Get
            Set(ByVal value As Byte)
                Me._TunerFriendlyID = value
            End Set
        End Property

        ''' <summary>
        ''' XmlElement on a collection property writes its items inline as repeated RemovedItem
        ''' elements, with no wrapping element.
        ''' </summary>
        <System.Xml.Serialization.XmlElement(ElementName:="RemovedItem")>
        Public Property ItemQueue() As QItem
            Get
                Return Me._ItemQueue
            End Get
            Set(ByVal value As QItem)
                Me._ItemQueue = value
            End Set
        End Property


    ''' <summary>
    ''' Acts as a collection for the serializer. Items enter through Add and leave through the
    ''' enumerator, while the backing list stays hidden from XML because it is not public.
    ''' </summary>
    <System.Xml.Serialization.XmlType("XmlDVRDeletedCaptureItemQItem", AnonymousType:=True)>
    Public Class QItem
        Implements ICollection(Of RemovedItem)

        Public Sub New()
            MyBase.New()
            ' Assigns the auto-property's backing field directly, so every Add, Count or
            ' enumeration finds a list.
            Me._RemovedItemList = New List(Of RemovedItem)
        End Sub


        'avoid serialization
        Protected Property RemovedItemList As List(Of RemovedItem)

        Public Sub Add(ByVal item As RemovedItem) Implements ICollection(Of RemovedItem).Add
            Me.RemovedItemList.Add(item)
        End Sub

        Public Sub Clear() Implements ICollection(Of RemovedItem).Clear
            Me.RemovedItemList.Clear()
        End Sub

        ''' <summary>
        ''' List.Contains uses RemovedItem.Equals, so two items with the same FileName count as a
        ''' match even when they are different objects.
        ''' </summary>
        Public Function Contains(ByVal item As RemovedItem) As Boolean Implements ICollection(Of RemovedItem).Contains
            Return Me.RemovedItemList.Contains(item)
        End Function

        Public Sub CopyTo(ByVal array() As RemovedItem, ByVal arrayIndex As Integer) Implements ICollection(Of RemovedItem).CopyTo
            Me.RemovedItemList.CopyTo(array, arrayIndex)
        End Sub

        Public ReadOnly Property Count As Integer Implements ICollection(Of RemovedItem).Count
            Get
                Return Me.RemovedItemList.Count
            End Get

        End Property

        Public ReadOnly Property IsReadOnly As Boolean Implements ICollection(Of RemovedItem).IsReadOnly
            Get
                Return False
            End Get

        End Property

        ''' <summary>
        ''' Removes only the first item whose FileName equals the argument's, and returns False when
        ''' none matches.
        ''' </summary>
        Public Function Remove(ByVal item As RemovedItem) As Boolean Implements ICollection(Of RemovedItem).Remove
            Return Me.RemovedItemList.Remove(item)
        End Function

        Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of RemovedItem) Implements System.Collections.Generic.IEnumerable(Of RemovedItem).GetEnumerator
            Return Me.RemovedItemList.GetEnumerator()
        End Function

        ''' <summary>
        ''' The non-generic enumerator is needed for IEnumerable and returns the same list
        ''' enumerator as the generic version.
        ''' </summary>
        Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator

            Return Me.RemovedItemList.GetEnumerator()
        End Function

        <Serializable()>
        <System.Xml.Serialization.XmlType(TypeName:="RemovedItem")>
        Public Class RemovedItem
            Implements IComparable(Of RemovedItem)

            Private _FileName As String
            Public Sub New()
                Me._FileName = String.Empty
            End Sub

            <System.Xml.Serialization.XmlAttribute(attributeName:="FileName", DataType:="string")>
            Public Property FileName() As String
                Get
                    Return Me._FileName
                End Get
                Set(ByVal value As String)
                    Me._FileName = value
                End Set

            End Property

            ''' <summary>
            ''' Equality rests only on FileName, compared ordinally and case-sensitively. Objects of
            ''' other types, and Nothing, are never equal.
            ''' </summary>
            Public Overrides Function Equals(ByVal obj As Object) As Boolean

                If obj Is Nothing OrElse Not (TypeOf obj Is RemovedItem) Then
                    Return False
                End If
                Dim other As RemovedItem = DirectCast(obj, RemovedItem)

                Return Me.FileName.Equals(other.FileName)

            End Function


            ''' <summary>
            ''' Comparer.Default compares the strings with the current culture, so the sort order
            ''' here can differ from the ordinal rule in Equals.
            ''' </summary>
            Public Function CompareTo(ByVal other As RemovedItem) As Integer Implements IComparable(Of RemovedItem).CompareTo
                Return Comparer.Default.Compare(Me.FileName, other.FileName)

            End Function

            Public Overrides Function ToString() As String

                ' The label is 22 characters long, so PadRight(20) leaves it unchanged and the
                ' file name follows it directly.
                Dim padding As Int32 = 20
                Return "RemovedItem: FileName:".PadRight(padding) & Me.FileName

            End Function

        End Class
    End Class
End Class

''' <summary>
''' Serializes as a Param root with owner, tuner id, earlier tuner count, display name and a Tuner
''' element for the queue.
''' </summary>
<System.Serializable()>
<System.Xml.Serialization.XmlRoot("Param", IsNullable:=True)>
Public Class XmlDVRTunerAction

    Private _ActionOwner As DVR_STAKEHOLDER
   Private _TunerFriendlyID As Byte
   Private _PrecedentDiffTunersNumber As Byte
   Private _TunerDisplayName As String

   Private _ItemQueue As TunerConfig
    Public Sub New()
        ' A new instance is owned by the DVR service and has an empty tuner queue, so it fails
        ' IsValidFile until the id and display name are set.
        Me.ActionOwner = DVR_STAKEHOLDER.DVR_SERVICE
        Me.TunerFriendlyID = 0
        Me.PrecedentDiffTunersNumber = 0
      Me.TunerDisplayName = String.Empty
        Me.ItemQueue = New TunerConfig
   End Sub

    <System.Xml.Serialization.XmlElement(ElementName:="ActionOwner")>
    Public Property ActionOwner() As DVR_STAKEHOLDER
      Get
            Return Me._ActionOwner
      End Get
      Set (ByVal value As DVR_STAKEHOLDER)
            Me._ActionOwner = value
      End Set
   End Property
    <System.Xml.Serialization.XmlElement(ElementName:="TunerFriendlyID", DataType:="unsignedByte")>
    Public Property TunerFriendlyID() As Byte
        Get
            Return Me._TunerFriendlyID
        End Get
        Set(ByVal value As Byte)
            Me._TunerFriendlyID = value
        End Set
    End Property
    <System.Xml.Serialization.XmlElement(ElementName:="PrecedentDiffTunersNumber", DataType:="unsignedByte")>
    Public Property PrecedentDiffTunersNumber() As Byte
        Get
            Return Me._PrecedentDiffTunersNumber
        End Get
        Set (ByVal value As Byte)
            Me._PrecedentDiffTunersNumber = value
        End Set
    End Property
   <System.Xml.Serialization.XmlElement(ElementName:="TunerDisplayName", DataType:="string")>
   Public Property TunerDisplayName() As String
      Get
            Return Me._TunerDisplayName
      End Get
      Set ( ByVal value As String)
            Me._TunerDisplayName = value
      End Set
   End Property

   <System.Xml.Serialization.XmlElement(ElementName:="Tuner")>
   Public Property ItemQueue() As TunerConfig
      Get
            Return Me._ItemQueue
      End Get
      Set(ByVal value As TunerConfig)
            Me._ItemQueue = value
      End Set
   End Property

   ''' <summary>
   ''' Default indexer, so obj(i) reads or replaces the i-th tuner entry in ItemQueue.
   ''' </summary>
   Default Public Property Item(ByVal index As Integer) As TunerConfig.Tuner
      Get
            Return Me.ItemQueue(index)
      End Get
      Set(ByVal value As TunerConfig.Tuner)
            Me.ItemQueue(index) = value
      End Set
   End Property

   ''' <summary>
   ''' Scans the queue in order and returns the first tuner that plays the same channel (frequency,
   ''' onid, tsid, sid), has the given action and has exactly the given start time. Returns Nothing
   ''' when no entry matches.
   ''' </summary>
   Public Function GetActionTuner(ByVal frequency As Integer, _
                                  ByVal onid As Integer, _
                                  ByVal tsid As Integer, _
                                  ByVal sid As Integer, _
                                  ByVal cmd As TunerActions, ByVal starttime As Date) As TunerConfig.Tuner
      For Each xitem As TunerConfig.Tuner In Me.ItemQueue
         ' AndAlso stops at the first failed test, so Action and StartTimeValue are only read for
         ' entries on the same channel.
         If xitem.IsSameChannel(frequency, onid, tsid, sid) AndAlso xitem.Action = cmd AndAlso xitem.StartTimeValue = starttime Then
            Return xitem
         End If
      Next
      Return Nothing
   End Function

   Public Sub Sort()
      Me.ItemQueue.Sort()
   End Sub

   Public Sub Sort(ByVal comparer As System.Collections.Generic.IComparer(Of TunerConfig.Tuner))
      Me.ItemQueue.Sort(comparer)
   End Sub

   Public Function Find(ByVal match As System.Predicate(Of TunerConfig.Tuner)) As TunerConfig.Tuner
      Return Me.ItemQueue.Find(match)
   End Function

   Public Function FindAll(ByVal match As System.Predicate(Of TunerConfig.Tuner)) As List(Of TunerConfig.Tuner)
      Return Me.ItemQueue.FindAll(match)
   End Function

   ''' <summary>
   ''' Returns how many entries the predicate removed, which is 0 when none match.
   ''' </summary>
   Public Function RemoveAll(ByVal match As System.Predicate(Of TunerConfig.Tuner)) As Integer
      Return Me.ItemQueue.RemoveAll(match)
   End Function

   Public Function IndexOf(ByVal item As TunerConfig.Tuner) As Integer
      Return Me.ItemQueue.IndexOf(item)
   End Function

    ''' <summary>
    ''' Because TunerFriendlyID is a Byte, the test passes for ids 1 to 255. For example, id 3 with
    ''' name "A" gives True, while id 0 or an empty name gives False.
    ''' </summary>
    Public Function IsValidFile() As Boolean
        Return (Not Me.TunerFriendlyID <= 0) AndAlso (Not String.IsNullOrEmpty(Me.TunerDisplayName))

    End Function

End Class

#End Region

#Region "TVFOLDER XML"
   ''' <summary>
   ''' With no XmlRoot attribute, the serializer uses the class name, so the root element is smil.
   ''' The sample above shows the expected layout.
   ''' </summary>
   <Serializable()>
   Public Class smil
        '<?xml version='1.0' encoding='UTF-8' standalone='no'?>
        '<smil>
        '<head>
        '<meta name="Abstract" content="Qin shi Xian Feng 171 秦失线缝171"/>
        '<meta name="captureDateTime" content="2012-03-23-20-26-50"/>
        '<meta name="captureDuration" content="900"/>
        '<meta name="captureFilePid" content="WXB5MTEwWFgzLll5MTEwWFggICAgIDE="/>
        '<meta name="size" content="1010 MB"/>
        '<meta name="captureSrc" content="Dvico 222/ChinaTV/Qin shi Xian Feng 171/1332500810/OrigData/wxB5110XX3.Ty110XX   1.mpg"/>
        '  </head>
        '<body>
        '<ref  src="Dvico 222/ChinaTV/Qin shi Xian Feng 171/1332500810/OrigData/wxB5110XX3.Ty110XX   1.mpg">
        '    <param name="Abstract" value="Qin shi Xian Feng 171 秦失线缝171"/>
        '    </ref>
        '</body>
        '</smil>

        <Serializable()>
      Public Class meta
         Private _name As String
         ''' <summary>
         ''' name and content are written as attributes of each meta element, not as child elements.
         ''' </summary>
         <System.Xml.Serialization.XmlAttribute(AttributeName:="name")>
         Public Property name() As String
            Get
                    Return Me._name
            End Get
            Set ( ByVal value As String)
                    Me._name = value
            End Set
         End Property
         Private _content As String
         <System.Xml.Serialization.XmlAttribute(AttributeName:="content")>
         Public Property content() As String
            Get
                    Return Me._content
            End Get
            Set ( ByVal value As String)
                    Me._content = value
            End Set
         End Property
      End Class
      ''' <summary>
      ''' Has no members, so it serializes as an empty body element. Children such as ref in the
      ''' sample are skipped by XmlSerializer when reading.
      ''' </summary>
      <Serializable()>
      Public Class body

      End Class

      Private _metaData() As meta
      Private _xmlBody As body

      ''' <summary>
      ''' Maps the array to a head element containing one meta element per entry. The array stays
      ''' Nothing until it is set or filled by deserialization.
      ''' </summary>
      <System.Xml.Serialization.XmlArray("head")> _
      <System.Xml.Serialization.XmlArrayItem(ElementName:="meta", IsNullable:=True, Type:=GetType(meta))> _
      Public Property metaData() As meta ()
         Get
            Return Me._metaData
         End Get
         Set ( ByVal value As meta ())
            Me._metaData = value
         End Set
      End Property

      <System.Xml.Serialization.XmlElement(ElementName:="body", Type:=GetType(body))> _
      Public Property xmlBody() As body
         Get
            Return Me._xmlBody
         End Get
         Set ( ByVal value As body)
            Me._xmlBody = value
         End Set
      End Property
   End Class
#End Region
