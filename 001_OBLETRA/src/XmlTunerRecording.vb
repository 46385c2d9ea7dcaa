Imports System.Xml.Serialization
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Xml.XPath

<Serializable()> _
<XmlRoot("CapturedDVBT", IsNullable:=True)> _
Public Class XmlTunerRecording
    Implements System.Collections.ICollection

    Private _DVBTProgramList As List(Of QItem)

    Public Sub New()
        DVBTProgramList = New List(Of QItem)
    End Sub
    Protected Property DVBTProgramList() As List(Of QItem)
        Get
            Return _DVBTProgramList
        End Get
        Set(ByVal value As List(Of QItem))
            _DVBTProgramList = value
        End Set
    End Property

    Default Public Property Item(ByVal index As Integer) As QItem
        Get
            Return Me.DVBTProgramList.Item(index)
        End Get
        Set(ByVal value As QItem)
            Me.DVBTProgramList(index) = value
        End Set
    End Property
    Public Function Add(ByVal newValue As QItem) As Integer
        Me.DVBTProgramList.Add(newValue)
        Return Me.DVBTProgramList.Count
    End Function
    Public Sub RemoveRange(ByVal index As Integer, ByVal count As Integer)
        Me.DVBTProgramList.RemoveRange(index, count)
    End Sub
    Public Function IndexOf(ByVal item As QItem) As Integer
        Return Me.DVBTProgramList.IndexOf(item)
    End Function
    Public Function Remove(ByVal item As QItem) As Boolean
        Return Me.DVBTProgramList.Remove(item)
    End Function
    Public Function RemoveAll(ByVal match As Predicate(Of QItem)) As Integer
        Return Me.DVBTProgramList.RemoveAll(match)
    End Function
    Public Function Contains(ByVal item As QItem) As Boolean
        Return Me.DVBTProgramList.Contains(item)
    End Function
    Public Sub Sort()
        Me.DVBTProgramList.Sort()
    End Sub

    Public Sub CopyTo(ByVal array As Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
        Me.DVBTProgramList.CopyTo(DirectCast(array, QItem()), index)
    End Sub

    Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
        Get
            Return Me.DVBTProgramList.Count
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

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return Me.DVBTProgramList.GetEnumerator
    End Function
    Public Function FindAll(ByVal match As Predicate(Of QItem)) As List(Of QItem)
        Return Me.DVBTProgramList.FindAll(match)
    End Function
    Public Function Find(ByVal match As Predicate(Of QItem)) As QItem
        Return Me.DVBTProgramList.Find(match)
    End Function

    <XmlType("XmlTunerRecordingQItem", AnonymousType:=True)> _
    Public Class QItem
        Implements IComparable(Of QItem)

        Public Sub New()
            FileName = String.Empty
            SubChannel = String.Empty
            StartTime = 0
            StopTime = 0
            ActualStopTime = 0
            ShareShow = "False"
            ProcessID = -1
            CaptureDirectory = String.Empty
        End Sub

        Private _FileName As String
        <XmlAttribute(AttributeName:="FileName")> _
        Public Property FileName() As String
            Get
                Return Me._FileName
            End Get
            Set(ByVal value As String)
                Me._FileName = value
            End Set
        End Property

        Private _SubChannel As String
        <XmlAttribute(AttributeName:="SubChannel")> _
        Public Property SubChannel() As String
            Get
                Return Me._SubChannel
            End Get
            Set(ByVal value As String)
                Me._SubChannel = value
            End Set
        End Property
        Private _StartTime As Long
        <XmlAttribute(AttributeName:="StartTime", DataType:="long")> _
        Public Property StartTime() As Long
            Get
                Return Me._StartTime
            End Get
            Set(ByVal value As Long)
                Me._StartTime = value
            End Set
        End Property
        Private _StopTime As Long
        <XmlAttribute(AttributeName:="StopTime", DataType:="long")> _
          Public Property StopTime() As Long
            Get
                Return Me._StopTime
            End Get
            Set(ByVal value As Long)
                Me._StopTime = value
            End Set
        End Property

        Private _ActualStopTime As Long
        <XmlAttribute(AttributeName:="ActualStopTime", DataType:="long")> _
          Public Property ActualStopTime() As Long
            Get
                Return Me._ActualStopTime
            End Get
            Set(ByVal value As Long)
                Me._ActualStopTime = value
            End Set
        End Property
        Private _ShareShow As String
        <XmlAttribute(AttributeName:="ShareShow", DataType:="string")> _
          Public Property ShareShow() As String
            Get
                Return Me._ShareShow
            End Get
            Set(ByVal value As String)
                Me._ShareShow = value
            End Set
        End Property

        Private _ProcessID As Integer
        <XmlAttribute(AttributeName:="ProcessID", DataType:="int")> _
           Public Property ProcessID() As Integer
            Get
                Return Me._ProcessID
            End Get
            Set(ByVal value As Integer)
                Me._ProcessID = value
            End Set
        End Property

        Private _CaptureDirectory As String
        <XmlAttribute(AttributeName:="CaptureDirectory", DataType:="string")> _
        Public Property CaptureDirectory() As String
            Get
                Return Me._CaptureDirectory
            End Get
            Set(ByVal value As String)
                Me._CaptureDirectory = value
            End Set
        End Property

        Public Function IsValidProcess() As Boolean
            Return Me.ProcessID > -1
        End Function

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim q As QItem = DirectCast(obj, QItem)
            If q.FileName.Equals(Me.FileName) AndAlso q.SubChannel.Equals(Me.SubChannel) AndAlso q.StartTime = Me.StartTime Then
                Return True
            End If
            Return False
        End Function
        Public Function CompareTo(ByVal other As QItem) As Integer Implements System.IComparable(Of QItem).CompareTo
            Return System.Collections.Comparer.[Default].Compare(StartTime, other.StartTime)
        End Function

        Public Function IsValid_RecordingStartTime() As Boolean
            Return Me.StartTime > 0 AndAlso Me.StopTime > 0
        End Function
    End Class
End Class
