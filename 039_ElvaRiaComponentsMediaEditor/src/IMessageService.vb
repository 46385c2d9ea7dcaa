Imports System.Windows.Forms

''' <summary>
''' Takes the messages a running job writes, such as a conversion's progress lines.
''' </summary>
Public Interface IMessageService
    Sub WriteLine(ByVal text As String)
End Interface

''' <summary>
''' Shows each message in a message box over its owner. Programs derive from it to send the
''' messages to their own log instead.
''' </summary>
Public Class MessageBoxService
    Implements IMessageService

    Private _owner As Control

    Public Sub New(ByVal owner As Control)
        _owner = owner
    End Sub

    Public Overridable Sub WriteLine(ByVal text As String) Implements IMessageService.WriteLine
        ' Re-enters on the owner's UI thread, so the box is modal to the owner.
        If _owner IsNot Nothing AndAlso _owner.InvokeRequired Then
            _owner.Invoke(New WriteLineInvoker(AddressOf WriteLine), New Object() {text})
        Else
            MessageBox.Show(_owner, text)
        End If
    End Sub
    Private Delegate Sub WriteLineInvoker(ByVal text As String)
End Class
