''' <summary>
''' Provides WinHTTP error descriptions
''' </summary>
Friend Class WinHttpErrors
    ''' <summary>
    ''' Holds the error code to text table. The shared constructor fills it once before first use,
    ''' and afterwards it is only read.
    ''' </summary>
    Private Shared sm_win32ErrorDescriptions As Hashtable

    Shared Sub New()

        ' A list of WinHTTP error codes with their respective descriptions.
        sm_win32ErrorDescriptions = New Hashtable

        ' Keys are boxed Integer values, so a lookup must also pass an Integer. A Long with the
        ' same value would not match under Hashtable equality.
        sm_win32ErrorDescriptions.Add(CInt(Win32Api.ERROR_WINHTTP_INTERNAL_ERROR), "An internal error has occurred.")
        sm_win32ErrorDescriptions.Add(CInt(Win32Api.ERROR_WINHTTP_OPERATION_CANCELLED), "The operation was canceled, usually because the handle on which the request was operating was closed before the operation completed.")
        sm_win32ErrorDescriptions.Add(CInt(Win32Api.ERROR_WINHTTP_UNRECOGNIZED_SCHEME), "The URL specified a scheme other than ""http:"" or ""https:"".")
        sm_win32ErrorDescriptions.Add(CInt(Win32Api.ERROR_WINHTTP_AUTODETECTION_FAILED), "An error occurred while attempting to automatically detect Internet settings.")
        sm_win32ErrorDescriptions.Add(CInt(Win32Api.ERROR_WINHTTP_BAD_AUTO_PROXY_SCRIPT), "An error occurred executing the script code in the Proxy Auto-Configuration (PAC) file.")
        sm_win32ErrorDescriptions.Add(CInt(Win32Api.ERROR_WINHTTP_AUTO_PROXY_SERVICE_ERROR), "A proxy for the specified URL cannot be located.")

    End Sub


    ''' <summary>
    ''' For a code with no entry, the indexer gives Nothing and CStr passes it through, so callers
    ''' get Nothing rather than an exception.
    ''' </summary>
    Public Shared Function GetErrorMessage(ByVal errorCode As Integer) As String
        Return CStr(sm_win32ErrorDescriptions(errorCode))
    End Function

End Class
