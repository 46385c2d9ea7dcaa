Namespace Utility
''' <summary>
''' Every Const here is copied into each assembly that references it when that assembly is built. A
''' changed value reaches a caller only after the caller is rebuilt. The Shared arrays at the end
''' are read at run time instead. File, registry value, mutex and pipe names are shared between
''' separately built programs, so each one must stay identical in all of them.
''' </summary>
Public Class CV247Constants

    ''' <summary>
    ''' Files for SRT Indexing
    ''' </summary>
    Public Const FILE_EXTENSION_SRT As String = ".srt"
    Public Const FILE_EXTENSION_SUB As String = ".sub"
    Public Const FILE_EXTENSION_IDX As String = ".idx"
    Public Const FILE_EXTENSION_INX As String = ".inx"
    Public Const FILE_EXTENSION_XML As String = ".xml"
    Public Const FILE_EXTENSION_TMP As String = ".tmp"
    Public Const FILE_EXTENSION_MP4 As String = ".mp4"
    Public Const FILE_EXTENSION_DVR_EDIT As String = ".edit"
    Public Const FILE_EXTENSION_DVR_ADD As String = ".add"
    ''' <summary>
    ''' Also ends in ".xml", so a test on the last extension alone, such as Path.GetExtension, sees
    ''' it as FILE_EXTENSION_XML.
    ''' </summary>
    Public Const FILE_EXTENSION_DVR_CHAPTERIZATION As String = ".chapterization.xml"
    Public Const FILE_EXTENSION_LOG As String = ".log"
    Public Const FILE_EXTENSION_TXT As String = ".txt"
    ''' <summary>
    ''' A suffix added to a capture file name, not an extension. FILE_CAPTURE_FILE_SBE_DATA is used
    ''' the same way.
    ''' </summary>
    Public Const FAKE_CAPTURE_FILE_POSTFIX As String = "_fake"

    Public Const FILE_SEARCH_PATTERN_TXT As String = "*.txt"
    Public Const FILE_SEARCH_PATTERN_LOG As String = "*.log"

    Public Const FILE_CAPTURE_FILE_SBE_DATA As String = "_stub"

    ''' <summary>
    ''' The NAME of ElvaRia 24-7 
    ''' </summary>
    Public Const CV_247_NAME As String = "ElvaRia 24-7"
    Public Const CV_247_InstallerName As String = "ElvaRia 24-7 Install Application"
    Public Const CV_247_UpgraderName As String = "ElvaRia 24-7 Upgrade Application"
    Public Const CV_247_ConfigAppName As String = "ElvaRia 24-7 Configuration Utility"
    Public Const CV_247_ActivationClientAppname As String = "ElvaRia 24-7 Activator"
    Public Const CV_PUBLISHER_CHAPTER_CONTATENATOR As String = "ElvaRia Chapter Concatenator"

    ''' <summary>
    ''' ElvaRia 24-7 Record Service Name Used in Register.
    ''' </summary>
    Public Const OBLETRA_RECORDING_SERVICE_DISPLAY_NAME As String = "ElvaRia 24-7 Recording Service"
    Public Const OBLETRA_CAPTURE_SERVICE_BINARY_NAME_LEGACY1 As String = "CVCaptureWinService.exe"
    Public Const OBLETRA_CAPTURE_SERVICE_BINARY_NAME_LEGACY2 As String = "ElvaRia247CaptureService.exe"
    Public Const OBLETRA_CAPTURE_SERVICE_BINARY_NAME As String = "CV247DVBCaptureService.exe"

    ''' <summary>
    ''' ElvaRia 24-7 Subtitle Post-Processing Service Name Used in Register.
    ''' </summary>
    Public Const OBLETRA_SUBTITLE_POSTPROCESSING_SERVICE_DISPLAY_NAME As String = "ElvaRia 24-7 Subtitle Post-Processing Service"
    Public Const OBLETRA_SUBTITLE_POSTPROCESSING_SERVICE_INSTALLER As String = "ElvaRia 24-7 Subtitle Post-Processing Service Installer"
    Public Const OBLETRA_SUBTITLE_POSTPROCESSING_SERVICE_UNINSTALLER As String = "ElvaRia 24-7 Subtitle Post-Processing Service Uninstaller"
    Public Const OBLETRA_SUBTITLE_POSTPROCESSING_SERVICE_BINARY_NAME_LEGACY As String = "ElvaRia247SubtitlePostProcessingService.exe"
    Public Const OBLETRA_SUBTITLE_POSTPROCESSING_SERVICE_CONFIG_NAME_LEGACY As String = "ElvaRia247SubtitlePostProcessingService.exe.config"
    Public Const OBLETRA_SUBTITLE_POSTPROCESSING_SERVICE_BINARY_NAME As String = "CV247SubtitleService.exe"
    Public Const OBLETRA_SUBTITLE_SERVICE_INSTALLER As String = "InstallElvaRia247SubtitlePostProcessingService.exe"
    Public Const OBLETRA_SUBTITLE_SERVICE_UNINSTALLER As String = "UninstallElvaRia247SubtitlePostProcessingService.exe"

    ''' <summary>
    ''' ElvaRia 24-7 Monitoring Service Name Used in Register.
    ''' </summary>
    Public Const OBLETRA_MONITORING_SERVICE_DISPLAY_NAME As String = "ElvaRia 24-7 Monitoring Service"
    Public Const OBLETRA_MONITORING_SERVICE_BINARY_NAME As String = "CV247MonitoringService.exe"

    ''' <summary>
    ''' ElvaRia 24-7 EPG Reporting Service Name Used in Register.
    ''' </summary>
    Public Const OBLETRA_EPG_REPORTING_SERVICE_DISPLAY_NAME As String = "ElvaRia 24-7 EPG Reporting Service"
    Public Const OBLETRA_EPG_REPORTING_SERVICE_BINARY_NAME As String = "CV247EPGReportingService.exe"

    ''' <summary>
    ''' ElvaRia 24-7 Video Transoding Service Name Used in Register.
    ''' </summary>
    Public Const OBLETRA_VIDEO_TRANSCODING_SERVICE_DISPLAY_NAME As String = "ElvaRia 24-7 Transcoding Service"
    Public Const OBLETRA_VIDEO_TRANSCODING_SERVICE_BINARY_NAME As String = "CV247TranscodingService.exe"

    ''' <summary>
    ''' The File Name of ElvaRia 24-7 Configuration Utility
    ''' </summary>
    Public Const CV_247_CONFIG_UTILITY_FILE_NAME_LEGACY As String = "ElvaRia247Config.exe"
    Public Const CV_247_CONFIG_UTILITY_FILE_NAME As String = "CV247Config.exe"

    ''' <summary>
    ''' The File Name of ElvaRia 24-7 DLLs
    ''' </summary>
    Public Const CV_247_CAPTURE_DLL_FILE_NAME As String = "CaptureAndConvert.dll"
    Public Const CV_247_UTILITY_DLL_FILE_NAME As String = "ElvaRia.Components.DVRUtility.dll"
    Public Const CV_247_PROXY_DLL_FILE_NAME As String = "ZalroNex.dll"
    Public Const CV_247_SCHEDULER_DLL_FILE_NAME As String = "ScheduleTimer.dll"
    Public Const CV_247_SERVICE_UTILITY_FILE_NAME As String = "Verifide.ServiceUtils.dll"
    Public Const CV_247_DVB2SRT_AX_FILE_NAME As String = "CVDvbTeletext2Srt.ax"
    Public Const CV_247_SERVICE_INSTALL_DLL As String = "CV247ServiceInstall.dll" ' name the same as WiX ElvaRia24-7ServiceInstall.dll'
    Public Const CUNEIFORM_ZIP_FILE As String = "CuneiForm.dll.zip"
#Region "Subtitle Service DLLs"
    Public Const OBLETRA_SUBTITLE_SERVICE_DLL_LEGACY As String = "CV247SubtitlePostProcessingDLL.dll"
    Public Const OBLETRA_SUBTITLE_SERVICE_DLL As String = "CV247SubtitleServiceLib.dll"
    Public Const OBLETRA_SUBTITLE_INDEX_DLL_LEGACY As String = "CVSubtitleIndexer.dll"
    Public Const OBLETRA_SUBTITLE_INDEX_DLL As String = "CVSRTIndex.dll"
    Public Const OBLETRA_LUCENE_DLL As String = "Lucene.Net.dll"


#End Region

    ''' <summary>
    ''' The File Name of ElvaRia 24-7 MHEG5 EPG Collect EXE
    ''' </summary>
    Public Const OBLETRA_CMD_MHEG5_EPG_COLLECT As String = "CVMHEG5.exe"
    Public Const OBLETRA_CMD_MHEG5_EPG_COLLECT_LEGACY = "CVMHEGDecode.exe"

    ''' <summary>
    ''' The File Name of ElvaRia 24-7 Activator
    ''' </summary>
    Public Const OBLETRA_ACTIVATOR_LAGACY As String = "OBLETRA.Activator.exe"
    Public Const OBLETRA_ACTIVATOR As String = "CV247Activator.exe"


    ''' <summary>
    ''' The File Name of ElvaRia 24-7 DVB Capture CMD Utility
    ''' </summary>
    Public Const OBLETRA_CMD_DVB_CAPTURE_LEGACY As String = "CV247CaptureCMD.exe"
    Public Const OBLETRA_CMD_DVB_CAPTURE_LEGACY1 As String = "CV247DVBCapture.exe"
    Public Const OBLETRA_CMD_DVB_CAPTURE As String = "ElvaRiaDVRRecorder.exe"
    Public Const OBLETRA_CMD_ASF_BORADCAST As String = "ElvaRiaASFBroadcast.exe"
    ''' <summary>
    ''' No extension, because process names as Process.ProcessName gives them leave out ".exe".
    ''' </summary>
    Public Const OBLETRA_CMD_IIS_SMOOTH_STREAMING_NAME As String = "ElvaRiaSmoothStreaming"
    ''' <summary>
    ''' Built from the name above, so the process name and the file name cannot drift apart.
    ''' </summary>
    Public Const OBLETRA_CMD_IIS_SMOOTH_STREAMING As String = OBLETRA_CMD_IIS_SMOOTH_STREAMING_NAME & ".exe"

    ''' <summary>
    ''' The File Name of ElvaRia 24-7 Transport Stream Indexing Client
    ''' </summary>
    Public Const OBLETRA_CMD_TS_INDEXING_LEGACY As String = "CV247TSIndexCMD.exe"
    Public Const OBLETRA_CMD_TS_INDEXING As String = "CV247DVBTSIndex.exe"


    ''' <summary>
    ''' The File Name of ElvaRia 24-7 DVBT DVBSUB to SRT Utility
    ''' </summary>
    Public Const OBLETRA_CMD_DVBSUB2SRT_LEGACY As String = "CVDVBTTeletext2SrtCMD.exe"
    Public Const OBLETRA_CMD_DVBSUB2SRT As String = "CVDVBSUB2SRT.exe"

    ''' <summary>
    ''' The File Name of ElvaRia 24-7 DVBT Transport Stream to SUB Utility
    ''' </summary>
    Public Const OBLETRA_CMD_DVBTS2SUB_LEGACY As String = "CVDVBSubtitleExtractCMD.exe"
    Public Const OBLETRA_CMD_DVBTS2SUB As String = "CVDVBTS2SUB.exe"

    ''' <summary>
    ''' The File Name of ElvaRia 24-7 DVBT WTV to SRT Utility
    ''' </summary>
    Public Const OBLETRA_CMD_WTV2SRT_LEGACY As String = "CVWTVDVBSubtitle2SRTCMD.exe"
    Public Const OBLETRA_CMD_WTV2SRT As String = "CVDVBWTV2SRT.exe"
    Public Const OBLETRA_CMD_WTV2SUB_LEGACY As String = "CVDVBWTVSubtitle2SUBCMD.exe"
    Public Const OBLETRA_CMD_WTV2SUB As String = "CVDVBWTV2SUB.exe"

    ''' <summary>
    ''' ElvaRia 24-7 Registry Setting
    ''' </summary>
    Public Const OBLETRA_SERVICE_TS_INDEXING_LEGACY As String = "ElvaRia247TransportStreamIndexingService.exe"
    Public Const OBLETRA_SERVICE_TS_INDEXING_CONFIG_LEGACY As String = "ElvaRia247TransportStreamIndexingService.exe.config"

    ''' <summary>
    ''' The Name of ElvaRia 24-7 Configuration Share Folder.
    ''' </summary>
    Public Const OBLETRA_CONFIG_SHARE_NAME As String = "ElvaRia247"

    Public Const OBLETRA_INSTALL_FOLDER As String = "C:\ElvaRia247"
    Public Const OBLETRA_IIS_INSTALL_FOLDER As String = "C:\inetpub\wwwroot"
    Public Const OBLETRA_IIS_INSTALL_FOLDER_IMG As String = "C:\inetpub\wwwroot" & "\Images"

    ''' <summary>
    '''  Path for Log File
    ''' </summary>
    Public Const OBLETRA_LOG_FOLDER As String = OBLETRA_INSTALL_FOLDER & "\Log\"
    Public Const OBLETRA_LOG_FOLDER2 As String = OBLETRA_INSTALL_FOLDER & "\Log\" & "Pipe\"

    ''' <summary>
    ''' Path for FileWatch Folder. 
    ''' </summary>
    Public Const OBLETRA_FILE_WATCH_BASE As String = "FileWatch"
    Public Const OBLETRA_FILE_WATCH_FOLDER As String = "ElvaRia\247\" & OBLETRA_FILE_WATCH_BASE

    Public Const OBLETRA_CUNEIFORM_PATH As String = OBLETRA_INSTALL_FOLDER & "\CuneiForm\"


    ''' <summary>
    ''' Path of Index Files
    ''' </summary>
    Public Const SRTIndexStore As String = "C:\ElvaRia247\IndexCache\"
    Public Const SRTTmpIndexStore As String = "C:\ElvaRia247\IndexCache.tmp\"

    ''' <summary>
    ''' ElvaRia 24-7 Alerts Searching Files. 
    ''' </summary>
    Public Const AlertsDirectory As String = "C:\ElvaRia247\Alerts\"
    Public Const SRTIndexStore2 As String = "C:\ElvaRia247\Alerts\IndexCache\"

    Public Const SRTTmpIndexStore2 As String = "C:\ElvaRia247\Alerts\IndexCache.tmp\"

    ''' <summary>
    ''' The File Name of CV 24-7 Config File
    ''' </summary>
    Public Const CV_247_CONFIG_XML_FILE As String = "config.xml"
    Public Const CV_247_CHANNEL_MAPPING_FILE As String = "CV247ChannelMapping.xml"

    ''' <summary>
    ''' 24_7_Capture.xml is Channel Info File
    ''' this file is created by cvService and read and altered by cvConfig.
    ''' </summary>
    Public Const RECORDED_VIDEO_XML_FILE As String = "24_7_Capture.xml"
    Public Const RECORDED_TS_VIDEO_XML_FILE As String = "TS_Capture.xml"
    Public Const RECORDED_TS_VIDEO_XML_FILE2 As String = "TS_Indexing.xml"
    Public Const RECORDED_WTV_VIDEO_XML_FILE As String = "WTV_Capture.xml"
    Public Const RECORDED_VIDEO_XML_BAK_FILE As String = "24_7_Capture_bak.xml"
    Public Const RECORDED_VIDEO_XML_BAK_FILE2 As String = "24_7_Capture_bak2.xml"
    Public Const RECORDED_VIDEO_XML_TEMP_FILE As String = "Captured_temp.xml"

    Public Const CHANNEL_SIGNAL_FILE As String = "TunerSignalStatistics.xml"

    ''' <summary>
    ''' The Configuration File is to check a new version of ElvaRia 24-7. 
    ''' </summary>
    Public Const UTILITY_UPGRADE_CONFIG_FILE_NAME As String = "ElvaRia247UpgradeConfig.xml"

    Public Const OBLETRA_ACCOUNT_XML_FILE As String = "CV247Account.xml"
    Public Const DISK_SPACE_XML_FILE As String = "DiskSpace.xml"

    ''' <summary>
    ''' Constants for Accessing Node and Content in CV247ChannelMapping.xml
    ''' </summary>
    Public Const XML_STATISTICS_NODE As String = "Statistics"
    Public Const XML_STATISTICS_ELEM As String = "Param"
    Public Const XML_SIGNALTIME_NODE As String = "Time"
    Public Const XML_SIGNAL_FREQ As String = "Frequency"
    Public Const XML_SIGNAL_LOCK As String = "Signal_Lock"
    Public Const XML_SIGNAL_PRESENT As String = "Signal_Present"
    Public Const XML_SIGNAL_STRENGTH As String = "Signal_Strength"
    Public Const XML_SIGNAL_QUALITY As String = "Signal_Quality"

    Public Const UTILITY_LOG_FILE As String = "ElvaRia247Upgrade_Log.txt"

    ''' <summary>
    ''' Three Letter Country Code
    ''' </summary>
    Public Const AUS_DEFAULT_NTP As String = "0.au.pool.ntp.org,0x1 1.au.pool.ntp.org,0x1 2.au.pool.ntp.org,0x1 3.au.pool.ntp.org,0x1"
    Public Const LOCAL_WEBSITE_AUS As String = "http://www.au.vendor.example/"
    ''' <summary>
    ''' Ends in "?" so request parameters are appended straight after it. The other update and
    ''' upload pages follow the same form.
    ''' </summary>
    Public Const OBLETRA_UPDATE_PHP_PAGE_AUS As String = "http://www.au.vendor.example/24_7/obletra_update.php?"

    Public Const NZL_DEFAULT_NTP As String = "2.nz.pool.ntp.org,0x1 0.oceania.pool.ntp.org,0x1 1.oceania.pool.ntp.org,0x1"
    Public Const LOCAL_WEBSITE_NZL As String = "http://www.nz.vendor.example/"
    Public Const OBLETRA_UPDATE_PHP_PAGE_NZL As String = "http://www.nz.vendor.example/24_7/obletra_update.php?"

    Public Const GBR_DEFAULT_NTP As String = "0.uk.pool.ntp.org,0x1 1.uk.pool.ntp.org,0x1 2.uk.pool.ntp.org,0x1 3.uk.pool.ntp.org,0x1"
    Public Const LOCAL_WEBSITE_GBR As String = "http://www.uk.vendor.example/"
    Public Const OBLETRA_UPDATE_PHP_PAGE_GBR As String = "http://www.uk.vendor.example/24_7/obletra_update.php?"

    Public Const ZAF_DEFAULT_NTP As String = "0.za.pool.ntp.org,0x1 1.za.pool.ntp.org,0x1 2.za.pool.ntp.org,0x1 3.za.pool.ntp.org,0x1"
    Public Const OBLETRA_UPDATE_PHP_PAGE_ZAF As String = "http://www.za.vendor.example/24_7/obletra_update.php?"
    Public Const SHOW_UPLOAD_PAGE_ZAF As String = "http://www.za.vendor.example/24_7/set_editing_list.php?"
    Public Const LOCAL_WEBSITE_ZAF As String = "http://www.za.vendor.example/"

    ''' <summary>
    ''' Constants for Time Server - based on the content from CV_REG_TIME_SERVER_ADDR
    ''' </summary>
    Public Const GLOBAL_TIME_SERVER_DESC As String = "Global"
    Public Const USER_DEFINED_TIME_SERVER_DESC As String = "User Defined"
    Public Const WAN_ADDC_TIME_SERVER_DESC As String = "Wide Area Acitve Directory Domain Controller"
    Public Const LAN_ADDC_TIME_SERVER_DESC As String = "Local Area Acitve Directory Domain Controller"
    Public Const NO_TIME_SERVER_SYNC_DESC As String = "No Time Server Sync"

    ''' <summary>
    ''' Resetore 24-7 Configuration
    ''' </summary>
    Public Const CV_REG_CULTURE As String = "Culture"

    ''' <summary>
    ''' Proxy Attirbutes
    ''' </summary>
    Public Const CV_247_REG_COUNTRY_CODE As String = "CountryCode"
    Public Const CV_247_REG_TIME_SERVER_FLAG As String = "userEnteredTimeServer"
    Public Const CV_247_REG_TIME_SERVER_CONN As String = "TimeSyncServerConn"

    Public Const CV_247_REG_PROXY_ADDRESS As String = "proxyAddress"
    Public Const CV_247_REG_PROXY_PASS As String = "proxyPass"
    Public Const CV_247_REG_PROXY_USER As String = "proxyUser"
    Public Const CV_247_REG_PROXY_PORT As String = "proxyPort"
    Public Const CV_247_REG_PROXY_AUTO As String = "useAutoProxy"
    Public Const CV_247_REG_PROXY_IN_USE As String = "useProxyServer"

    Public Const CV_247_REG_TIME_SERVER_ADDR As String = "TimeServerAddress"

    Public Const CV_247_REG_START_ERROR As String = "ServiceStartError"

    Public Const CV_247_REG_DvbtTeletext As String = "DvbtTeletext"
    Public Const CV_247_REG_DvbSubtitleFormat As String = "DVBSubtitleFormat"

    Public Const CV_247_REG_InternetConnection As String = "InternetConnection"
    Public Const CV_247_REG_TVRECEPTION As String = "TVReception"
    Public Const CV_247_REG_ADVANCED_TS_RECORD As String = "RTIndexing"
    Public Const CV_247_REG_ENABLE_HD As String = "EnableHD"
    Public Const CV_247_REG_INSTANT_ACCESS As String = "InstantAccess"
    Public Const CV_247_REG_ENABLE_COMPOSITE_CAPTURE As String = "Composite"
    Public Const CV_247_REG_ENABLE_DAB_CAPTURE As String = "DAB"
    Public Const CV_247_REG_NAS_CAPTURE_FOLDER As String = "NASPath"
    Public Const CV_247_REG_ENABLE_TS As String = "TS"
    Public Const CV_247_REG_ENABLE_NOW_NEXT_EPG As String = "NowNextEPG"
    Public Const CV_247_REG_ENABLE_MISSING_EPG_CHECK As String = "CheckMissingEPG"
    Public Const CV_247_REG_SUBTITLE_POST_PROCESSING As String = "SubtitleService"
    Public Const CV_247_REG_CLOUD As String = "Cloud"
    Public Const CV_247_REG_CLOUD_ENDPOINT_FILE_DEL As String = "CloudEndpointFileDel"
    Public Const CV_247_REG_CLOUD_ENDPOINT_EPG As String = "CloudEndpointEPG"
    Public Const CV_247_REG_CLOUD_ENDPOINT_FINISHED_EPG As String = "CloudEndpointEPGFinished"
    Public Const CV_247_REG_CLOUD_EVENT_FILE_DEL As String = "CloudFileDelEvent"
    Public Const CV_247_REG_CLOUD_EVENT_EPG As String = "CloudEPGEvent"
    Public Const CV_247_REG_CLOUD_EVENT_MONITORING As String = "CloudMonitoring"
    Public Const CV_247_REG_CLOUD_EVENT_REPORTING_IP As String = "CloudReportingIP"
    Public Const CV_247_REG_UNC_IP4 As String = "UNCIP4"
    Public Const CV_247_REG_CUSTOMER_EMAIL As String = "AlertEmail"
    Public Const CV_247_REG_LOW_DVB_RECEPTION As String = "LowDVBReception"
    Public Const CV_247_REG_DISABLE_RECORDING As String = "NoRecording"

    Public Const CV_247_REG_576_15_MPBS As String = "576p_1.5mbps"
    Public Const CV_247_REG_EPG_SCAN As String = "EPGScan"
    Public Const CV_247_REG_WINDOWS_PWD As String = "WinPass"

    Public Const CV_247_REG_Folder_Sharing As String = "RecordingFolderShare"
    Public Const CV_247_REG_NUMBEROF_SHOWFINDERS As String = "MaxShowFinderNumber"
    Public Const CV_247_REG_RECORDING_DIRECTORY As String = "RecordingDrive"

    ''' <summary>
    ''' Prefix only; the trailing underscore takes a suffix that completes each device's value name.
    ''' </summary>
    Public Const CV_247_REG_DEVICE_IP4_PREFIX As String = "DeviceIP4_"
    Public Const CV_247_REG_EPG_MAX_LENGTH As String = "EPGMaxLength"

    Public Const CV_247_REG_NTP_SERVER As String = "NtpServer"

    Public Const CV_247_REG_MP4_REPOSITORY As String = "MP4Repository"
    Public Const CV_247_REG_MP4_OUTPUT_DIR As String = "MP4ConversionOutputDirectory"

    Public Const CV_247_REG_AIRED_DAYS As String = "EPGAiredDays"

    ''' <summary>
    ''' Check List Soluation ID 
    ''' </summary>
    Public Const CHK_LIST_NO_COUNTRY_CODE_KEY As Short = 1
    Public Const CHK_LIST_NO_TIME_SERVER_KEY As Short = 2
    Public Const CHK_LIST_NOT_TESTED_KEY As Short = 3
    Public Const CHK_LIST_TEST_FAILED_KEY As Short = 4
    Public Const CHK_LIST_UDTS_NO_ADDR_KEY As Short = 5

    ''' <summary>
    ''' Check List Soluation ID 
    ''' </summary>
    Public Const CHK_LIST_NO_COUNTRY_CODE_VALUE As String = "No country code selected."
    Public Const CHK_LIST_NO_TIME_SERVER_VALUE As String = "No time server selected."
    Public Const CHK_LIST_NOT_TESTED_VALUE As String = "Sycnronizing with time server is not tested."
    Public Const CHK_LIST_TEST_FAILED_VALUE As String = "Coudld not sycnronize with the selected time server." & vbCrLf & vbCrLf & "Please select another time server to synchronize with."
    Public Const CHK_LIST_UDTS_NO_ADDR_VALUE As String = "No URL or IP address is entered for User Defined Time Server."

    Public Const BYSY_CURSOR_FILE As String = "appstar3.ani"

    ''' <summary>
    ''' Begins with a space because a name is put in front of it. It ends with two line breaks so
    ''' the list of time servers starts on its own line. Port 123 is the NTP port.
    ''' </summary>
    Public Const WTS_SYNC_ERROR As String = " detected an error whilst synchronizing with time server. Please contact your IT adminstrator to check that the ElvaRia 24-7 can access one of following Internet time servers on port 123." & vbCrLf & vbCrLf

    ''' <summary>
    ''' Default window sequence
    ''' </summary>
    Public Const MAX_EPG_SCAN_FAILURE As Long = 2
    Public Const TUNER_SIGNAL_FILE_CREATED_DAYS As Integer = 30


    ''' <summary>
    ''' 4,194,304 = 4 * 1024 * 1024 bytes.
    ''' </summary>
    Public Const MAX_WRITE_BUFFER_SIZE As Long = 4194304 ' 4 MB
    ''' <summary>
    ''' 2^32 = 4,294,967,296, one more than UInteger.MaxValue, so it fits neither Integer nor
    ''' UInteger. A Double holds it exactly.
    ''' </summary>
    Public Const OFFSET_4 As Double = 4294967296 ' 32 bit window

    Public Const RECORDING_FILE_CLEANUP_THRESHHOLD_SIZE As Integer = 2000
    Public Const CONVERSION_FILE_CLEANUP_THRESHHOLD_SIZE As Integer = 10000


    ''' <summary>
    ''' Constants for Process and Thread Exit Wait
    ''' </summary>
    Public Const MAX_RECORD_SERVICE_STOP_TIME_OUT As Integer = 180000
    Public Const WAIT_FOR_EPG_SCAN_TIME_OUT As Integer = 300000
    Public Const WAIT_FOR_MHEG5_EPG_SCAN_TIME_OUT As Integer = 480000
    Public Const WAIT_FOR_TUNER_CAPTURE_SUB_PROCESS_TIME_OUT As Long = 600000
    ''' <summary>
    ''' 20,000 ms is 20 seconds. The DVBT and DABT reception waits below are 10 and 30 seconds, and
    ''' the dispose waits are 60, 90 and 40 seconds.
    ''' </summary>
    Public Const CAPTURE_XML_MUTEX_TIME_OUT As Long = 20000
    Public Const STOP_SRT_INDEX_TIME_OUT As Long = 120000
    Public Const GET_DVBT_RECEPTION_TIME_OUT_DVBT As Long = 10000
    Public Const GET_DVBT_RECEPTION_TIME_OUT_DABT As Long = 30000
    Public Const ACQUIRE_RW_LOCK_TIME_OUT As Integer = 10000
    Public Const WAIT_FOR_DISPOSE_CAPTURE_PROCESS As Long = 60000
    Public Const WAIT_FOR_DISPOSE_TUNER As Long = 90000
    Public Const WAIT_FOR_DISPOSE_ASF_STREAMING_PROCESS As Long = 40000

    ''' <summary>
    ''' Constants for HD Check up timer
    ''' </summary>
    Public Const DETECT_HD_SPACE_TIME_OUT As Long = 60000
    Public Const SAVE_FAKE_CAPTURE_FILE_TIME_OUT As Long = 30000

    ''' <summary>
    ''' EPG Scan Check Up
    ''' </summary>
    Public Const EPG_STOPPED_WORKING_LENGTH_THRESHOLD As Long = 6


    ''' <summary>
    ''' 300,000 ms, 5 minutes.
    ''' </summary>
    Public Const TIMED_DVBT_RECEPTION_LOG_FREQUENCY As Integer = 300000 ' 300000


    Public Const RESTART_SMOOTH_STREAMING_TIME_OUT_DVBT As Long = 10000


    ''' <summary>
    ''' CapturePipeServer stuff
    ''' </summary>

    Public Const FILE_CLEANUP_TIMER_INTERVAL As Integer = 30000

    Public Const NO_CHANNEL As String = "No Channel"
    Public Const TUNER_REC_DIR_BASE As String = "ElvaRia247T" ' folder name like "ElvaRia247T1", "ElvaRia247T2" etc.
    Public Const HD_CHANNEL_CAPTURE_SUB_FOLDER_NAME As String = "HD"
    Public Const COMPOSITE_CAPTURE_SUB_FOLDER_NAME As String = "Composite"


    ''' <summary>
    '''  CVLogger constant
    ''' </summary>

    Public Const UTILITY_LOG_CATEGORY_NAME As String = "ElvaRia Utility"


    Public Const MAX_CAPTURE_ERRORS As Integer = 11

    ''' <summary>
    '''  Constant for Manual Scheduling
    ''' </summary>

    Public Const RECORD_D_DATE As String = "01/01/0002 "

    ''' <summary>
    ''' Constant for DsHOW Event
    ''' </summary>

    Public Const DSHOW_EVENT_COMPLETE As Integer = &H1

    ''' <summary>
    ''' Neither a chapter recording ID nor a video ID may itself contain "__". Otherwise splitting
    ''' the combined ID on this delimiter gives the wrong parts.
    ''' </summary>
    Public Const VIDEO_CHAPTER_ID_DELIMITER As String = "__" ' ChapterRecordingID & "__" & VideoID 

    ''' <summary>
    ''' Subtitle Indexing Freqeuncy
    ''' </summary>

    Public Const SRT_INDEXING_FREQUENCY As Integer = 2000 * 60 ' tow minutes

    Public Const PUSH_MESSAGES_TO_ALERTS_WEB_SEVICE_FREQUENCY As Integer = 2000 * 60 ' two minutes


    ''' <summary>
    ''' 5,242,880 = 5 * 1024 * 1024 bytes, 5 MB.
    ''' </summary>
    Public Const MAXIMUM_LOG_FILE_SIZE As Integer = 5242880

    ''' <summary>
    ''' Alerts Keywords Freqeuncy
    ''' </summary>

    Public Const RETRIEVE_KEYWORDS_FROM_ALERTS_WEB_SEVICE_FREQUENCY As Integer = 5000 * 60 ' five minutes

    Public Const ALERTS_QUEUE_ITEM_LIVE_DURATION As Integer = 10 'minutes

    ''' <summary>
    ''' Licence Monitoring Freqeuncy
    ''' </summary>

    Public Const LICENCE_MONITORING_FREQUENCY As Integer = 5000 * 60 ' five minutes

    ''' <summary>
    ''' EPG Reprort Freqeuncy
    ''' </summary>

    Public Const EPG_QUEUE_ITEM_LIVE_DURATION As Integer = 24 '24 hours
    Public Const EPG_QUEUE_KEEP_DURATION As Integer = 7 '7 days
    Public Const EPG_REQUEUE_DOWNLOAD_FREQUENCY As Integer = 10000 * 60 ' 10 minutes


    Public Const ALERTS_WEBSERVICE_URL As String = "http://alerts-dev.vendor.example/"
    Public Const ALERTS_WEBSERIVCE_CONNECT_TOKEN As String = "YOUR_ALERTS_CONNECT_TOKEN"
    Public Const MAXIMUM_ALERTS_HIT_QUEUE_NUMBER As Integer = 500

    ''' <summary>
    ''' Win32 GetLocaleInfo type that returns the three-letter ISO 3166 country code. These are the
    ''' same codes that end the AUS, NZL, GBR and ZAF names here.
    ''' </summary>
    Public Const LOCALE_SISO3166CTRYNAME2 As Integer = &H68
    Public Const LOCALE_USER_DEFAULT As Integer = &H400


    ''' <summary>
    ''' OBLETRA Global Constant for Cross Process Synchronisation
    ''' </summary>
    Public Const OBLETRA_MUTEX_TIME_OUT As Integer = 10000

    ''' <summary>
    ''' A named mutex excludes only processes that open it by exactly this string. Every program
    ''' that touches the same file must use the same constant.
    ''' </summary>
    Public Const OBLETRA_MUTEX_XMLCONFIGUTILITY As String = "MUTEX_XmlConfigUtility"
    Public Const OBLETRA_MUTEX_XML247ACCOUNT As String = "MUTEX_Xml247Account"
    Public Const OBLETRA_MUTEX_XMLTUNERRECORDING As String = "MUTEX_XmlTunerRecording"
    Public Const OBLETRA_MUTEX_IIS7_SERVER_CONFIG As String = "MUTEX_CV247IIS7ConfigFile"
    Public Const OBLETRA_MUTEX_IIS7_APPLICATION_POOL_CREATE As String = "MUTEX_CV247IIS7ApplicationPoolCreate"

    ''' <summary>
    ''' OBLETRA Global Contant for Named Pipe Server Name
    ''' </summary>
    Public Const OBLETRA_RecordingServicePipeName As String = "OBLETRA_RecordingService_T"
    Public Const OBLETRA_TunerPipeName As String = "OBLETRA_RecordingCMD_T"
    Public Const OBLETRA_RecordingCMDPipeName As String = "OBLETRA_ASF_RecordingCMD_T"
    Public Const OBLETRA_ASFStreamingCMDPipeName As String = "OBLETRA_ASF_StreamingCMD_T"

    Public Const CVDVR_RecordingServicePipeName As String = "CVDVR_RecordingService_T"
    Public Const CVDVR_TunerPipeName As String = "CVDVR_RecordingCMD_T"
    Public Const CVDVR_LOG_FOLDER As String = "Logs\ElvaRia DVR Service"
    Public Const CVDVR_LOG_FOLDER2 As String = "Logs\ElvaRia DVR Service\" & "Pipe\"

    ''' <summary>
    ''' The minimum schedule time gap from Now in minute
    ''' </summary>
    Public Const CV_SCHEDULE_START_TIME_DELAY_THRESHHOLD As Integer = 5
    Public Const CV_SCHEDULE_START_TIME_GAP_FROM_NOW As Integer = 10
    Public Const CV_SCHEDULE_MINIMUM_CAPTURE_DURATION As Integer = 5

    ''' <summary>
    ''' The Global constants for Cloud Event
    ''' </summary>
    Public Const OBLETRA_EVENT_QUEUE_ITEM_LIVE_DURATION As Integer = 60
    Public Const OBLETRA_EVENT_QUEUE_MAXIMUM_SIZE As Integer = 100
    Public Const OBLETRA_EVENT_SENDOUT_FREQUENCY As Integer = 300000 ' 5 minutes

    '''<summary>
    ''' The Global constant for MonitorS1 service block
    '''</summary>
    Public Const OBLETRA_INACTIVE_SERVICE_DUE_TIME As Integer = 300000 ' TEMPORARY 5 MIN
    Public Const OBLETRA_INACTIVE_SERVICE_CHECK_FREQUENCY As Integer = 360000
    Public Const OBLETRA_ACTIVE_SERVICE_DUE_TIME As Integer = 6000
    ''' <summary>
    ''' 24 * 60000 * 60 = 86,400,000, which is 24 hours in milliseconds. That is still below
    ''' Integer.MaxValue (2,147,483,647, about 24.8 days). A longer period written as an Integer
    ''' product would not compile.
    ''' </summary>
    Public Const OBLETRA_ACTIVE_SERVICE_REPORT_FREQUENCY As Integer = 24 * 60000 * 60


    ''' <summary>
    ''' First run after 5 minutes, then every 10 minutes (600,000). The now/next timer runs every 3
    ''' minutes (180,000).
    ''' </summary>
    Public Const OBLETRA_EPG_RESIDAUL_TIMER_DUE_TIME As Integer = 300000
    Public Const OBLETRA_EPG_RESIDAUL_TIMER_FREQUENCY As Integer = 600000
    Public Const OBLETRA_EPG_NOW_NEXT_TIMER_FREQUENCY As Integer = 180000


    ''' <summary>
    ''' CV247Event.xml and Mutex for Cloud Event
    ''' </summary>
    Public Const OBLETRA_EVENT_XML_FILE As String = "CV247Event.xml"
    Public Const OBLETRA_EVENT_FILE_MUTEX As String = "CV247EventFileMutex"

    ''' <summary>
    ''' Low Receiption Constant
    ''' </summary>
    Public Const OBLETRA_LOW_RECEPTION_THRESHOLD As Integer = 50


    ''' <summary>
    ''' EPG Report Failure Threshold
    ''' </summary>
    Public Const OBLETRA_EPG_EVENT_ACCUMULATED_THRESHOLD As Integer = 4


    ''' <summary>
    ''' Premature File Delete issue threshold
    ''' </summary>
    Public Const OBLETRA_CHECK_CAPTURE_FILE_SIZE_DUE_TIME As Integer = 300000
    ''' <summary>
    ''' 60000 * 60 * 12 = 43,200,000, 12 hours in milliseconds.
    ''' </summary>
    Public Const OBLETRA_CHECK_CAPTURE_FILE_SIZE_FREQUENCY_DVBT_AUDIO As Integer = 60000 * 60 * 12
    ''' <summary>
    ''' 60000 * 60 * 5 = 18,000,000, 5 hours in milliseconds.
    ''' </summary>
    Public Const OBLETRA_CHECK_CAPTURE_FILE_SIZE_FREQUENCY As Integer = 60000 * 60 * 5
    Public Const OBLETRA_SCHEDULE_RECORDING_SAFE_TIME_GAP As Integer = 70
    Public Const OBLETRA_SCHEDULE_RECORDING_TIME_OFFSET As Integer = 11 ' the default offsite for start stop capture
    Public Const OBLETRA_CAPTURE_FILE_AGE_THRESHOLD As Integer = 2

    Public Const OBLETRA_MAX_EPG_REPORTING_FAILURE As Integer = 3

    Public Const OBLETRA_MINIMUM_TIMESPAN_TO_RECORDING_STOP As Double = 120


    ''' <summary>
    ''' The Watch XML file for Sub2SRT Queue
    ''' </summary>
    Public Const OBLETRA_WATCH_XML_FILE_QUEUE_SUB2SRT As String = "Sub2SrtQueue.xml"

    ''' <summary>
    ''' Global Constants for Alerts
    ''' </summary>
    Public Const OBLETRA_WATCH_XML_FILE_QUEUE_ALERTS As String = "AlertsQueue.xml"
    Public Const OBLETRA_WATCH_XML_FILE_QUEUE_ALERTS_RESULT As String = "AlertsQueue.xml"

    ''' <summary>
    ''' The Watch XML file for EPG Event Queue
    ''' </summary>
    Public Const OBLETRA_WATCH_XML_FILE_QUEUE_EPG_EVENT As String = "EPGEventQueue.xml"
    Public Const OBLETRA_WATCH_XML_FILE_REQUEUE_EPG_EVENT As String = "EPGRequeueWatch.xml"
    Public Const OBLETRA_WATCH_XML_FILE_FINISHED_EPG_LIST As String = "EPGFinishedWatch.xml"

    Public Const OBLETRA_XML_FINISHED_EPG_LIST As String = "EPGFinished.xml"
    Public Const OBLETRA_XML_FILE_REQUEUE_EPG_EVENT As String = "EPGRequeue.xml"

    ''' <summary>
    ''' The WatchXML file for TS2SUB Queue
    ''' </summary>
    Public Const OBLETRA_WATCH_XML_FILE_QUEUE_TS2SUB As String = "TS2SubQueue.xml"
    Public Const OBLETRA_WATCH_XML_FILE_QUEUE_TSINDEX As String = "TSIndexingQueue.xml"


    Public Const OBLETRA_WATCH_XML_FILE_QUEUE_WTV2SRT As String = "WTV2SRTQueue.xml" ' the WatchXML file for WTV2SRT Queue
    Public Const OBLETRA_WATCH_XML_FILE_QUEUE_WTV2SUB As String = "WTV2SubQueue.xml" ' the WatchXML file for WTV2SUB Queue

    ''' <summary>
    ''' OBLETRA Monitoring Event Receipient. 
    ''' </summary>
    Public Const OBLETRA_MONITORING_EVENT_EMAIL_ADDR_CRITICAL As String = "monitoring@vendor.example"
    Public Const OBLETRA_MONITORING_EVENT_EMAIL_ADDR_WARNING As String = "warnings@vendor.example"

    ''' <summary>
    ''' Requeue mechanisum retrieval frequency
    ''' </summary>
    Public Const OBLETRA_REQUEUE_RETRIEVAL_FREQUENCY As Integer = 1000 * 60 * 10

    Public Const CVDVR_SCHEDULED_ITEMS_GAP As Integer = 30 ' if you schedule a recording copy items within 60s from another give an extra 30s gap 

    ''' <summary>
    ''' New DVR Display Name for Tuners
    ''' </summary>
    Public Const NEW_CVDVR_DVBT_DISPLAY_NAME As String = "Freeview (DVBT)"
    Public Const NEW_CVDVR_DVBS_DISPLAY_NAME As String = "FTA (DVBS)"
    Public Const NEW_CVDVR_DABT_DISPLAY_NAME As String = "DABT"

    ''' <summary>
    ''' CVDVR Recording Directory HD Space threshold
    ''' </summary>

    Public Const CVDVR_HDSPACE_THRESHHOLD As ULong = 1024 * 1024 * 200
    Public Const CVDVR_RECORDING_SERVICE_NAME As String = "ElvaRia DVR Record Service"
    Public Const CVDVR_RECORDING_SERVICE_DISPLAY_NAME As String = "ElvaRia DVR Recording Service"

    ''' <summary>
    ''' Mutex for ElvaRia DVR Tuner Action xml files. 
    ''' </summary>
    Public Const CVDVR_TUNER_ACTION_FILE_MUTEX As String = "CVDVRTunerActionFileMutex"
    Public Const CVDVR_TUNER_SCAN_DVBT_PROGRESS_MUTEX As String = "CVDVRTunerScandVBTProgressMutex"


    ''' <summary>
    ''' The WatchXML file for CVDVR Event Queue
    ''' </summary>
    Public Const CVDVR_WATCH_XML_FILE_QUEUE_DVR_EVENT As String = "DVREventQueue.xml"
    ''' <summary>
    ''' Suffixes, not whole file names; a name goes in front of each.
    ''' </summary>
    Public Const CVDVR_WATCH_XML_FILE_QUEUE_DVR_TUNER_ACTION As String = "_action.xml"
    Public Const CVDVR_TUNER_ACTION_WATCH_FILE_STATUS As String = "_action_status.xml"
    Public Const CVDVR_TUNER_XML_FILE_SCAN_DVBT_PROGRESS As String = "_scan_progress.xml"
    Public Const CVDVR_TUNER_DELETED_ITEM_XML_FILE As String = "_delete.xml"

    ''' <summary>
    ''' The Minimum and Maximum capture length and file size check frequecy
    ''' </summary>
    Public Const CVDVR_CAPTURE_DURATION_MINIMUM_SCHEDULE As Integer = 30
    Public Const CVDVR_CAPTURE_DURATION_MINIMUM_MANUAL As Integer = 15

    ''' <summary>
    ''' Read as seconds, 21,600 is 6 hours.
    ''' </summary>
    Public Const CVDVR_CAPTURE_DURATION_MAXIMUM As Integer = 21600
    ''' <summary>
    ''' 60000 * 60 * 24 = 86,400,000, 24 hours in milliseconds.
    ''' </summary>
    Public Const CVDVR_LOG_FILE_SIZE_CHECK_FREQUENCY As Integer = 60000 * 60 * 24

    ''' <summary>
    ''' Capture initialization Counter period
    ''' </summary>
    Public Const CVDVR_CAPTURE_START_COUNT_DOWN As Integer = 30
    Public Const CVDVR_CAPTURE_START_COUNT_UP As Integer = 30

    ''' <summary>
    ''' The temp directory folder location. 
    ''' </summary>

    Public Const CVDVR_FILE_WATCH_FOLDER As String = "Temp\DVR\FileWatch"


    ''' <summary>
    ''' The SBE program data location. 
    ''' </summary>
    Public Const CVDVR_SBE_PROFILE_FOLDER As String = "Temp\DVR\SBE\"

    ''' <summary>
    ''' Process Name
    ''' </summary>
    Public Const CVDVR_RECORDING_SERVICE_EXE As String = "ElvaRiaDVRRecordService"

    ''' <summary>
    ''' Recording Program thumbnail location.
    ''' </summary>

    Public Const CVDVR_ICON_PLACEHOLDER As String = "Placeholder"
    Public Const CVDVR_ICON_POSTFIX_Default As String = "__nogradient"

    Public Const CVDVR_MAX_SUPPORT_TUNERS As Integer = 6

    Public Const CVDVR_LEGACY_CAPTURE_DIRECTORY As String = "Legacy"

    Public Const WINDOWS_LOCAL_SYSTEM_TEMP_DIRECTORY As String = "C:\Windows\Temp"

    ''' <summary>
    ''' 24-7 Cloud Logon Password
    ''' </summary>
    Public Const OBLETRA_CLOUD_DEFAULT_LOGON_PWD As String = "YOUR_CLOUD_LOGON_PASSWORD"


    '''<summary>
    ''' Smooth Streaming Constant 
    '''</summary>
    Public Const FILE_EXTENSION_IIS_SMOOTH_STREAMING_PUBLISHING_POINT As String = ".isml"

    ''' <summary>
    ''' ElvaRia 24-7 Manager Constant. 
    ''' </summary>
    Public Const OBLETRA_MANAGER_DISPLAY_NAME As String = "ElvaRia 24-7 Manager"

    ''' <summary>
    ''' ElvaRia 24-7 Conversion Constant
    ''' </summary>
    Public Const OBLETRA_CONVERBOX_DISPLAY_NAME As String = "ElvaRia 24-7 Conversion"


    ''' <summary>
    ''' ElvaRia IIS SmoothStreaming 
    ''' </summary>
    Public Const OBLETRA_SMOOTHSTREAMING_DOTNET_LIB As String = "Microsoft.Web.Media.SmoothStreaming.dll"
    Public Const OBLETRA_SMOOTHSTREAMING_PLAYER_XAP As String = "ElvaRia247.SmoothStreamingPlayer.xap"
    Public Const OBLETRA_SMOOTHSTREAMING_PLAYER_DLL As String = "ElvaRia247.SmoothStreamingPlayer.dll"
    Public Const OBLETRA_SMOOTHSTREAMING_PLAYER_HTML_HOME As String = "ElvaRia247.SmoothStreamingPlayer.html"
    Public Const OBLETRA_SMOOTHSTREAMING_PLAYER_ICON_LIVE_PREVIEW As String = "live_preview_icon.png"
    Public Const OBLETRA_SMOOTHSTREAMING_PLAYER_ICON_PLAY As String = "play-icon.png"
    Public Const OBLETRA_SMOOTHSTREAMING_PLAYER_ICON_PAUSE As String = "pause-icon.png"
    Public Const OBLETRA_SMOOTHSTREAMING_PLAYER_ICON_SOUND_ON As String = "sound-on-icon.png"
    Public Const OBLETRA_SMOOTHSTREAMING_PLAYER_ICON_SOUND_OFF As String = "sound-off-icon.png"

    Public Const OBLETRA_SMOOTHSTREAMING_APPLICATION_POOL_NAME As String = "CV247SmoothStreamingAppPool"
    Public Const OBLETRA_IIS7_ROOT_PATH As String = "c:\inetpub\wwwroot"
    Public Const WORLD_WIDE_WEB_PUBLISHING_SERVICE_NAME As String = "W3SVC"
    Public Const WORLD_WIDE_WEB_PUBLISHING_SERVICE_DISPLAY_NAME As String = "World Wide Web Publishing Service"

    Public Const MAX_SMOOTHSTREAMING_NUMBER_WIN7_WIN8 As Integer = 4
    Public Const MAX_SMOOTHSTREAMING_NUMBER_WINSERVER2012R2 As Integer = 8
    Public Const MAX_SMOOTHSTREAMING_NUMBER_SUPPORTED As Integer = 9

    Public Const CV_PUBLISHER_ASSEMBLY As String = "ElvaRiaLibrary.exe"

    Public Const DVBT_TUNING_FILE As String = "DigitalTvChannel.xml"
    Public Const LOST_CHANNEL_POSTFIX As String = " (Unavailable)"

    ''' <summary>
    ''' Same folder as OBLETRA_INSTALL_FOLDER and same file name as DVBT_TUNING_FILE, written out in
    ''' full. A change to either of those does not reach this path.
    ''' </summary>
    Public Const DVBT_CHANNEL_XML_PATH As String = "C:\ElvaRia247\DigitalTvChannel.xml"
#Region "AUS States and NZL Areas"
    ''' <summary>
    ''' Shared but not ReadOnly, so any code can replace a whole list or one element, and the change
    ''' holds for the rest of the process. The first entry of each state list is its capital city.
    ''' </summary>
    Public Shared AUS_States_NSW() As String = {"Sydney", "Central Coast", "Mid North Coast", "New England", "Newcastle & Hunter", "North Coast", "Nowra & South Coast", "Southern Highlands", "Wagga & Riverina", "Western Districts", "Wollongong"}
    Public Shared AUS_States_ACT() As String = {"Canberra & ACT"}
    Public Shared AUS_States_WA() As String = {"Perth", "East", "North Coast", "South East", "South West"}
    Public Shared AUS_States_QLD() As String = {"Brisbane", "Central Coast", "Darling Downs", "Far North", "Gold Coast", "Hervey Bay/Wide Bay", "North Queensland", "Sunshine Coast", "Western Districts"}
    Public Shared AUS_States_VIC() As String = {"Melbourne", "Central Victoria", "Eastern Victoria/Lakes", "Gold Fields", "North East", "Southern Coast", "Western Victoria"}
    Public Shared AUS_States_SA() As String = {"Adelaide", "East", "North", "West"}
    Public Shared AUS_States_TAS() As String = {"Hobart", "Other areas"}
    Public Shared AUS_States_NT() As String = {"Darwin", "Rest of NT"}

    Public Shared NZL_Areas_Auckland() As String = {"Waiatarua", "Pinehill", "Remuera", "Sky Tower", "Auckland infill"}
    Public Shared NZL_Areas_Waikato() As String = {"Te Aroha", "Hamilton infill"}
    Public Shared NZL_Areas_Tauranga() As String = {"Kopukairua"}
    Public Shared NZL_Areas_HawkesBay() As String = {"Mt Erin", "Napier infill"}
    Public Shared NZL_Areas_Manawatu() As String = {"Wharite"}
    Public Shared NZL_Areas_Wellington() As String = {"Kaukau", "Fitzherbert", "Baxters Knob", "Wellington infill", "Ngarara"}
    Public Shared NZL_Areas_Christchurch() As String = {"Sugarloaf"}
    Public Shared NZL_Areas_Dunedin() As String = {"Mt Cargill"}
#End Region
#Region "Video Ratings"
    ''' <summary>
    ''' ReadOnly fixes only which array the field refers to. Its elements can still be overwritten,
    ''' and such a write is seen by every user in the process. Each list rises from the least to the
    ''' most restricted rating and ends with "Unrated", so code that reads by position shifts if an
    ''' entry is inserted.
    ''' </summary>
    Public Shared ReadOnly AUS_VIDEORATINGS() As String = {"E", "G", "PG", "M", "MA", "R", "Unrated"}
    Public Shared ReadOnly NZL_VIDEORATINGS() As String = {"G", "PG", "M", "R13", "R16", "R18", "Unrated"}
    Public Shared ReadOnly GBR_VIDEORATINGS() As String = {"UC", "U", "PG", "12A", "15", "18", "Unrated"}
    ''' <summary>
    ''' Same entries, in the same order, as NZL_VIDEORATINGS.
    ''' </summary>
    Public Shared ReadOnly ZAF_VIDEORATINGS() As String = {"G", "PG", "M", "R13", "R16", "R18", "Unrated"}

#End Region

End Class
End Namespace
