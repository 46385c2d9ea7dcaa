' Shared helpers that make any registered TextBox select all its text when it gains focus.
' SelectAll is queued with BeginInvoke, so it runs after the focus change has finished instead of
' during Enter. Disposing the box removes both handlers.
Imports System.Windows.Forms

Namespace Controls
    Public Class AutoSelectAllTextBox

        Public Sub New()

        End Sub

        Private _entering As Boolean = False

        Public Shared Sub Register(ByVal ctrl As TextBox)
            ' Registering the same box twice adds the handlers twice.
            AddHandler ctrl.Enter, AddressOf TextBoxEnter
            AddHandler ctrl.Disposed, AddressOf TextBoxDisposed
        End Sub

        Public Shared Sub Unregister(ByVal ctrl As TextBox)
            RemoveHandler ctrl.Enter, AddressOf TextBoxEnter
            RemoveHandler ctrl.Disposed, AddressOf TextBoxDisposed
        End Sub

        Private Shared Sub TextBoxEnter(ByVal sender As Object, ByVal e As System.EventArgs)
            With DirectCast(sender, TextBox)
                Dim invoker = New System.Windows.Forms.MethodInvoker(AddressOf .SelectAll)
                .BeginInvoke(invoker)
            End With
        End Sub

        Private Shared Sub TextBoxDisposed(ByVal sender As Object, ByVal e As System.EventArgs)
            Unregister(DirectCast(sender, TextBox))
        End Sub
    End Class
End Namespace
