Imports System.Windows.Forms

''' <summary>
''' A balloon tip shown on demand over a window given by its handle: the caller sets Style, Icon,
''' Title and TipText, creates the tip for the window, shows it at a point in the window's client
''' coordinates and destroys it when the pointer leaves.
''' </summary>
Public Class CBalloonToolTip

    Public Enum ttStyleEnum
        TTStandard = 0
        TTBalloon = 1
    End Enum

    ''' <summary>The values of the tip icons: none, information, warning, error.</summary>
    Public Enum ttIconType
        TTNoIcon = 0
        TTIconInfo = 1
        TTIconWarning = 2
        TTIconError = 3
    End Enum

    Private m_Tip As ToolTip
    Private m_Owner As Control

    Public Property Style As ttStyleEnum = ttStyleEnum.TTStandard
    Public Property Icon As ttIconType = ttIconType.TTNoIcon
    Public Property Title As String = ""
    Public Property TipText As String = ""
    ''' <summary>True: the tip shows only when Show is called, not when the pointer rests on the window.</summary>
    Public Property PopupOnDemand As Boolean

    ''' <summary>Creates the tip for the window with this handle; a tip made before is destroyed first.</summary>
    Public Sub CreateToolTip(ByVal hwnd As Integer)
        Destroy()
        m_Owner = Control.FromHandle(New IntPtr(hwnd))
        If m_Owner Is Nothing Then Return
        m_Tip = New ToolTip()
        m_Tip.IsBalloon = (Style = ttStyleEnum.TTBalloon)
        m_Tip.ToolTipIcon = CType(Icon, ToolTipIcon)
        m_Tip.ToolTipTitle = Title
        If Not PopupOnDemand Then m_Tip.SetToolTip(m_Owner, TipText)
    End Sub

    ''' <summary>Shows the tip at x, y of the window's client area.</summary>
    Public Sub Show(ByVal x As Integer, ByVal y As Integer, ByVal hwnd As Integer)
        If m_Tip Is Nothing OrElse m_Owner Is Nothing OrElse m_Owner.Handle.ToInt32() <> hwnd Then CreateToolTip(hwnd)
        If m_Tip IsNot Nothing Then m_Tip.Show(TipText, m_Owner, x, y)
    End Sub

    ''' <summary>Hides and releases the tip; nothing happens when there is none.</summary>
    Public Sub Destroy()
        If m_Tip Is Nothing Then Return
        If m_Owner IsNot Nothing AndAlso Not m_Owner.IsDisposed Then m_Tip.Hide(m_Owner)
        m_Tip.Dispose()
        m_Tip = Nothing
        m_Owner = Nothing
    End Sub

End Class
