' Thin shared wrappers over UiUtilBase. ShowMessage copies its arguments into a UiMsgBoxEventArgs
' and returns whatever DialogResult ShowMessageBox gives back. The control helpers name the
' property to set or read, Text or Enabled, as a string inside UiEventArgs or in a
' GetControlProperty call.
Imports ElvaRia.CvControls
''''''''''''''''''''''''''''''''''''''''''''''''
'
'   Class: CvUiUtil
'   Discription: Every thing specific to current
'       project/web should be stored in this class.
'
''''''''''''''''''''''''''''''''''''''''''''''''
Class CvUiUtil : Inherits UiUtilBase

    Public Overloads Shared Function ShowMessage(ByVal parent As IWin32Window, ByVal text As String, ByVal title As String, ByVal icon As MessageBoxIcon, ByVal buttons As MessageBoxButtons, ByVal defaultButton As MessageBoxDefaultButton) As DialogResult
        Dim arg As New UiMsgBoxEventArgs
        arg.Buttons = buttons
        arg.Caption = title
        arg.DefaultButton = defaultButton
        arg.Icon = icon
        arg.OwnerForm = parent
        arg.Text = text

        Return UiUtilBase.ShowMessageBox(arg)
    End Function

    Public Overloads Shared Sub UpdateControlText(ByVal sender As Control, ByVal text As String)
        ' The middle argument is passed as Nothing; only the property name and the new value are
        ' supplied.
        UiUtilBase.UpdateControlContent(sender, New UiEventArgs("Text", Nothing, text))
    End Sub

    Public Overloads Shared Function GetControlText(ByVal target As Control) As String
        Return UiUtilBase.GetControlProperty(Of String)(target, "Text")
    End Function
    Public Overloads Shared Sub UpdateControlEnableStatus(ByVal target As Control, ByVal enabled As Boolean)
        UiUtilBase.UpdateControlContent(target, New UiEventArgs("Enabled", Nothing, enabled))
    End Sub

End Class
