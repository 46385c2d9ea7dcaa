' One subtitle block: its number, its start and end times, and the lines of text shown during that
' interval.
Imports System.Linq
Imports System.Collections.Specialized

Namespace Srt
Public Class SrtSegment
    Private _index As Integer
    Private _startTime As TimeSpan
    Private _endTime As TimeSpan
    Private _subtitles As New StringCollection

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Copies each string into the segment's own collection, so later edits to subTitles do not
    ''' affect this segment. subTitles must not be Nothing because the loop enumerates it.
    ''' </summary>
    Public Sub New(ByVal index As Integer, ByVal startTime As TimeSpan, ByVal endTime As TimeSpan, ByVal subTitles As StringCollection)
        Me.Index = index
        Me.StartTime = startTime
        Me.EndTime = endTime

        Dim sub1 As String
        For Each sub1 In subTitles
            _subtitles.Add(sub1)
        Next
    End Sub

    ''' <summary>
    ''' Copy constructor; the new segment gets its own subtitle collection.
    ''' </summary>
    Public Sub New(ByVal segment As SrtSegment)
        Me.New(segment.Index, segment.StartTime, segment.EndTime, segment.Subtitles)
    End Sub

    Public Property Index() As Integer
        Get
            Return _index
        End Get
        Set(ByVal value As Integer)
            _index = value
        End Set
    End Property

    Public Property StartTime() As TimeSpan
        Get
            Return _startTime
        End Get
        Set(ByVal value As TimeSpan)
            _startTime = value
        End Set
    End Property

    Public Property EndTime() As TimeSpan
        Get
            Return _endTime
        End Get
        Set(ByVal value As TimeSpan)
            _endTime = value
        End Set
    End Property

    ''' <summary>
    ''' The property is read-only but the collection itself is mutable; Load and the reader add
    ''' lines through it.
    ''' </summary>
    Public ReadOnly Property Subtitles() As StringCollection
        Get
            Return _subtitles
        End Get
    End Property
End Class
End Namespace
