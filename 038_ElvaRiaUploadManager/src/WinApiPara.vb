''' <summary>
''' Win32 message and style values used by WndProc overrides; they must match the Windows
''' definitions.
''' </summary>
Friend Class WinApiPara
    'This is the message that we are trying to hide.
    Public Const WndProc_TCM_ADJUSTRECT As Integer = &H1328
    Public Const WndProc_WM_LBUTTONDBLCLK As Integer = &H203
    Public Const WndProc_WM_NCLBUTTONDBLCLK As Integer = &HA3

    Public Const PARA_WS_EX_TRANSPARENT As Integer = &H20
End Class
