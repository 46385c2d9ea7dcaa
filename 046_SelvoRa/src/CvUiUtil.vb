Imports ElvaRia.CvControls

''' <summary>
''' Each wrapper packs one change into a UiEventArgs and passes it to the base class.
''' </summary>
Friend Class CvUiUtil : Inherits UiUtilBase
    ''' <summary>
    ''' Called to change the text on a control.
    ''' </summary>
    ''' <param name="lpHdlCtrl">Control that should be changed.</param>
    ''' <param name="actionText">Text that should be placed in the control.</param>
    Public Shared Sub PerformAction(ByVal lpHdlCtrl As System.Windows.Forms.Control, ByVal actionText As String)
        ' No property name is given here, and the text goes in the second argument rather than
        ' the value slot used by the wrappers below.
        UpdateControlContent(lpHdlCtrl, New UiEventArgs(Nothing, actionText, Nothing, False))
    End Sub

    ''' <summary>
    ''' <para>Update label.</para>
    ''' <para>Synchronizes changing the text on a control with the main UI thread.</para>
    ''' </summary>
    ''' <param name="lpHdlCtrlTarget">[OutStream] text label.</param>
    ''' <param name="lpStrText">Text to be shown.</param>
    Public Shared Sub UpdateControlText(ByVal lpHdlCtrlTarget As System.Windows.Forms.Control, ByVal lpStrText As String)
        UpdateControlContent(lpHdlCtrlTarget, New UiEventArgs("Text", Nothing, lpStrText, True))
    End Sub

    ''' <summary>
    ''' Synchronizes changing the value on a control that has a Value property with the main UI thread.
    ''' </summary>
    ''' <param name="lpHdlCtrl">Control that should be changed.</param>
    ''' <param name="intCntProgress">Value to set the control's value to.</param>
    ''' <remarks>This method can be used for both Label and ProgessBar controls.</remarks>
    Public Shared Sub UpdateControlValue(ByVal lpHdlCtrl As System.Windows.Forms.Control, ByVal intCntProgress As Integer)
        UpdateControlContent(lpHdlCtrl, New UiEventArgs("Value", Nothing, intCntProgress, True))
    End Sub

    ''' <summary>
    ''' Synchronizes changing the cursor on a form with the main UI thread.
    ''' </summary>
    ''' <param name="lpHdlCtrl">Form that should be changed.</param>
    ''' <param name="intCursor">Cursor that should be set on the form.</param>
    Public Shared Sub UpdateCursor(ByVal lpHdlCtrl As System.Windows.Forms.Form, ByVal intCursor As System.Windows.Forms.Cursor)
        ' This is the only wrapper that calls the UiEventArgs constructor without the final
        ' Boolean.
        UpdateControlContent(lpHdlCtrl, New UiEventArgs("Cursor", Nothing, intCursor))
    End Sub

    ''' <summary>
    ''' Synchronizes changing enabled status with the main UI thread.
    ''' </summary>
    ''' <param name="lpHdlCtrl"> Control that we cant change </param>
    ''' <remarks> enabled is a True or false value </remarks>
    Public Shared Sub UpdateControlEnableStatus(ByVal lpHdlCtrl As System.Windows.Forms.Control, ByVal enabled As Boolean)
        ' The final Boolean is False here but True for Text and Value.
        UpdateControlContent(lpHdlCtrl, New UiEventArgs("Enabled", Nothing, enabled, False))
    End Sub

    ''' <summary>
    ''' Display a message box with up to two colours of text.
    ''' </summary>
    ''' <param name="parent">The parent form.</param>
    ''' <param name="dlgButtons">Set of dialog buttons that should be displayed.</param>
    ''' <param name="caption">Text to be shown in the title bar of the message box.</param>
    ''' <param name="dlgDefaultButton">Button that will be selected by default.</param>
    ''' <param name="dlgIcon">Icon to be displayed in the message.</param>
    ''' <param name="content">Text content of the message. Text should be comma delimitated, with the word(s) to be displayed in the alternate colour being enclosed with text qualifiers. To display multiple sets of double coloured text in the message box, make the text qualifier not a single character (a special character, for example, "|&lt;" and "&gt;|").</param>
    ''' <returns>A DialogResult.</returns>
    Public Shared Function ShowMessage(ByVal parent As System.Windows.Forms.IWin32Window, ByVal dlgButtons As System.Windows.Forms.MessageBoxButtons, ByVal caption As String, ByVal dlgDefaultButton As System.Windows.Forms.MessageBoxDefaultButton, ByVal dlgIcon As System.Windows.Forms.MessageBoxIcon, ByVal content As String) As System.Windows.Forms.DialogResult
        ' Content is passed through unchanged as Text, so any colour markup is not parsed
        ' here. Parent can be any IWin32Window, not only a form.
        Return ShowMessageBox(New UiMsgBoxEventArgs() With {.Buttons = dlgButtons, .Caption = caption, .DefaultButton = dlgDefaultButton, .Icon = dlgIcon, .OwnerForm = parent, .Text = content})
    End Function
End Class
