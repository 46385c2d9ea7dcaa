''' <summary>
''' Collects shared names for the manager: log, config and service file names, registry value names
''' read by UiCss, and spreadsheet naming values.
''' </summary>
Public Class ManagerConstants
    Public Const MANAGER_NAMESPACE As String = "ElvaRia.Upload.Manager"
    Public Const SERVICE_LOG_FILE As String = "ElvaRiaHomeServiceLog.txt"
    Public Const SERVICE_GENERAL_LOG_FILE As String = "ElvaRiaHomeGeneralLog.txt"
    Public Const SERVICE_CONVERSION_LOG_FILE As String = "ElvaRiaHomeConversionLog.txt"
    Public Const SERVICE_FILE_NAME As String = "ElvaRiaOnlineUploadService.exe"
    Public Const MANAGER_LOG_FILE As String = "ElvaRiaHomeManagerLog.txt"
    Public Const MANAGER_CONFIG_FILE As String = "ElvaRiaHomeSyncConfig.xml"

    ''' <summary>
    ''' These are registry value names that UiCss.GetRegIntValue looks up under the ElvaRia Home
    ''' key.
    ''' </summary>
    Friend Const HOME_REG_ENABLE_CHANGE_USER_LOGIN As String = "EnableChangeUserLogin"
    Friend Const HOME_REG_ENABLE_AUTO_LOGIN As String = "EnableAutoLogin"

    Public Const HOME_LINK_EXCEL_FILE_PREFIX As String = "ElvaRiaOnlineUrl_"
    Public Const EXCEL_FILE_EXTENSION As String = ".xls"
    Public Const EXCEL_FIRST_ROW_BLANK_VALUE As String = "{D9FA80ED-ADAC-43d1-BEE6-3D6632B13A6C}"

    ''' <summary>
    ''' Worked value: 15 × 60 × 1000 = 900,000.
    ''' </summary>
    Public Const HOME_WEB_SERVICE_TIMEOUT As Integer = 15 * 60 * 1000 ' 15 mins in milliseconds...

    ''' <summary>
    ''' This holds a setting key name, not a rate value.
    ''' </summary>
    Public Const LIBRARY_DATA_REFRESH_RATE As String = "LibraryDataRefreshRate"

End Class
