' List view whose rows carry TunerOptimiseItem objects in their Tag. The getters clear each item's
' Aborted flag before returning all, selected or first-selected items. It also holds Win32
' list-view and scroll-bar declarations: Add sets an item's text or image by handle with a native
' message, and ShowViticalScrollBar toggles the vertical bar. Once the handle exists, a style
' message built from the extended-style flags is passed to its own WndProc.
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Collections.Generic
Imports OBLETRA.Utility
Imports CaptureAndConvert

Public Class DVRListView

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        AddHandler Me.HandleCreated, AddressOf OAKListView_HandleCreated
    End Sub

    ''' <summary>
    ''' Runs on every handle creation, including a recreation. The message is given straight to this
    ''' control's WndProc instead of being sent through SendMessage.
    ''' </summary>
    Private Sub OAKListView_HandleCreated(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim myMessage As New Message ' System.Windows.Forms.Message
        myMessage.HWnd = Handle
        myMessage.Msg = LVM_GETEXTENDEDLISTVIEWSTYLE
        myMessage.LParam = CType(LVS_EX_GRIDLINES Or LVS_EX_SUBITEMIMAGES Or LVS_EX_CHECKBOXES Or LVS_EX_TRACKSELECT Or LVS_EX_FULLROWSELECT, IntPtr)
        myMessage.WParam = IntPtr.Zero
        WndProc(myMessage)
    End Sub

    ''' <summary>
    ''' Every row's Tag must be a TunerOptimiseItem; each one gets Aborted set to False before it is
    ''' returned in display order.
    ''' </summary>
    Public Function GetStep3VideoIDList_All() As IList(Of TunerOptimiseItem)
        Dim listLvi As List(Of TunerOptimiseItem) = New List(Of TunerOptimiseItem)
        For Each itm As ListViewItem In Items
            Dim toItem As TunerOptimiseItem = CType(itm.Tag, TunerOptimiseItem)
            toItem.Aborted = False
            listLvi.Add(toItem)
        Next
        Return listLvi
    End Function

    Public Function GetStep3VideoIDList_Selected() As IList(Of TunerOptimiseItem)
        Dim listLvi As List(Of TunerOptimiseItem) = New List(Of TunerOptimiseItem)
        For Each itm As ListViewItem In SelectedItems
            Dim toItem As TunerOptimiseItem = CType(itm.Tag, TunerOptimiseItem)
            toItem.Aborted = False
            listLvi.Add(toItem)
        Next
        Return listLvi
    End Function

    ''' <summary>
    ''' Needs at least one selected row; with several selected, only the first in SelectedItems is
    ''' returned.
    ''' </summary>
    Public Function GetStep3VideoID_Selected() As TunerOptimiseItem
        Dim listItm As TunerOptimiseItem = CType(SelectedItems(0).Tag, TunerOptimiseItem)
        listItm.Aborted = False
        Return listItm
    End Function

#Region "Context Menu handling"

    Public Function IsEmpty() As Boolean
        Return MyBase.Items.Count = 0
    End Function

    ''' <summary>
    ''' The menu is removed while a transcoding error is flagged or the list is empty, so call this
    ''' after filling the rows.
    ''' </summary>
    Public Sub SetContextMenu(ByVal m_contextMenu As ContextMenu, Optional ByVal transcodingError As Boolean = False)
        ContextMenu = If(transcodingError OrElse IsEmpty, Nothing, m_contextMenu)
    End Sub
#End Region

    Public Declare Function SendMessage Lib "user32.dll" Alias "SendMessage" (ByVal hWnd As IntPtr, ByVal Msg As Int32, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Integer

    Public Const LVM_FIRST As Int32 = &H1000
    Public Const LVM_GETITEM As Int32 = (LVM_FIRST + 5)
    Public Const LVM_SETITEM As Integer = 4102
    Private Const LVM_SETITEMW As Integer = (LVM_FIRST + 76)
    Public Const LVIF_TEXT As Int32 = &H1
    Public Const LVIF_IMAGE As Int32 = &H2

    Public Const LVW_FIRST As Int32 = &H1000
    Public Const LVM_GETEXTENDEDLISTVIEWSTYLE As Int32 = (LVW_FIRST + 54)
    Public Const LVS_EX_GRIDLINES As Int32 = &H1
    Public Const LVS_EX_SUBITEMIMAGES As Int32 = &H2
    Public Const LVS_EX_CHECKBOXES As Int32 = &H4
    Public Const LVS_EX_TRACKSELECT As Int32 = &H8
    Public Const LVS_EX_HEADERDRAGDROP As Int32 = &H10
    Public Const LVS_EX_FULLROWSELECT As Int32 = &H20
    Public Const LVS_EX_ONECLICKACTIVATE As Int32 = &H40


    ''' <summary>
    ''' Overload taking the item structure by reference, used by Add; the IntPtr overload above
    ''' serves plain messages.
    ''' </summary>
    Public Declare Function SendMessage Lib "user32.dll" Alias "SendMessage" (ByVal hWnd As System.IntPtr, ByVal msg As Integer, ByVal wParam As Integer, ByRef lParam As LV_ITEM) As Boolean

    ''' <summary>
    ''' Field order must match the native list-view item layout. With CharSet.Auto, pszText is
    ''' marshalled as Unicode on Unicode systems, matching the wide-message choice in Add.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Charset:=CharSet.Auto)> _
    Public Structure LV_ITEM
        Public mask As UInteger
        Public iItem As Integer
        Public iSubItem As Integer
        Public state As UInteger
        Public stateMask As UInteger
        <MarshalAs(UnmanagedType.LPTStr)> Public pszText As String
        Public cchTextMax As Integer
        Public iImage As Integer
        Public lParam As IntPtr
    End Structure

    Public Declare Function ShowScrollBar Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal wBar As Integer, ByVal bShow As Boolean) As Boolean
    Private Const SB_HORZ As UInteger = &H0
    Private Const SB_VERT As UInteger = &H1
    Private Const ESB_DISABLE_BOTH As UInteger = &H3
    Private Const ESB_ENABLE_BOTH As UInteger = &H0

    ''' <summary>
    ''' lviHandle may name any list view. The mask picks which fields apply: LVIF_TEXT Or LVIF_IMAGE
    ''' = 3 sets both text and image, and wParam is unused (0).
    ''' </summary>
    Public Sub Add(ByVal lviHandle As IntPtr, ByVal lviItemIndex As Integer, ByVal subItemIndex As Integer, ByVal txt As String, ByVal mask As UInteger, ByVal imgIndex As Integer)

        Dim lvi As New LV_ITEM
        lvi.iItem = lviItemIndex
        lvi.iSubItem = subItemIndex
        lvi.pszText = txt
        lvi.mask = mask
        lvi.iImage = imgIndex
        ' A 2-byte system character size selects the wide message, so the text is read in the same
        ' encoding it was marshalled in.
        SendMessage(lviHandle, If(Marshal.SystemDefaultCharSize = 2, LVM_SETITEMW, LVM_SETITEM), 0, lvi)
    End Sub

    Public Sub SetButtonColors()
        Me.ForeColor = If(Me.Enabled, CV247Utility.Instance.GetGUIForeColorEnabled(), CV247Utility.Instance.GetGUIForeColorDisabled())
        ' A disabled view gets the shared disabled colors instead of white.
        Me.BackColor = If(Me.Enabled, Color.White, CV247Utility.Instance.GetDVRBackColorRGB242())
    End Sub

    ''' <summary>
    ''' SB_VERT limits the call to the vertical bar; the Win32 result is returned unchanged.
    ''' </summary>
    Public Function ShowViticalScrollBar(ByVal bShow As Boolean) As Boolean
        'MSDN  http://support.microsoft.com/kb/111463
        Return ShowScrollBar(Me.Handle, SB_VERT, bShow)
    End Function
End Class
