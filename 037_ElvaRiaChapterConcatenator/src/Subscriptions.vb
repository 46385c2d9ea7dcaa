' Reads license details and launches license renewal. In local mode the license key and name come
' from values under the ElvaRia Library key in HKLM; otherwise both come from one SyncSocket
' StartConnection21 reply, split on "|" into key and then name. Renew runs the activation wizard
' found beside the executable and waits for it to finish. When registry data is missing, the
' local-mode getters show an error, call Application.Exit and return Nothing.
Imports Microsoft.Win32

Public Class Subscriptions

    Private Const LICENSE_ACTIVATION_EXECUTABLE_FILE_NAME As String = "ElvaRia.Library.InitializeWizard.exe"

    Private localManager As Boolean = True
    Private applicationDataPath As String
    Private databasePath As String

    Private useProxyServer As Boolean
    Private proxyAddress As String
    Private proxyPort As String
    Private proxyUserName As String
    Private proxyPassword As String

    Private invalidVideosCount As Integer

    Public Sub New(ByVal islocalManager As Boolean, ByVal databasePath As String, ByVal invalidVideosCount As Integer)
        Me.localManager = islocalManager

        Me.databasePath = databasePath
        Me.invalidVideosCount = invalidVideosCount

    End Sub

    Public Function Renew() As Boolean
        Dim invalidLicenseActivationPath As String = Nothing
        Dim invalidLicenseActivationPathErrorMessageApplicationName As String = Nothing

        ' Both branches pick the same name, so the mode does not change the dialogs.
        If Me.localManager Then
            invalidLicenseActivationPathErrorMessageApplicationName = "ElvaRia Publisher"

        Else
            invalidLicenseActivationPathErrorMessageApplicationName = "ElvaRia Publisher"

        End If

        invalidLicenseActivationPath = System.IO.Path.Combine( _
            System.IO.Path.GetDirectoryName(Application.ExecutablePath), _
            LICENSE_ACTIVATION_EXECUTABLE_FILE_NAME _
        )

        If String.IsNullOrEmpty(invalidLicenseActivationPath) Then
            MessageBox.Show( _
                String.Format("{0} Server was not able to start license activation process.{1}{1}License activation program is missing.", invalidLicenseActivationPathErrorMessageApplicationName, vbCrLf), _
                invalidLicenseActivationPathErrorMessageApplicationName, _
                MessageBoxButtons.OK, _
                MessageBoxIcon.Error)

        ElseIf Not System.IO.File.Exists(invalidLicenseActivationPath) Then
            MessageBox.Show( _
                String.Format("{0} Server was not able to start license activation process.{1}{1}License activation program is missing.{1}{1}File: {2}", invalidLicenseActivationPathErrorMessageApplicationName, vbCrLf, invalidLicenseActivationPath), _
                invalidLicenseActivationPathErrorMessageApplicationName, _
                MessageBoxButtons.OK, _
                MessageBoxIcon.Error)

        Else

            ' Start the license activation process.
            Dim renewLicenseInstance As Process = System.Diagnostics.Process.Start( _
                New ProcessStartInfo() With {.FileName = invalidLicenseActivationPath, .Arguments = "/w:activate"})

            ' Blocks the calling thread until the wizard closes; exit code 0 counts as a
            ' successful renewal and any other code gives False.
            renewLicenseInstance.WaitForExit()
            Return renewLicenseInstance.ExitCode = 0

        End If

        ' Reached only after one of the error dialogs above.
        Return False

    End Function

    ''' <summary>
    ''' Computes the key's first 20 digits, read as one number, mod moddedby by reducing each
    ''' 10-digit half first. For example, with key "0000000001" then "0000000003" and moddedby 7:
    ''' 10^10 mod 7 = 4 and 3 mod 7 = 3, so (4 + 3) mod 7 = 0. The key needs at least 20 numeric
    ''' characters, or Substring or the conversions throw.
    ''' </summary>
    Private Function GetRemainder(ByVal licenseKey As String, ByVal moddedby As Long) As Long
        Dim Jan1stValue As Double = CDbl(licenseKey.Substring(0, 10)) * (10 ^ 10)
        Dim todayValue As Long = CLng(licenseKey.Substring(10, 10))

        Return CLng(((Jan1stValue Mod moddedby) + (todayValue Mod moddedby)) Mod moddedby)

    End Function

    Public Function GetLicenseKey() As String
        Dim licenseKey As String

        If localManager = True Then
            Dim rkey As RegistryKey

            Try
                ' OpenSubKey returns Nothing for an absent key instead of throwing; GetValue then
                ' throws, the exception is caught, and the empty-key message below appears.
                rkey = Registry.LocalMachine.OpenSubKey("Software\\ElvaRia\\ElvaRia Library")

            Catch ex As Exception
                MsgBox("ElvaRia Publisher was unable to find the ElvaRia configuration information within the Windows system registry.", MsgBoxStyle.Critical, "ElvaRia Publisher")
                Application.Exit()
                Return Nothing

            End Try

            Try
                ' A missing value converts to Nothing, and Nothing = "" is True in VB, so absent
                ' and empty values both reach the error below.
                licenseKey = CStr(rkey.GetValue("License Key"))

            Catch ex As Exception
                licenseKey = ""

            End Try

            If licenseKey = "" Then

                MsgBox("The installer was unable locate your ElvaRia licence key." & vbCrLf & vbCrLf & "Please ensure that a valid licence key has been entered into ElvaRia.", MsgBoxStyle.Critical, "ElvaRia Publisher")
                ' Application.Exit returns to its caller, so Nothing is still handed back to
                ' whoever called this method.
                Application.Exit()
                Return Nothing

            End If

        Else

            Try
                Dim sSockObj As New SyncSocket
                ' The first "|" field is the key; any connection or parsing failure returns
                ' Nothing without a message, unlike the local branch.
                licenseKey = sSockObj.StartConnection21.Split("|"c)(0)

            Catch ex As Exception
                Return Nothing

            End Try

        End If

        Return licenseKey

    End Function

    Public Function GetLicenseName() As String
        Dim licenseName As String = ""
        Dim rkey As RegistryKey

        If localManager = True Then

            Try
                rkey = Registry.LocalMachine.OpenSubKey("Software\\ElvaRia\\ElvaRia Library")

            Catch ex As Exception
                MsgBox("ElvaRia Publisher was unable to find the ElvaRia configuration information within the Windows system registry.", MsgBoxStyle.Critical, "ElvaRia Publisher")
                Application.Exit()
                Return Nothing

            End Try

            Try
                licenseName = CStr(rkey.GetValue("School Name"))
            Catch ex As Exception
                licenseName = ""
            End Try

            If licenseName = "" Then
                MsgBox("The installer was unable to locate your ElvaRia licence name." & vbCrLf & vbCrLf & "Please ensure that a valid ElvaRia licence key has been entered into ElvaRia.", MsgBoxStyle.Critical, "ElvaRia Publisher")
                Application.Exit()
                Return Nothing
            End If

        Else

            Dim sSockObj As New SyncSocket
            ' There is no Try here, so a connection failure or a reply without a second field
            ' propagates to the caller.
            licenseName = sSockObj.StartConnection21.Split("|"c)(1)

        End If

        Return licenseName

    End Function

End Class
