' Holds one chapter's name, time range and flags, and stores them as XML attributes. Each tracked
' property raises Changed with its own name, but only when the value really changes. Changing a
' virtual chapter name that was already set raises VirtualChapterRenamed with the old name
' instead. Start and end times reach XML through string proxy properties. IsAudioOnly and Index
' raise no events, and chapters compare by start time.
Imports System.Xml.Serialization

''' <summary>
''' Represents a media chapter.
''' </summary>
Public Class MediaChapter
    Inherits MediaObject
    Implements IComparable(Of MediaChapter), IComparable


#Region " Events "

    Public Event Changed As MediaChapterEventHandler
    Public Event VirtualChapterRenamed As MediaChapterEventHandler

#End Region


#Region " Fields "

    Private _name As String
    Private _customNamed As Boolean = False
    ''' <summary>
    ''' An empty string or Nothing means the chapter is not virtual; IsVirtualChapter tests for
    ''' exactly that.
    ''' </summary>
    Private _virtualChapterName As String = ""
    Private _startTime As TimeSpan
    Private _endTime As TimeSpan
    Private _hasSubtitles As Boolean = False
    Private _enabled As Boolean = True
    Private _IsAudioOnly As Boolean
    Private _Index As Integer


#End Region


#Region " Constructor "

    Public Sub New()
        Me.IsAudioOnly = False
        Me.Index = -1
    End Sub

#End Region


#Region " Private Methods "

    Private Sub OnChanged(ByVal name As String)
        RaiseEvent Changed(Me, New MediaChapterEventArgs(Me, name))
    End Sub

    Private Sub OnVirtualChapterRenamed(ByVal propertyName As String, ByVal oldChapterName As String)
        RaiseEvent VirtualChapterRenamed(Me, New MediaChapterEventArgs_VC(Me, propertyName, oldChapterName))
    End Sub

#End Region


#Region " Public Properties "

    <XmlAttribute("name")>
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            ' Object.Equals accepts Nothing on either side and compares string contents, so
            ' setting the same name again raises nothing.
            If Not Equals(_name, value) Then
                _name = value
                Call OnChanged("Name")
            End If
        End Set
    End Property

    <XmlAttribute("customNamed")>
    Public Property CustomNamed As Boolean
        Get
            Return _customNamed
        End Get
        Set(value As Boolean)
            If Not _customNamed.Equals(value) Then
                _customNamed = value
                Call OnChanged("CustomNamed")
            End If
        End Set
    End Property

    <XmlAttribute("virtualChapter")>
    Public Property VirtualChapter As String
        Get
            Return _virtualChapterName
        End Get
        Set(value As String)
            If Not Equals(_virtualChapterName, value) Then
                Dim oldChapterName As String = _virtualChapterName

                _virtualChapterName = value

                ' Moving away from a non-empty name, even to an empty one, raises
                ' VirtualChapterRenamed with property name "Name" and the old value; only the
                ' first assignment from empty raises Changed("VirtualChapter").
                If Not String.IsNullOrEmpty(oldChapterName) Then
                    Call OnVirtualChapterRenamed("Name", oldChapterName)
                Else
                    Call OnChanged("VirtualChapter")
                End If
            End If
        End Set
    End Property

    <XmlIgnore()> _
    Public Property StartTime As TimeSpan
        Get
            Return _startTime
        End Get
        Set(ByVal value As TimeSpan)
            If Not _startTime.Equals(value) Then
                _startTime = value
                OnChanged("StartTime")
            End If
        End Set
    End Property

    <XmlAttribute("startTime")>
    Public Property XmlStartTime As String
        Get
            ' TimeSpan.ToString output, such as 00:01:30, can be read back by TimeSpan.Parse. Bad
            ' text makes Parse throw FormatException.
            Return _startTime.ToString
        End Get
        Set(ByVal value As String)
            ' The setter writes the field directly, so loading from XML raises no Changed event.
            _startTime = TimeSpan.Parse(value)
        End Set
    End Property

    <XmlIgnore()> _
    Public Property EndTime As TimeSpan
        Get
            Return _endTime
        End Get
        Set(ByVal value As TimeSpan)
            If Not _endTime.Equals(value) Then
                _endTime = value
                OnChanged("EndTime")
            End If
        End Set
    End Property

    <XmlAttribute("endTime")>
    Public Property XmlEndTime As String
        Get
            Return _endTime.ToString
        End Get
        Set(ByVal value As String)
            ' Like XmlStartTime, loading this value bypasses EndTime and raises no event.
            _endTime = TimeSpan.Parse(value)
        End Set
    End Property

    <XmlIgnore()> _
    Public Property HasSubtitles As Boolean
        Get
            Return _hasSubtitles
        End Get
        Set(ByVal value As Boolean)
            If Not _hasSubtitles.Equals(value) Then
                _hasSubtitles = value
                OnChanged("HasSubtitles")
            End If
        End Set
    End Property

    <XmlAttribute("enabled")>
    Public Property Enabled As Boolean
        Get
            Return _enabled
        End Get
        Set(ByVal value As Boolean)
            If Not _enabled.Equals(value) Then
                _enabled = value
                Call OnChanged("Enabled")
            End If
        End Set
    End Property

    <XmlIgnore()>
    Public Property IsAudioOnly() As Boolean
        Get
            Return _IsAudioOnly
        End Get
        Set(ByVal value As Boolean)
            _IsAudioOnly = value
        End Set
    End Property

    Public Property Index() As Integer
        Get
            Return _Index
        End Get
        Set(ByVal value As Integer)
            _Index = value
        End Set
    End Property

#End Region


#Region " Public Methods "

    Public Function IsVirtualChapter() As Boolean
        Return Not String.IsNullOrEmpty(VirtualChapter)
    End Function

    Public Function CompareTo(ByVal other As MediaChapter) As Integer Implements IComparable(Of MediaChapter).CompareTo
        ' The arguments are boxed TimeSpans, not strings, so the comparer falls back to TimeSpan's
        ' IComparable. Chapters therefore sort by ascending start time, and the culture and case
        ' options have no effect.
        Return StringComparer.InvariantCultureIgnoreCase.Compare(StartTime, other.StartTime)
    End Function
    Public Function CompareTo1(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Dim other As MediaChapter
        ' An object that is not a MediaChapter makes this cast throw InvalidCastException.
        other = CType(obj, MediaChapter)
        Return StringComparer.InvariantCultureIgnoreCase.Compare(StartTime, other.StartTime)
    End Function

#End Region

End Class
