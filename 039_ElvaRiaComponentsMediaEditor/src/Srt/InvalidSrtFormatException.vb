' Exception raised on malformed SRT input; it carries the line number that failed and reports it
' in its message.
Namespace Srt
Public Class InvalidSrtFormatException
    Inherits Exception

    Private _line As Integer

    Public Sub New(ByVal line As Integer)
        MyBase.New(String.Format("Srt format error on line {0}", line))
        Me._line = line
    End Sub

    Public ReadOnly Property Line() As Integer
        Get
            Return _line
        End Get
    End Property
End Class
End Namespace
