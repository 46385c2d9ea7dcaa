' Holds shared UI styling and two feature flags for the manager's forms. The static constructor
' reads the executing assembly's title into MainTitle. It also loads both flags from integer
' values under the HKLM ElvaRia Home registry key and treats any value above zero as enabled.
' Assembly attributes are read once and cached for later lookups. The registry helper creates the
' key when it has write access and may write default values back.
Imports Microsoft.Win32
Imports ElvaRia.Upload.Manager.ManagerConstants
Friend Class UiCss
    Public Shared EnableChangeUserLogin As Boolean = False
    Public Shared EnableAutoLogin As Boolean = False

    ''' <summary>
    ''' Stays Nothing when the assembly has no title attribute; forms copy it into their caption.
    ''' </summary>
    Public Shared MainTitle As String = Nothing
    ' Form background color.
    Public Shared MainFormBackColor As Color = Color.FromArgb(&HEC, &HEC, &HEC)
    ' For title text color.
    Public Shared TitleFontColor As Color = Color.FromArgb(&H36, &H36, &H36)
    ' For normal text color.
    Public Shared NormalTextFontColor As Color = Color.FromArgb(&H54, &H54, &H54)
    ' For text clicked or text got focus...
    Public Shared ActivatedTextFontColor As Color = Color.Orange
    ' For text which is inactivated / grayed out...
    Public Shared GrayoutTextFontColor As Color = Color.Gray
    ' Color for gray out button background color...
    Public Shared GrayOutBackColorLight As Color = Color.FromArgb(&HE6, &HE6, &HE6)
    ' For ordinary gray out panel background color
    Public Shared GrayOutBackColor As Color = Color.FromArgb(&HD2, &HD2, &HD2)
    ' For activated Controls...
    Public Shared ActivatedColor As Color = Color.Orange

    Private Shared assemblyAttributeArray() As Object

#Region "Shared Method"
    Shared Sub New()
        Dim assembly As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly
        Dim title As Reflection.AssemblyTitleAttribute = GetAssemblyAttribute(Of Reflection.AssemblyTitleAttribute)()
        If title IsNot Nothing Then
            UiCss.MainTitle = title.Title
        End If

        EnableChangeUserLogin = GetEnableChangeUserLoginValue()
        EnableAutoLogin = GetEnableAutoLoginValue()
    End Sub
    ''' <summary>
    ''' Returns the first cached attribute of type T. When none matches, the loop ends without a
    ''' Return, so the result is Nothing, the default for T.
    ''' </summary>
    Private Shared Function GetAssemblyAttribute(Of T)() As T
        If assemblyAttributeArray Is Nothing Then
            assemblyAttributeArray = System.Reflection.Assembly.GetExecutingAssembly().GetCustomAttributes(True)
        End If
        For Each attribute As Object In assemblyAttributeArray
            If TypeOf attribute Is T Then
                Return CType(attribute, T)
            End If
        Next
    End Function

    ''' <summary>
    ''' A stored 1 or more enables the feature; a missing, zero, negative or non-numeric value gives
    ''' False. Only this flag writes its default back.
    ''' </summary>
    Private Shared Function GetEnableChangeUserLoginValue() As Boolean
        Return GetRegIntValue(HOME_REG_ENABLE_CHANGE_USER_LOGIN, 0, True) > 0
    End Function

    Private Shared Function GetEnableAutoLoginValue() As Boolean
        Return GetRegIntValue(HOME_REG_ENABLE_AUTO_LOGIN, 0, False) > 0
    End Function

    Private Shared Function GetRegIntValue(ByVal keyName As String, ByVal defaultValue As Integer, ByVal setDefaultValueIfEmptyOrInvalid As Boolean) As Integer
        Dim value As Integer = defaultValue
        Dim regKey As Microsoft.Win32.RegistryKey
        Try
            ' CreateSubKey opens the key for writing and creates it if it is absent.
            regKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\ElvaRia\ElvaRia Home")
        Catch ex As UnauthorizedAccessException
            ' Without write access the key is opened read-only and no default is written back.
            regKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\ElvaRia\ElvaRia Home")
            setDefaultValueIfEmptyOrInvalid = False
        End Try
        ' If the key is absent and could not be created, the default is returned without touching
        ' the registry.
        If regKey Is Nothing Then Return value
        ' Using disposes whichever key was opened, whether writable or read-only.
        Using skey As Microsoft.Win32.RegistryKey = regKey
            Dim temp = skey.GetValue(keyName)
            If temp Is Nothing Then
                If setDefaultValueIfEmptyOrInvalid Then
                    skey.SetValue(keyName, defaultValue)
                End If
                Return value
            End If
            ' Example: a stored "abc" fails TryParse, which sets value to 0, so 0 is returned even
            ' if defaultValue were different. With write-back on, the bad entry is then replaced
            ' by the default.
            If Not Integer.TryParse(temp.ToString, value) Then
                If setDefaultValueIfEmptyOrInvalid Then
                    skey.DeleteValue(keyName)
                    skey.SetValue(keyName, defaultValue)
                End If
            End If
        End Using
        Return value
    End Function
#End Region

End Class
