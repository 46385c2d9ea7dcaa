Imports System
Imports ElvaRia.CvControls

''' <summary>
''' Utility class help to manupulate the User Interface.
''' </summary>
''' <remarks>
''' </remarks>
''' <history>
''' 	[Administrator]	6/14/2005	Created
''' </history>
Friend Class CvUiUtil
    Inherits UiUtilBase

#Region " Public Method"

    ''' ---------------------------------------------------------------------
    ''' <summary>
    ''' Public method used to show the message box in controlled way.
    ''' </summary>
    ''' <param name="lpHdlCtrlParent">
    ''' Owner of the message box.
    ''' </param>
    ''' <param name="lpStrText">
    ''' Message text to be displed on the message box.
    ''' </param>
    ''' <returns>
    ''' Returns the Dialog Result after closing the Message Box
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	[Administrator]	3/31/2005	Created
    ''' </history>
    ''' ---------------------------------------------------------------------
    Friend Shared Function ShowPopupMessage(ByVal lpHdlCtrlParent As System.Windows.Forms.IWin32Window, ByVal lpStrText As String) As System.Windows.Forms.DialogResult
        Try
            ' A null owner or null text returns None without showing anything. None also comes
            ' back when showing fails, so the result alone cannot tell these cases apart.
            If lpHdlCtrlParent Is Nothing Then
                Return Windows.Forms.DialogResult.None
            End If
            If lpStrText Is Nothing Then
                Return Windows.Forms.DialogResult.None
            End If
            Dim lpArgs As New UiMsgBoxEventArgs()
            lpArgs.OwnerForm = lpHdlCtrlParent
            lpArgs.Text = lpStrText
            ' Every message uses the Information icon, and callers cannot change it.
            lpArgs.Icon = Windows.Forms.MessageBoxIcon.Information
            Return UiUtilBase.ShowMessageBox(lpArgs)
        Catch lpEx As System.Threading.ThreadAbortException
            ' ThreadAbortException is rethrown. Any other error is only written to the
            ' console.
            Throw lpEx
        Catch lpEx As System.Exception
            System.Console.WriteLine(lpEx.ToString())
            Return Windows.Forms.DialogResult.None
        End Try
    End Function

    ''' ---------------------------------------------------------------------
    ''' <summary>
    ''' Public method used to update the control's text.
    ''' </summary>
    ''' <param name="lpHdlCtrlTarget">
    ''' Control to be updated.
    ''' </param>
    ''' <param name="lpStrText">
    ''' Text to be added to the control
    ''' </param>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	[Administrator]	3/31/2005	Created
    ''' </history>
    ''' ---------------------------------------------------------------------	
    Friend Shared Sub UpdateControlText(ByVal lpHdlCtrlTarget As System.Windows.Forms.Control, ByVal lpStrText As String)
        ' The property name is passed as a string, so it must match the control's property
        ' exactly and is not checked at compile time.
        Call UiUtilBase.UpdateControlContent(lpHdlCtrlTarget, New UiEventArgs("Text", Nothing, lpStrText))
    End Sub

    ''' ---------------------------------------------------------------------
    ''' <summary>
    ''' Public method used to update the control's enable status.
    ''' </summary>
    ''' <param name="lpHdlCtrl">
    ''' Control to be updated.
    ''' </param>
    ''' <param name="blEnabled">
    ''' Enable status to be updated to the control.
    ''' </param>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	[Administrator]	4/14/2005	Created
    ''' </history>
    ''' ---------------------------------------------------------------------
    Friend Shared Sub UpdateControlEnableStatus(ByVal lpHdlCtrl As System.Windows.Forms.Control, ByVal blEnabled As Boolean)
        ' Same string-named update as UpdateControlText, setting the "Enabled" property.
        Call UiUtilBase.UpdateControlContent(lpHdlCtrl, New UiEventArgs("Enabled", Nothing, blEnabled))
    End Sub

    ''' ---------------------------------------------------------------------
    ''' <summary>
    ''' Public method used to update the progress bar value.
    ''' </summary>
    ''' <param name="lpHdlCtrl">
    ''' Progress bar to be updated.
    ''' </param>
    ''' <param name="intCntProgress">
    ''' Integer value between 0 to 100, represent the percentage progress done.
    ''' </param>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	[Administrator]	4/14/2005	Created
    ''' </history>
    ''' ---------------------------------------------------------------------
    Friend Shared Sub UpdateProgressBarValue(ByVal lpHdlCtrl As System.Windows.Forms.ProgressBar, ByVal intCntProgress As Integer)
        ' ProgressBar.Value throws ArgumentOutOfRangeException outside Minimum to Maximum,
        ' which default to 0 and 100.
        Call UiUtilBase.UpdateControlContent(lpHdlCtrl, New UiEventArgs("Value", Nothing, intCntProgress))
    End Sub

    ''' ---------------------------------------------------------------------
    ''' <summary>
    ''' Public method used to update the check box check status.
    ''' </summary>
    ''' <param name="lpHdlCtrl">
    ''' Check box to be updated.
    ''' </param>
    ''' <param name="blChecked">
    ''' New check check status.
    ''' </param>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	[Administrator]	6/14/2005	Created
    ''' </history>
    ''' ---------------------------------------------------------------------
    Friend Shared Sub UpdateCheckBoxCheckStatus(ByVal lpHdlCtrl As System.Windows.Forms.CheckBox, ByVal blChecked As Boolean)
        ' Same string-named update, setting "Checked" with a Boolean.
        Call UiUtilBase.UpdateControlContent(lpHdlCtrl, New UiEventArgs("Checked", Nothing, blChecked))
    End Sub

    ''' ---------------------------------------------------------------------
    ''' <summary>
    ''' Public method used to add child control in control's child control collection.
    ''' </summary>
    ''' <param name="lpHdlCtrlParent">
    ''' Parent Control to be updated.
    ''' </param>
    ''' <param name="lpHdlCtrlChild">
    ''' Child control to be added.
    ''' </param>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	[Administrator]	6/14/2005	Created
    ''' </history>
    ''' ---------------------------------------------------------------------
    Friend Shared Sub AddChildControl(ByVal lpHdlCtrlParent As System.Windows.Forms.Control, ByVal lpHdlCtrlChild As System.Windows.Forms.Control)
        ' The second argument names the method to call on the Controls collection, and the
        ' third argument is the item it receives.
        Call UiUtilBase.UpdateControlContent(lpHdlCtrlParent, New UiEventArgs("Controls", "Add", lpHdlCtrlChild))
    End Sub

    ''' ---------------------------------------------------------------------
    ''' <summary>
    ''' Public method used to load the tree node rootnode and it children.
    ''' </summary>
    ''' <param name="lpHdlCtrlParent">
    ''' Parent Control to be updated.
    ''' </param>
    ''' <param name="lpHdlCtrlChild">
    ''' Child node to be added.
    ''' </param>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	[Administrator]	6/14/2005	Created
    ''' </history>
    ''' ---------------------------------------------------------------------
    Friend Shared Sub AddChildNode(ByVal lpHdlCtrlParent As System.Windows.Forms.TreeView, ByVal lpHdlCtrlChild As System.Windows.Forms.TreeNode)
        ' Same pattern applied to the TreeView's Nodes collection: Add is called with the
        ' node.
        Call UiUtilBase.UpdateControlContent(lpHdlCtrlParent, New UiEventArgs("Nodes", "Add", lpHdlCtrlChild))
    End Sub

#End Region

End Class 'END CLASS DEFINITION CvUiUtil
