' Declares the WinHTTP calls used to resolve a proxy from a PAC script. WinHttpOpen gives a
' session handle, WinHttpGetProxyForUrl fills a WINHTTP_PROXY_INFO from a
' WINHTTP_AUTOPROXY_OPTIONS for one target URL, and WinHttpCloseHandle releases the session.
' Declare Unicode marshals String arguments as UTF-16, and VB Declare records the last Win32 error
' so callers can read it after a failure.
Imports System.Runtime.InteropServices

Friend Class Win32Api

#Region "API Calls"

    Friend Declare Unicode Function WinHttpOpen Lib "winhttp.dll" (ByVal pwszUserAgent As String, ByVal dwAccessType As Integer, ByVal pwszProxyName As IntPtr, ByVal pwszProxyBypass As IntPtr, ByVal dwFlags As Integer) As IntPtr

    Friend Declare Unicode Function WinHttpCloseHandle Lib "winhttp.dll" (ByVal handle As IntPtr) As Boolean

    Friend Declare Unicode Function WinHttpGetProxyForUrl Lib "winhttp.dll" (ByVal hSession As IntPtr, ByVal lpszUrl As String, ByRef pAutoProxyOptions As WINHTTP_AUTOPROXY_OPTIONS, ByRef pProxyInfo As WINHTTP_PROXY_INFO) As Boolean


#End Region

#Region "Enumerations"

    Friend Enum WinHttpFlags As Integer
        WINHTTP_ACCESS_TYPE_NAMED_PROXY = 3
        WINHTTP_ACCESS_TYPE_NO_PROXY = 1
        WINHTTP_ACCESS_TYPE_DEFAULT_PROXY = 0
    End Enum

    ''' <summary>
    ''' Flags values can be combined with Or.
    ''' </summary>
    <Flags()> _
    Friend Enum AutodetectFlags As Integer
        WINHTTP_AUTOPROXY_AUTO_DETECT = 1
        WINHTTP_AUTOPROXY_CONFIG_URL = 2
        WINHTTP_AUTOPROXY_HOST_KEEPCASE = 4
        WINHTTP_AUTOPROXY_HOST_LOWERCASE = 8
        WINHTTP_AUTOPROXY_RUN_INPROCESS = 65536
        WINHTTP_AUTOPROXY_RUN_OUTPROCESS_ONLY = 131072
    End Enum

    Friend Enum WinHttpAutoProxyFlags As Integer
        WINHTTP_AUTO_DETECT_TYPE_DHCP = 1
        WINHTTP_AUTO_DETECT_TYPE_DNS_A = 2
    End Enum

    ''' <summary>
    ''' Integer copies of enum members, for code that needs a plain Integer rather than the enum
    ''' type.
    ''' </summary>
    Friend Const WINHTTP_AUTOPROXY_CONFIG_URL As Integer = AutodetectFlags.WINHTTP_AUTOPROXY_CONFIG_URL
    Friend Const WINHTTP_AUTO_DETECT_TYPE_DHCP As Integer = WinHttpAutoProxyFlags.WINHTTP_AUTO_DETECT_TYPE_DHCP
    Friend Const WINHTTP_AUTO_DETECT_TYPE_DNS_A As Integer = WinHttpAutoProxyFlags.WINHTTP_AUTO_DETECT_TYPE_DNS_A

#End Region

#Region "Structures"

    ''' <summary>
    ''' Sequential layout marshals the fields in declaration order, so the order and types here must
    ''' match the native struct or the call reads the wrong fields.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure WINHTTP_AUTOPROXY_OPTIONS
        Public dwFlags As Integer
        Public dwAutoDetectFlags As Integer
        <MarshalAs(UnmanagedType.LPWStr)> _
            Public lpszAutoConfigUrl As String
        Public lpvReserved As IntPtr
        Public dwReserved As Integer
        ''' <summary>
        ''' A VB Boolean field marshals as a 4-byte Win32 BOOL by default, which matches the native
        ''' field.
        ''' </summary>
        Public fAutoLogonIfChallenged As Boolean
    End Structure

    ''' <summary>
    ''' lpszProxy comes back as a managed String, while the bypass list is left as a raw pointer and
    ''' is not read.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure WINHTTP_PROXY_INFO
        Public dwAccessType As Integer
        <MarshalAs(UnmanagedType.LPWStr)> _
            Public lpszProxy As String
        Public lpszProxyBypass As IntPtr
    End Structure

#End Region

#Region "Error Codes"

    ''' <summary>
    ''' These are the values Marshal.GetLastWin32Error returns after a failed WinHTTP call, and
    ''' WinHttpErrors keys its table on them.
    ''' </summary>
    Public Const ERROR_WINHTTP_OPERATION_CANCELLED As Integer = 12017
    Public Const ERROR_WINHTTP_INTERNAL_ERROR As Integer = 12004
    Public Const ERROR_WINHTTP_UNRECOGNIZED_SCHEME As Integer = 12006
    Public Const ERROR_WINHTTP_AUTODETECTION_FAILED As Integer = 12180
    Public Const ERROR_WINHTTP_BAD_AUTO_PROXY_SCRIPT As Integer = 12166
    Public Const ERROR_WINHTTP_AUTO_PROXY_SERVICE_ERROR As Integer = 12178

#End Region

End Class
