' Turns an integer WinHTTP error code into a line of English text. The public Const fields give
' each code a name, and GetErrorMessage compares the code it receives against those same constants
' in one Select Case, so a constant and its text are tied together only through the constant's
' name. The class holds no state and every member is Const or Shared, so nothing needs to be
' created or called first. A caller passes the Integer it already has and gets back a string to
' log or display.
Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' WinHTTP error codes and readable texts for them. The values are Const, so they are copied into
''' calling assemblies, and a change needs those assemblies rebuilt.
''' </summary>
Public Class WinHttpErrors
    ''' <summary>
    ''' The constants are listed by name, not by number, which hides gaps in the numbering. For
    ''' example, 12003 and 12008 fall inside the listed range but have no constant, so
    ''' GetErrorMessage returns "(unknown error)" for them.
    ''' </summary>
    Public Const ERROR_WINHTTP_AUTO_PROXY_SERVICE_ERROR As Integer = 12178
    Public Const ERROR_WINHTTP_AUTODETECTION_FAILED As Integer = 12180
    Public Const ERROR_WINHTTP_BAD_AUTO_PROXY_SCRIPT As Integer = 12166

    ''' <summary>
    ''' These four codes sit next to each other at 12100 to 12103, but their numeric order (before
    ''' Open, before Send, after Send, after Open) differs from the alphabetical order used here. A
    ''' check that assumes the names follow the numbers would therefore get them wrong.
    ''' </summary>
    Public Const ERROR_WINHTTP_CANNOT_CALL_AFTER_OPEN As Integer = 12103
    Public Const ERROR_WINHTTP_CANNOT_CALL_AFTER_SEND As Integer = 12102
    Public Const ERROR_WINHTTP_CANNOT_CALL_BEFORE_OPEN As Integer = 12100
    Public Const ERROR_WINHTTP_CANNOT_CALL_BEFORE_SEND As Integer = 12101
    ''' <summary>
    ''' CANNOT_CONNECT (12029) and CONNECTION_ERROR (12030) are neighbouring values that keep
    ''' separate Case branches with different texts. Merging them would lose the difference between
    ''' a failed connect and a connection that broke later.
    ''' </summary>
    Public Const ERROR_WINHTTP_CANNOT_CONNECT As Integer = 12029
    Public Const ERROR_WINHTTP_CHUNKED_ENCODING_HEADER_SIZE_OVERFLOW As Integer = 12183
    Public Const ERROR_WINHTTP_CLIENT_AUTH_CERT_NEEDED As Integer = 12044
    Public Const ERROR_WINHTTP_CONNECTION_ERROR As Integer = 12030
    Public Const ERROR_WINHTTP_HEADER_COUNT_EXCEEDED As Integer = 12181
    Public Const ERROR_WINHTTP_HEADER_NOT_FOUND As Integer = 12150
    Public Const ERROR_WINHTTP_HEADER_SIZE_OVERFLOW As Integer = 12182
    ''' <summary>
    ''' HANDLE_STATE is 12019 and HANDLE_TYPE is 12018, so the listed order is the reverse of the
    ''' numeric order.
    ''' </summary>
    Public Const ERROR_WINHTTP_INCORRECT_HANDLE_STATE As Integer = 12019
    Public Const ERROR_WINHTTP_INCORRECT_HANDLE_TYPE As Integer = 12018
    Public Const ERROR_WINHTTP_INTERNAL_ERROR As Integer = 12004
    Public Const ERROR_WINHTTP_INVALID_OPTION As Integer = 12009
    Public Const ERROR_WINHTTP_INVALID_SERVER_RESPONSE As Integer = 12152
    Public Const ERROR_WINHTTP_INVALID_URL As Integer = 12005
    Public Const ERROR_WINHTTP_LOGIN_FAILURE As Integer = 12015
    Public Const ERROR_WINHTTP_NAME_NOT_RESOLVED As Integer = 12007

    Public Const ERROR_WINHTTP_OPERATION_CANCELLED As Integer = 12017
    Public Const ERROR_WINHTTP_OPTION_NOT_SETTABLE As Integer = 12011
    Public Const ERROR_WINHTTP_REDIRECT_FAILED As Integer = 12156
    Public Const ERROR_WINHTTP_RESEND_REQUEST As Integer = 12032
    Public Const ERROR_WINHTTP_RESPONSE_DRAIN_OVERFLOW As Integer = 12184
    Public Const ERROR_WINHTTP_SCRIPT_EXECUTION_ERROR As Integer = 12177
    ''' <summary>
    ''' The SECURE_* codes are scattered between 12037 and 12179, with other codes in the gaps
    ''' between them. A range test would catch unrelated codes, so each one has to be matched by its
    ''' own constant.
    ''' </summary>
    Public Const ERROR_WINHTTP_SECURE_CERT_CN_INVALID As Integer = 12038
    Public Const ERROR_WINHTTP_SECURE_CERT_DATE_INVALID As Integer = 12037
    Public Const ERROR_WINHTTP_SECURE_CERT_REV_FAILED As Integer = 12057
    Public Const ERROR_WINHTTP_SECURE_CERT_REVOKED As Integer = 12170
    Public Const ERROR_WINHTTP_SECURE_CERT_WRONG_USAGE As Integer = 12179
    Public Const ERROR_WINHTTP_SECURE_CHANNEL_ERROR As Integer = 12157
    Public Const ERROR_WINHTTP_SECURE_FAILURE As Integer = 12175
    Public Const ERROR_WINHTTP_SECURE_INVALID_CA As Integer = 12045
    Public Const ERROR_WINHTTP_SECURE_INVALID_CERT As Integer = 12169
    Public Const ERROR_WINHTTP_SHUTDOWN As Integer = 12012
    ''' <summary>
    ''' TIMEOUT, at 12002, is the smallest value defined here, and the largest is
    ''' RESPONSE_DRAIN_OVERFLOW at 12184. Values outside 12002 to 12184 can only reach Case Else.
    ''' </summary>
    Public Const ERROR_WINHTTP_TIMEOUT As Integer = 12002
    Public Const ERROR_WINHTTP_UNABLE_TO_DOWNLOAD_SCRIPT As Integer = 12167
    Public Const ERROR_WINHTTP_UNHANDLED_SCRIPT_TYPE As Integer = 12176
    Public Const ERROR_WINHTTP_UNRECOGNIZED_SCHEME As Integer = 12006

    ''' <summary>
    ''' Never returns Nothing: any code not listed, including 0 or a negative value, yields
    ''' "(unknown error)". For example, 12002 gives "The request has timed out." Most texts begin in
    ''' lower case while the last several begin with a capital, so the casing varies if a caller
    ''' splices the text into a sentence.
    ''' </summary>
    Public Shared Function GetErrorMessage(errorCode As Integer) As String
        ' This starting Nothing never leaves the function, because every branch below assigns
        ' result, including Case Else.
        Dim result As String = Nothing

        ' Each constant is distinct, so the order of the cases does not affect the result.
        Select Case errorCode
            ' Each of the 42 constants has exactly one Case, which is an equality test on the
            ' Integer. A new constant gets no text of its own until a matching Case is added, and
            ' until then it falls through to "(unknown error)".
            Case WinHttpErrors.ERROR_WINHTTP_AUTO_PROXY_SERVICE_ERROR
                result = "proxy for the specified URL cannot be located."

            Case WinHttpErrors.ERROR_WINHTTP_AUTODETECTION_FAILED
                result = "unable to discover the URL of the Proxy Auto-Configuration (PAC) file."

            Case WinHttpErrors.ERROR_WINHTTP_BAD_AUTO_PROXY_SCRIPT
                result = "an error occurred while executing the script code in the Proxy Auto-Configuration (PAC) file."

            Case WinHttpErrors.ERROR_WINHTTP_CANNOT_CALL_AFTER_OPEN
                result = "a specified option cannot be requested after the Open method has been called."

            Case WinHttpErrors.ERROR_WINHTTP_CANNOT_CALL_AFTER_SEND
                result = "a requested operation cannot be performed after calling the Send method."

            Case WinHttpErrors.ERROR_WINHTTP_CANNOT_CALL_BEFORE_OPEN
                result = "a requested operation cannot be performed before calling the Open method."

            Case WinHttpErrors.ERROR_WINHTTP_CANNOT_CALL_BEFORE_SEND
                result = "a requested operation cannot be performed before calling the Send method."

            Case WinHttpErrors.ERROR_WINHTTP_CANNOT_CONNECT
                result = "connection to the server failed."

            Case WinHttpErrors.ERROR_WINHTTP_CHUNKED_ENCODING_HEADER_SIZE_OVERFLOW
                result = "an overflow condition is encountered in the course of parsing chunked encoding."

            Case WinHttpErrors.ERROR_WINHTTP_CLIENT_AUTH_CERT_NEEDED
                result = "the server requests client authentication."

            Case WinHttpErrors.ERROR_WINHTTP_CONNECTION_ERROR
                ' This branch holds the longest non-security text. Its second sentence is an
                ' example taken from the message itself and is not checked by this code.
                result = "connection with the server has been reset or terminated, or an incompatible SSL protocol was encountered. For example, WinHTTP version 5.1 does not support SSL2 unless the client specifically enables it."

            ' The three header codes 12181, 12150 and 12182 are not consecutive. The two overflow
            ' codes (12181 and 12182) describe limits on header count and size, while 12150 means
            ' a lookup for a single header failed.
            Case WinHttpErrors.ERROR_WINHTTP_HEADER_COUNT_EXCEEDED
                result = "a larger number of headers were present in a response than WinHTTP could receive."

            Case WinHttpErrors.ERROR_WINHTTP_HEADER_NOT_FOUND
                result = "requested header cannot be located."

            Case WinHttpErrors.ERROR_WINHTTP_HEADER_SIZE_OVERFLOW
                result = "the size of headers received exceeds the limit for the request handle."

            Case WinHttpErrors.ERROR_WINHTTP_INCORRECT_HANDLE_STATE
                result = "requested operation cannot be carried out because the handle supplied is not in the correct state."

            Case WinHttpErrors.ERROR_WINHTTP_INCORRECT_HANDLE_TYPE
                result = "type of handle supplied is incorrect for this operation."

            Case WinHttpErrors.ERROR_WINHTTP_INTERNAL_ERROR
                result = "an internal error has occurred."

            ' The option names in this text are only words in the message. The function does not
            ' call them and does not check which option was involved.
            Case WinHttpErrors.ERROR_WINHTTP_INVALID_OPTION
                result = "a request to WinHttpQueryOption or WinHttpSetOption specified an invalid option value."

            Case WinHttpErrors.ERROR_WINHTTP_INVALID_SERVER_RESPONSE
                result = "server response cannot be parsed."

            Case WinHttpErrors.ERROR_WINHTTP_INVALID_URL
                result = "URL is not valid."

            Case WinHttpErrors.ERROR_WINHTTP_LOGIN_FAILURE
                ' This text comes from the WinHTTP handle model; the managed code shown here
                ' creates no WinHTTP handles.
                result = "login attempt failed. When this error is encountered, the request handle should be closed with WinHttpCloseHandle. A new request handle must be created before retrying the function that originally produced this error."

            Case WinHttpErrors.ERROR_WINHTTP_NAME_NOT_RESOLVED
                result = "server name cannot be resolved."

            Case WinHttpErrors.ERROR_WINHTTP_OPERATION_CANCELLED
                result = "operation was cancelled, usually because the handle on which the request was operating was closed before the operation completed."

            Case WinHttpErrors.ERROR_WINHTTP_OPTION_NOT_SETTABLE
                result = "requested option cannot be set, only queried."

            Case WinHttpErrors.ERROR_WINHTTP_REDIRECT_FAILED
                ' The "five attempts" figure is part of the message text only; no redirect limit
                ' is set in this code.
                result = "redirection failed because either the scheme changed or all attempts made to redirect failed (default is five attempts)."

            Case WinHttpErrors.ERROR_WINHTTP_RESEND_REQUEST
                ' The retry advice refers to WinHTTP request handles; the caller decides whether
                ' to act on it.
                result = "WinHTTP function failed. The desired function can be retried on the same request handle."

            Case WinHttpErrors.ERROR_WINHTTP_RESPONSE_DRAIN_OVERFLOW
                result = "an incoming response exceeds an internal WinHTTP size limit."

            Case WinHttpErrors.ERROR_WINHTTP_SCRIPT_EXECUTION_ERROR
                result = "an error was encountered while executing a script."

            Case WinHttpErrors.ERROR_WINHTTP_SECURE_CERT_CN_INVALID
                ' The CERT_E_ and CRYPT_E_ names in these texts are given only as equivalents.
                ' They have no Case here, so passing one of those codes to this function yields
                ' "(unknown error)" instead of this text.
                result = "a certificate CN name does not match the passed value (equivalent to a CERT_E_CN_NO_MATCH error)."

            Case WinHttpErrors.ERROR_WINHTTP_SECURE_CERT_DATE_INVALID
                ' This single code covers two distinct conditions, an expired certificate and
                ' wrongly nested validity periods. The text does not say which one occurred.
                result = "a required certificate is not within its validity period when verifying against the current system clock or the timestamp in the signed file, or that the validity periods of the certification chain do not nest correctly (equivalent to a CERT_E_EXPIRED or a CERT_E_VALIDITYPERIODNESTING error)."

            Case WinHttpErrors.ERROR_WINHTTP_SECURE_CERT_REV_FAILED
                result = "revocation cannot be checked because the revocation server was offline (equivalent to CRYPT_E_REVOCATION_OFFLINE)."

            Case WinHttpErrors.ERROR_WINHTTP_SECURE_CERT_REVOKED
                result = "a certificate has been revoked (equivalent to CRYPT_E_REVOKED)."

            Case WinHttpErrors.ERROR_WINHTTP_SECURE_CERT_WRONG_USAGE
                result = "a certificate is not valid for the requested usage (equivalent to CERT_E_WRONG_USAGE)."

            Case WinHttpErrors.ERROR_WINHTTP_SECURE_CHANNEL_ERROR
                ' Doubled quotes are Visual Basic's escape for a literal quote inside the string.
                result = "an error occurred having to do with a secure channel (equivalent to error codes that begin with ""SEC_E_"" and ""SEC_I_"" listed in the ""winerror.h"" header file)."

            Case WinHttpErrors.ERROR_WINHTTP_SECURE_FAILURE
                ' The callback and notification names are text only. This class registers no
                ' status callback, so any further detail has to be collected by the caller.
                result = "one or more errors were found in the Secure Sockets Layer (SSL) certificate sent by the server. To determine what type of error was encountered, check for a WINHTTP_CALLBACK_STATUS_SECURE_FAILURE notification in a status callback function. For more information, see WINHTTP_STATUS_CALLBACK."

            Case WinHttpErrors.ERROR_WINHTTP_SECURE_INVALID_CA
                result = "a certificate chain was processed, but terminated in a root certificate that is not trusted by the trust provider (equivalent to CERT_E_UNTRUSTEDROOT)."

            Case WinHttpErrors.ERROR_WINHTTP_SECURE_INVALID_CERT
                ' This is the first text in the Select Case to start with a capital letter, and
                ' every later branch in the Select Case does the same.
                result = "Indicates that a certificate is invalid (equivalent to errors such as CERT_E_ROLE, CERT_E_PATHLENCONST, CERT_E_CRITICAL, CERT_E_PURPOSE, CERT_E_ISSUERCHAINING, CERT_E_MALFORMED and CERT_E_CHAINING)."

            Case WinHttpErrors.ERROR_WINHTTP_SHUTDOWN
                ' The texts from here to the end are complete sentences with their own capital
                ' letter, so they read correctly when shown on their own.
                result = "The WinHTTP function support is being shut down or unloaded."

            Case WinHttpErrors.ERROR_WINHTTP_TIMEOUT
                result = "The request has timed out."

            Case WinHttpErrors.ERROR_WINHTTP_UNABLE_TO_DOWNLOAD_SCRIPT
                ' The 404 mentioned here is part of the message. This code does not inspect any
                ' HTTP status.
                result = "The PAC file cannot be downloaded. For example, the server referenced by the PAC URL may not have been reachable, or the server returned a 404 NOT FOUND response."

            Case WinHttpErrors.ERROR_WINHTTP_UNHANDLED_SCRIPT_TYPE
                result = "The script type is not supported."

            Case WinHttpErrors.ERROR_WINHTTP_UNRECOGNIZED_SCHEME
                ' The doubled quotes yield the literal text "http:" and "https:" in the message.
                result = "The URL specified a scheme other than ""http:"" or ""https:"""

            ' Any unmatched value ends up here. For example, 12003 or 12185 both produce "(unknown
            ' error)", and so does an HRESULT such as one of the CERT_E_ codes named above.
            Case Else
                result = "(unknown error)"
        End Select

        ' The function has a single exit, so anything added, such as a prefix with the numeric
        ' code, needs to be applied only once here.
        Return result
    End Function
End Class
