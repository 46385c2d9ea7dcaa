Imports System.IO
''' <summary>
''' Open the file from controller, return the process object if success, null if failed
''' </summary>
''' <remarks></remarks>
Public Class OpenFileCommand
    Implements ICommand

#Region " Constructors "
    Public Sub New()
    End Sub
#End Region

#Region " ICommand Members "
    Public Function Execute(ByVal trackListener As ITrackListener) As Object Implements ICommand.Execute
        Dim uriFileString As String = CStr(trackListener("Uri"))
        If uriFileString IsNot Nothing AndAlso Not uriFileString = String.Empty AndAlso File.Exists(uriFileString) Then
            Return Process.Start(uriFileString)
        Else
            Return Nothing
        End If
    End Function
#End Region


End Class
