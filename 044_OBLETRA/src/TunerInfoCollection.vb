' Defines the XML shape of a tuner list. TunerInfo maps one tuner to attributes of a tuner
' element, and TunerInfoCollection holds these in an ArrayList under a tuners root. The collection
' implements ICollection and offers a typed Add and an Integer indexer, which is what
' XmlSerializer uses to read and write the items. Every mutation that changes the contents raises
' Changed afterwards, so a listener sees the updated list. Lookups by name ignore case and return
' the first match.
Imports System
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Collections
Imports System.Collections.Generic
Imports System.Linq

<XmlRoot("tuner")> _
Public Class TunerInfo
    ''' <summary>
    ''' Backing fields; _enabled starts as True, so an element without the enabled attribute stays
    ''' enabled.
    ''' </summary>
    Private _name As String
    Private _watchFile As String
    Private _enabled As Boolean = True
    Private _id As Integer

    <XmlAttribute("name")> _
    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            ' Assigns only when the value differs, and no notification follows either way.
            If Not Object.Equals(_name, value) Then
                _name = value
            End If
        End Set
    End Property

    <XmlAttribute("watchFile")> _
       Public Property WatchFile() As String
        Get
            Return _watchFile
        End Get
        Set(ByVal value As String)
            ' Environment variables are expanded before storing, so a value like %TEMP%\a.xml is
            ' kept as the full path and reading the property gives the expanded form.
            value = System.Environment.ExpandEnvironmentVariables(value)
            If Not Object.Equals(_watchFile, value) Then
                _watchFile = value
            End If
        End Set
    End Property

    <XmlAttribute("enabled")> _
    Public Property Enabled() As Boolean
        Get
            Return _enabled
        End Get
        Set(ByVal value As Boolean)
            If Not Object.Equals(_enabled, value) Then
                _enabled = value
            End If
        End Set
    End Property

    <XmlAttribute("id")> _
    Public Property Id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            If Not Object.Equals(_id, value) Then
                _id = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gives the same value as Enabled; it has no XmlAttribute and no setter, so XmlSerializer does
    ''' not write it.
    ''' </summary>
    ReadOnly Property Accessiable() As Boolean
        Get
            Try
                Return _enabled
            Catch
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Builds a multi-line text with CRLF between the fields; a Nothing name or watch file
    ''' contributes empty text.
    ''' </summary>
    Public Overrides Function ToString() As String
        ToString = "[TunerInfo]" _
        + vbCrLf + "Name: " + Me._name _
        + vbCrLf + "ID: " + CStr(Me._id) _
        + vbCrLf + "WatchFile: " + Me._watchFile _
        + vbCrLf + "Enabled: " + CStr(Me._enabled)
    End Function

    ''' <summary>
    ''' Parses the second character of Name as the number, e.g. a name of "T3" yields 3. A name
    ''' shorter than two characters throws, and so does a non-digit character.
    ''' </summary>
    Public Function FriendlyID() As Integer
        Return CInt(Me.Name.Substring(1, 1))
    End Function
End Class

<XmlRoot("tuners")> _
Public Class TunerInfoCollection
    Implements ICollection

    ''' <summary>
    ''' Backing store; items enter only through Add and Insert, which reject Nothing, so every
    ''' element is a non-null TunerInfo.
    ''' </summary>
    Private _list As ArrayList = New ArrayList()

    Public Event Changed As EventHandler

    Private Sub AssertNotNull(ByVal obj As Object, ByVal name As String)
        If obj Is Nothing Then
            Throw New ArgumentNullException(name)
        End If
    End Sub

    ''' <summary>
    ''' Raises Changed with the collection as sender; it is called after the list has been modified.
    ''' </summary>
    Private Sub OnChanged()
        RaiseEvent Changed(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Forwards a change from one item as a change of the whole collection.
    ''' </summary>
    Private Sub ItemChanged(ByVal sender As Object, ByVal e As EventArgs)
        OnChanged()
    End Sub

    Private Sub AddEventHandler(ByVal value As TunerInfo)
    End Sub

    Private Sub RemoveEventHandler(ByVal value As TunerInfo)
    End Sub

    Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements ICollection.CopyTo
        _list.CopyTo(array, index)
    End Sub

    Public ReadOnly Property Count() As Integer Implements ICollection.Count
        Get
            Return _list.Count
        End Get
    End Property

    Public ReadOnly Property IsSynchronized() As Boolean Implements ICollection.IsSynchronized
        Get
            Return _list.IsSynchronized
        End Get
    End Property

    Public ReadOnly Property SyncRoot() As Object Implements ICollection.SyncRoot
        Get
            Return _list.SyncRoot
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements IEnumerable.GetEnumerator
        Return _list.GetEnumerator()
    End Function

    ''' <summary>
    ''' Returns the index where the item was stored, which equals the previous Count.
    ''' </summary>
    Public Function Add(ByVal value As TunerInfo) As Integer
        AssertNotNull(value, "value")
        Dim i As Integer = _list.Add(value)
        AddEventHandler(value)
        OnChanged()
        Return i
    End Function

    ''' <summary>
    ''' Does nothing, and raises no Changed, when the list is already empty.
    ''' </summary>
    Public Sub Clear()
        If Count > 0 Then
            Dim value As TunerInfo
            For Each value In _list
                RemoveEventHandler(value)
            Next
            _list.Clear()
            OnChanged()
        End If
    End Sub

    Public Function Contains(ByVal value As TunerInfo) As Boolean
        Return _list.Contains(value)
    End Function

    ''' <summary>
    ''' Untyped overload; CType throws if the object is not a TunerInfo.
    ''' </summary>
    Private Function Contains(ByVal value As Object) As Boolean
        Return Me.Contains(CType(value, TunerInfo))
    End Function

    Public Function IndexOf(ByVal value As TunerInfo) As Integer
        Return _list.IndexOf(value)
    End Function

    Public Sub Insert(ByVal index As Integer, ByVal value As TunerInfo)
        AssertNotNull(value, "value")
        _list.Insert(index, value)
        AddEventHandler(value)
        OnChanged()
    End Sub

    Public ReadOnly Property IsFixedSize() As Boolean
        Get
            Return _list.IsFixedSize
        End Get
    End Property

    Public ReadOnly Property IsReadOnly() As Boolean
        Get
            Return _list.IsReadOnly
        End Get
    End Property

    ''' <summary>
    ''' Throws ArgumentOutOfRangeException when index is outside 0 to Count - 1.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As TunerInfo
        Get
            Return CType(_list(index), TunerInfo)
        End Get
    End Property

    ''' <summary>
    ''' Compares names case-insensitively, e.g. "t1" finds a tuner named "T1"; returns Nothing when
    ''' no name matches.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal name As String) As TunerInfo
        Get
            For Each tuner As TunerInfo In _list
                If CaseInsensitiveComparer.Default.Compare(tuner.Name, name) = 0 Then
                    Return tuner
                End If
            Next
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Raises Changed only when the item was present; ArrayList removal uses Equals, so only the
    ''' first equal item is removed.
    ''' </summary>
    Public Sub Remove(ByVal value As TunerInfo)
        If Contains(value) Then
            RemoveEventHandler(value)
            _list.Remove(value)
            OnChanged()
        End If
    End Sub

    ''' <summary>
    ''' Reading Item first makes an out-of-range index throw before anything is removed or Changed
    ''' is raised.
    ''' </summary>
    Public Sub RemoveAt(ByVal index As Integer)
        RemoveEventHandler(Item(index))
        _list.RemoveAt(index)
        OnChanged()
    End Sub

End Class
