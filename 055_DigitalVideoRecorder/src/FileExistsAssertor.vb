' Checks that a file exists, taking the path either literally from fileExists or, through a
' "context:" prefix, from the context table. It throws AssertFailedException when the resolved
' path is empty or no file is found there.
Imports System.IO

Public Class FileExistsAssertor
    Implements IAssertor

    Private _fileExists As String
    Public Property fileExists() As String
        Get
            Return _fileExists
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(_fileExists, value) Then
                _fileExists = value
            End If
        End Set
    End Property

    Public Sub Assert(ByVal context As System.Collections.Hashtable, ByVal services As IServiceProvider) Implements IAssertor.Assert
        Dim expression As String = fileExists
        ' With the "context:" prefix, the remainder names the context entry that holds the path.
        If expression.StartsWith("context:") Then
            expression = Convert.ToString(context(expression.Substring("context:".Length)))
        End If

        ' A context key with no entry converts to an empty string, so a missing entry also ends
        ' here.
        If expression = String.Empty Then
            Throw New AssertFailedException("Missing FileName.")
        End If

        If Not File.Exists(expression) Then
            Throw New AssertFailedException("ElvaRia Digital Video Recorder was unable to locate the file:" + vbCrLf + expression)
        End If
    End Sub
End Class
