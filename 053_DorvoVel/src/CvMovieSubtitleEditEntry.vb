' Holds the video path and the subtitle path for one subtitle-editing entry. A missing or blank
' value is stored as an empty string, and any other value is resolved to an absolute path.
Imports Microsoft.VisualBasic

Imports System
Imports System.IO


Class CvMovieSubtitleEditEntry

    Private strFilePath As String
    Private strSubtitleFilePath As String


    Friend Property SourceVideoPath() As String
        Get
            If Me.strFilePath Is Nothing Then Me.strFilePath = String.Empty

            Return Me.strFilePath
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then
                Me.strFilePath = String.Empty
            ElseIf Value.Trim.Length = 0 Then
                Me.strFilePath = String.Empty
            Else
                ' Path.GetFullPath resolves a relative value against the process's current
                ' directory at the moment of assignment, so the same "movie.avi" set from two
                ' working directories stores two different paths. Invalid path characters make it
                ' throw.
                Me.strFilePath = Path.GetFullPath(Value)
            End If
        End Set
    End Property


    Friend Property SourceSubtitleFilePath() As String
        Get
            If Me.strSubtitleFilePath Is Nothing Then Me.strSubtitleFilePath = String.Empty

            Return Me.strSubtitleFilePath
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then
                Me.strSubtitleFilePath = String.Empty
            ElseIf Value.Trim.Length = 0 Then
                Me.strSubtitleFilePath = String.Empty
            Else
                Me.strSubtitleFilePath = Path.GetFullPath(Value)
            End If
        End Set
    End Property

    Friend Sub New()

        Me.strFilePath = String.Empty
        Me.strSubtitleFilePath = String.Empty

    End Sub

End Class
