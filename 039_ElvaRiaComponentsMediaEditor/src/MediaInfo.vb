' Describes a media file for the editor and for XML storage: XmlSerializer maps the caption, year,
' rating, description, source and time range to attributes of a media element, and the chapter
' list to a chapters array. Only SubtitleFileName, StartTime, EndTime and UserFriendlyOffsetTime
' raise Changed, which MediaEditController forwards to its listeners; the other setters change
' their value quietly. The splice-point and selection helpers turn the chapter list into tick
' positions and enabled flags.
Imports System.Xml.Serialization
Public Class MediaInfoEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' name is the changed property's name. Load passes an empty string for a whole-media load.
    ''' </summary>
    Public Sub New(ByVal mediaInfo As MediaInfo, ByVal name As String)
        _mediaInfo = mediaInfo
        _propertyName = name
    End Sub

    Private _mediaInfo As MediaInfo
    Private _propertyName As String

    ''' <summary>
    ''' The property named Chapter returns the MediaInfo that raised the event.
    ''' </summary>
    Public ReadOnly Property Chapter() As MediaInfo
        Get
            Return _mediaInfo
        End Get
    End Property

    Public ReadOnly Property PropertyName() As String
        Get
            Return _propertyName
        End Get
    End Property
End Class

''' <summary>
''' Handles a change of the media's properties, or its load into the editor.
''' </summary>
Public Delegate Sub MediaInfoEventHandler(ByVal sender As Object, ByVal e As MediaInfoEventArgs)

<XmlRoot("media")> _
Public Class MediaInfo
    Inherits MediaObject

    Private _caption As String
    Private _year As String
    Private _rating As String
    Private _description As String
    Private _source As String

    <XmlAttribute("caption")> _
    Public Property Caption() As String
        Get
            Return _caption
        End Get
        Set(ByVal Value As String)
            ' Like the year, rating, description and source setters, this assigns only on change
            ' and raises no event.
            If Not Object.Equals(_caption, Value) Then
                _caption = Value
            End If
        End Set
    End Property

    <XmlAttribute("year")> _
    Public Property Year() As String
        Get
            Return _year
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(_year, Value) Then
                _year = Value
            End If
        End Set
    End Property

    <XmlAttribute("rating")> _
    Public Property Rating() As String
        Get
            Return _rating
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(_rating, Value) Then
                _rating = Value
            End If
        End Set
    End Property

    <XmlAttribute("description")> _
    Public Property Description() As String
        Get
            Return _description
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(_description, Value) Then
                _description = Value
            End If
        End Set
    End Property

    <XmlAttribute("source")> _
    Public Property Source() As String
        Get
            Return _source
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(_source, Value) Then
                _source = Value
            End If
        End Set
    End Property


    Public Sub New()
        IsAudioOly = False
    End Sub

    ''' <summary>
    ''' This is the only constructor that sets FileName and FileLength. Both are read-only, so
    ''' XmlSerializer neither writes nor restores them.
    ''' </summary>
    Public Sub New(ByVal fileName As String, ByVal fileLength As TimeSpan)
        IsAudioOly = False
        Me._fileName = fileName
        Me._fileLength = fileLength
    End Sub

    Private _fileName As String
    Public ReadOnly Property FileName() As String
        Get
            Return _fileName
        End Get
    End Property

    Private _subtitleFileName As String = Nothing
    <XmlIgnore()> _
    Public Property SubtitleFileName() As String
        Get
            Return _subtitleFileName
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(_subtitleFileName, Value) Then
                _subtitleFileName = Value
                OnChanged("SubtitleFileName")
            End If
        End Set
    End Property

    Private _fileLength As TimeSpan
    Public ReadOnly Property FileLength() As TimeSpan
        Get
            Return _fileLength
        End Get
    End Property

    Private _startTime As TimeSpan
    <XmlIgnore()> _
    Public Property StartTime() As TimeSpan
        Get
            Return _startTime
        End Get
        Set(ByVal Value As TimeSpan)
            ' Object.Equals compares the boxed TimeSpans by value, so setting the same time raises
            ' no Changed.
            If Not Object.Equals(_startTime, Value) Then
                _startTime = Value
                OnChanged("StartTime")
            End If
        End Set
    End Property

    <XmlAttribute("startTime")> _
    Public Property XmlStartTime() As String
        Get
            ' TimeSpan.ToString gives forms such as "00:01:30", which TimeSpan.Parse reads back.
            Return _startTime.ToString()
        End Get
        Set(ByVal value As String)
            ' This writes the field directly, so deserialization raises no Changed. Text that
            ' TimeSpan.Parse cannot read throws FormatException.
            _startTime = TimeSpan.Parse(value)
        End Set
    End Property


    Private _endTime As TimeSpan
    <XmlIgnore()> _
    Public Property EndTime() As TimeSpan
        Get
            Return _endTime
        End Get
        Set(ByVal Value As TimeSpan)
            If Not Object.Equals(_endTime, Value) Then
                _endTime = Value
                OnChanged("EndTime")
            End If
        End Set
    End Property

    <XmlAttribute("endTime")> _
    Public Property XmlEndTime() As String
        Get
            Return (_endTime.ToString())
        End Get
        Set(ByVal value As String)
            _endTime = TimeSpan.Parse(value)
        End Set
    End Property

    ' Set by the encoder but not by MediaEditor.dll so shouldn't be part of this library
    Private _userFriendlyOffsetTime As TimeSpan = TimeSpan.Zero
    <XmlIgnore()> _
    Public Property UserFriendlyOffsetTime() As TimeSpan
        Get
            Return _userFriendlyOffsetTime
        End Get
        Set(ByVal Value As TimeSpan)
            If Not Object.Equals(_userFriendlyOffsetTime, Value) Then
                _userFriendlyOffsetTime = Value
                OnChanged("UserFriendlyOffsetTime")
            End If
        End Set
    End Property


    ''' <summary>
    ''' The collection is created with the object and never replaced, and XmlSerializer fills this
    ''' existing collection through the read-only property.
    ''' </summary>
    Private _chapters As New MediaChapterCollection
    <XmlArray("chapters"), XmlArrayItem("chapter", GetType(MediaChapter))> _
    Public ReadOnly Property Chapters() As MediaChapterCollection
        Get
            Return _chapters
        End Get
    End Property


    Private _IsAudioOly As Boolean
    ''' <summary>
    ''' Has no change check or event. With no XML attribute it is serialized as an element. Load and
    ''' AutoSliceChapter copy it into new chapters.
    ''' </summary>
    Public Property IsAudioOly() As Boolean
        Get
            Return _IsAudioOly
        End Get
        Set(ByVal Value As Boolean)
            _IsAudioOly = Value
        End Set
    End Property

#Region "Changed Event"
    Public Event Changed As MediaInfoEventHandler

    Private Sub OnChanged(ByVal name As String)
        ' Each event carries the property name, such as "StartTime".
        RaiseEvent Changed(Me, New MediaInfoEventArgs(Me, name))
    End Sub
#End Region

    ''' <summary>
    ''' Collects distinct chapter boundaries in chapter order, leaving out start 0 and ends equal to
    ''' FileLength. For example, on a 60-second file with chapters 0-20s and 20-60s, the result is
    ''' only 20s in ticks.
    ''' </summary>
    Public Function GetSplicePoints() As List(Of Long)
        Dim splicePoints As New List(Of Long)

        For Each chapter As MediaChapter In Me.Chapters
            If Not splicePoints.Contains(chapter.StartTime.Ticks) Then
                If chapter.StartTime.Ticks > 0 Then splicePoints.Add(chapter.StartTime.Ticks)
            End If

            If Not splicePoints.Contains(chapter.EndTime.Ticks) Then
                If chapter.EndTime.Ticks <> Me.FileLength.Ticks Then splicePoints.Add(chapter.EndTime.Ticks)
            End If

        Next
        Return splicePoints
    End Function

    Public Function GetSplicePointsWithFileEnd() As List(Of Long)
        'Brightcove require end of chapter
        Dim splicePoints As List(Of Long) = GetSplicePoints()
        ' Adds the file length as a final point, so the 60-second example gives 20s and then 60s
        ' in ticks.
        splicePoints.Add(Me.FileLength.Ticks)
        Return splicePoints
    End Function

    ''' <summary>
    ''' Returns each chapter's Enabled flag in chapter order.
    ''' </summary>
    Public Function GetSelectedChapters() As List(Of Boolean)
        Dim isSelected As New List(Of Boolean)

        For Each chapter As MediaChapter In Me.Chapters
            isSelected.Add(chapter.Enabled)
        Next
        Return isSelected
    End Function

    Public Function GetSelectedChaptersWithFileEnd() As List(Of Boolean)
        'Brightcove require end of chapter
        Dim isSelected As List(Of Boolean) = GetSelectedChapters()
        ' The trailing False makes the list one entry longer than the chapter count.
        isSelected.Add(False)
        Return isSelected
    End Function

End Class
