Imports ElvaRia.CvControls

''' <summary>
''' Thread-safe updates of controls and message boxes: each call is handed to the control's own thread.
''' </summary>
Friend Class CvUiUtil
    Inherits UiUtilBase

    Public Shared Sub UpdateControlText(ByVal target As Object, ByVal text As String)
        UpdateControlContent(target, New UiEventArgs("Text", Nothing, text))
    End Sub

    Public Shared Sub UpdateControlValue(ByVal target As Object, ByVal value As Integer)
        UpdateControlContent(target, New UiEventArgs("Value", Nothing, value))
    End Sub

    Public Shared Sub UpdateControlEnableStatus(ByVal target As Object, ByVal enabled As Boolean)
        UpdateControlContent(target, New UiEventArgs("Enabled", Nothing, enabled))
    End Sub

    Public Shared Sub UpdateControlVisiableStatus(ByVal target As Object, ByVal visible As Boolean)
        UpdateControlContent(target, New UiEventArgs("Visible", Nothing, visible))
    End Sub

    Public Shared Sub UpdateControlForeColor(ByVal target As Object, ByVal newForeColor As Color)
        UpdateControlContent(target, New UiEventArgs("ForeColor", Nothing, newForeColor))
    End Sub

    Public Shared Sub UpdateControlBackColor(ByVal target As Object, ByVal newBackColor As Color)
        UpdateControlContent(target, New UiEventArgs("BackColor", Nothing, newBackColor))
    End Sub

    Public Shared Function ShowMessage(ByVal target As Object, ByVal msg As String, ByVal caption As String, ByVal buttons As MessageBoxButtons, ByVal msgIcon As MessageBoxIcon, ByVal defaultButton As MessageBoxDefaultButton) As DialogResult
        Return ShowMessageBox(New UiMsgBoxEventArgs With {.Buttons = buttons, .Caption = caption, .DefaultButton = defaultButton, .Icon = msgIcon, .OwnerForm = target, .Text = msg})
    End Function
End Class
