' Shared helpers over UiUtilBase that update, read and measure WinForms controls, fill lists and
' show message boxes. Callers name a property as a string and pass its value, rather than touching
' the control directly. Most setters hand a UiEventArgs with that member name and value to the
' base UpdateControlContent. A few methods check InvokeRequired themselves and call themselves
' again on the control's thread.
Imports System.Windows.Forms
Imports ElvaRia.Components
Imports System.Drawing
Imports ElvaRia.Upload.Forms
Imports ElvaRia.Upload.Components.Data
Imports ElvaRia.CvControls
Imports ElvaRiaPackageUtil

Friend Class CvUiUtil
    Inherits ElvaRia.CvControls.UiUtilBase

    ''' <summary>
    ''' Category and video indexes overlap (0 and 1 appear in both sets), so the two sets must not
    ''' be mixed.
    ''' </summary>
    Public Const ROOT_CATEGORY_IMAGE_INDEX As Integer = 0
    Public Const SYNC_CATEGORY_IMAGE_INDEX As Integer = 1
    Public Const DESYNC_CATEGORY_IMAGE_INDEX As Integer = 2

    Public Const SYNC_VIDEO_IMAGE_INDEX As Integer = 0
    Public Const DESYNC_VIDEO_IMAGE_INDEX As Integer = 1

    ''' <summary>
    ''' The property name is a plain string, so a misspelled member is not caught at compile time.
    ''' </summary>
    Public Shared Sub UpdateControlText(ByVal target As Object, ByVal text As String)
        UpdateControlContent(target, New CvControls.UiEventArgs("Text", Nothing, text))
    End Sub

    Public Shared Sub UpdateControlEnableStatus(ByVal target As Object, ByVal enabled As Boolean)
        UpdateControlContent(target, New CvControls.UiEventArgs("Enabled", Nothing, enabled))
    End Sub

    Public Shared Sub UpdateControlForeColor(ByVal target As Object, ByVal newForeColor As Color)
        UpdateControlContent(target, New CvControls.UiEventArgs("ForeColor", Nothing, newForeColor))
    End Sub

    Public Shared Sub UpdateControlBackColor(ByVal target As Object, ByVal newBackColor As Color)
        UpdateControlContent(target, New CvControls.UiEventArgs("BackColor", Nothing, newBackColor))
    End Sub

    ''' <summary>
    ''' Unlike the setters above, these accept only a Control, not any Object.
    ''' </summary>
    Public Shared Sub UpdateControlVisibleStatus(ByVal targetControl As Control, ByVal visible As Boolean)
        UiUtilBase.UpdateControlContent(targetControl, New UiEventArgs("Visible", Nothing, visible))
    End Sub

    Public Shared Sub UpdateControlCursor(ByVal targetControl As Control, ByVal newCursor As Cursor)
        UiUtilBase.UpdateControlContent(targetControl, New UiEventArgs("Cursor", Nothing, newCursor))
    End Sub

    Public Shared Function GetControlText(ByVal targetControl As Control) As String
        Return GetControlProperty(Of String)(targetControl, "Text")
    End Function

    ''' <summary>
    ''' The Using block disposes the Graphics created from the control before the size is returned.
    ''' </summary>
    Public Shared Function CalculateTextSize(ByVal targetControl As Control, ByVal textContent As String, ByVal textFont As Font) As SizeF
        Dim textSize As SizeF

        Using graph As Graphics = targetControl.CreateGraphics()
            textSize = graph.MeasureString(textContent, textFont)
        End Using

        Return textSize
    End Function

    Public Shared Sub UpdateWindowState(ByVal form As Form, ByVal state As FormWindowState)
        UpdateControlContent(form, New UiEventArgs() With {.Member = "WindowState", _
                                                           .Value = state})
    End Sub

    ''' <summary>
    ''' Sets Visible directly with no InvokeRequired check, so the caller must already be on the
    ''' menu's thread; every item, separators included, is hidden.
    ''' </summary>
    Public Shared Sub UnSafeHideAllMenuItems(ByVal targetContextMenu As ContextMenuStrip)
        For Each item As ToolStripItem In targetContextMenu.Items
            item.Visible = False
        Next
    End Sub

    Public Shared Sub UpdateCheckStatus(ByVal target As Object, ByVal [checked] As Boolean)
        UpdateControlContent(target, New UiEventArgs("Checked", Nothing, [checked]))
    End Sub

    ''' <summary>
    ''' Off the UI thread it queues itself with BeginInvoke and returns at once, so the text may not
    ''' be appended yet when the caller continues. On the UI thread it appends, moves the caret to
    ''' the end and scrolls so the newest text stays visible.
    ''' </summary>
    Public Shared Sub AppendTextToRichTextBox(ByVal target As RichTextBox, ByVal text As String)
        If target.InvokeRequired Then
            target.BeginInvoke(New Action(Of RichTextBox, String)(AddressOf AppendTextToRichTextBox), target, text)
            Return
        End If

        target.AppendText(text)
        target.SelectionStart = target.Text.Length
        target.ScrollToCaret()
    End Sub

    Public Shared Function ShowMessageEx(ByVal target As Object, ByVal msg As String, ByVal caption As String, ByVal buttons As MessageBoxButtons, ByVal msgIcon As MessageBoxIcon, ByVal defaultButton As MessageBoxDefaultButton) As DialogResult
        Return UiUtilBase.ShowMessageBox(New UiMsgBoxEventArgs With {.Buttons = buttons, .Caption = caption, .DefaultButton = defaultButton, .Icon = msgIcon, .OwnerForm = target, .Text = msg})
    End Function

    ''' <summary>
    ''' Invoke blocks the caller until the list is refilled, unlike the BeginInvoke used for rich
    ''' text; an empty newContentList leaves the list empty.
    ''' </summary>
    Public Shared Sub UpdateListViewItems(ByVal targetListView As ListView, ByVal newContentList As List(Of String))
        If targetListView.InvokeRequired Then
            targetListView.Invoke(New Action(Of ListView, List(Of String))(AddressOf UpdateListViewItems), targetListView, newContentList)
            Return
        End If

        targetListView.Items.Clear()
        For Each item As Object In newContentList
            targetListView.Items.Add(item)
        Next
    End Sub

    ''' <summary>
    ''' Binds data only the first time. Once a DataSource exists, that List(Of T) is cleared and
    ''' refilled in place, so the same object stays bound. Both the current source and data must
    ''' then be List(Of T), or DirectCast throws. A Nothing initialValue leaves the selection alone.
    ''' </summary>
    Public Shared Sub LoadListControlDataSource(Of T)(ByVal targetBox As Control, ByVal data As Object, ByVal initialValue As Object)
        Dim currentDataSource As Object = GetControlProperty(targetBox, "DataSource")

        If (currentDataSource Is Nothing) Then
            UpdateControlContent(targetBox, New UiEventArgs("DataSource", Nothing, data))
        Else
            Dim newDataList As List(Of T) = DirectCast(data, List(Of T))
            Dim dataList As List(Of T) = DirectCast(currentDataSource, List(Of T))

            dataList.Clear()
            dataList.AddRange(newDataList)
        End If

        If (initialValue IsNot Nothing) Then
            UpdateControlContent(targetBox, New UiEventArgs("SelectedValue", Nothing, initialValue))
        End If
    End Sub

#Region "    To help group Window invoke sync property form."
    ''' <summary>
    ''' A recordId of zero or less returns DialogResult.None. Otherwise the form name comes from the
    ''' id, for example 42 gives "Sync Record: 42", so each record has its own form. A found form
    ''' gets the id and the online link type before it is shown.
    ''' </summary>
    Public Shared Function ShowSyncForm(ByVal rootForm As IRootForm, ByVal recordId As Integer) As DialogResult
        If (recordId <= 0) Then
            Return DialogResult.None
        End If

        Dim syncFormName As String = String.Format("Sync Record: {0}", recordId)
        Dim syncForm As frmLinkManager = rootForm.GetChildForm(Of frmLinkManager)(syncFormName)

        If (Not syncForm Is Nothing) Then
            syncForm.RecordId = recordId
            syncForm.MainLinkType = LinkType.ElvaRiaOnline
        End If
        Return rootForm.ShowChildForm(syncForm, False)
    End Function
#End Region

End Class
