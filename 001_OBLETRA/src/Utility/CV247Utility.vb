Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports System.Xml.Serialization
Imports CaptureAndConvert
Imports CaptureAndConvert.Graphs
Imports CaptureAndConvert.Utilities
Imports Microsoft.Web.Administration
Imports Microsoft.Win32

Namespace Utility
''' <summary>
''' The 24-7 and DVR helper singleton: time formats, folders and disk space, the 24-7 registry key, regions,
''' tuning look-ups, IIS names, mutexes, the file-watch XML files shared by the services and the UI, and
''' UI updates marshalled to the control's thread.
''' </summary>
Public Class CV247Utility
    Implements IDisposable

    ''' <summary>
    ''' HKLM key of the 24-7 settings (proxy, country code, cloud end points).
    ''' </summary>
    Public Const CV247_REGISTRY_KEY As String = "SOFTWARE\ElvaRia\ElvaRia 24-7"

    Private Const ISO8601_FORMAT As String = "yyyy-MM-ddTHH:mm:ss"
    Private Const ISO8601_OFFSET_FORMAT As String = "yyyy-MM-ddTHH:mm:sszzz"
    Private Const LOG_FILE_KEEP_DAYS As Integer = 30

    Private Shared _instance As CV247Utility = Nothing
    Private Shared ReadOnly _instanceSyncLockObj As New Object
    Private Shared ReadOnly _logSyncLockObj As New Object
    Private _cultureInfo As CV247CultureInfo = Nothing
    Private _disposed As Boolean = False

    Protected Sub New()
    End Sub

    Public Shared ReadOnly Property Instance() As CV247Utility
        Get
            SyncLock _instanceSyncLockObj
                If IsNothing(_instance) Then _instance = New CV247Utility()
                Return _instance
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Where this class logs; Nothing writes no log.
    ''' </summary>
    Public Property LogFile As TextWriterTraceListener

    ''' <summary>
    ''' The 24-7 culture, set up from the country code in the 24-7 registry key on first use.
    ''' </summary>
    Public ReadOnly Property CVCultureInfo As CV247CultureInfo
        Get
            If IsNothing(_cultureInfo) Then
                Dim ci As New CV247CultureInfo()
                ci.SetCulture()
                _cultureInfo = ci
            End If
            Return _cultureInfo
        End Get
    End Property

    ''' <summary>
    ''' The time stamp that starts each log line.
    ''' </summary>
    Public ReadOnly Property NowTimeString As String
        Get
            Return "[" & ToShortDateString(Now) & " " & Now.ToString("HH:mm:ss.fff", CultureInfo.InvariantCulture) & "] "
        End Get
    End Property

    ''' <summary>
    ''' True when the library's capture folder (REG_CaptureFolder) points into the Windows temp folder.
    ''' </summary>
    Public ReadOnly Property IsDVRCapturePathRegistryInWindowsTemp As Boolean
        Get
            Dim captureFolder As String = RegistryEditor.Instance.ReadCVLibraryRegistryValue(CaptureAndConvert.Constants.REG_CaptureFolder)
            If String.IsNullOrEmpty(captureFolder) Then Return False
            Return captureFolder.Trim().StartsWith(CV247Constants.WINDOWS_LOCAL_SYSTEM_TEMP_DIRECTORY, StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not _disposed Then
            LogFile = Nothing
            _cultureInfo = Nothing
            _disposed = True
        End If
        SyncLock _instanceSyncLockObj
            If _instance Is Me Then _instance = Nothing
        End SyncLock
        GC.SuppressFinalize(Me)
    End Sub

#Region "Log files"
    ''' <summary>
    ''' Opens (appending) a log file, named by its path, and adds it to the trace listeners.
    ''' </summary>
    Public Shared Function CreateLogFileAndAddToTraceListener(ByVal path As String) As TextWriterTraceListener
        Dim dir As String = IO.Path.GetDirectoryName(path)
        If Not String.IsNullOrEmpty(dir) AndAlso Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)
        Dim listener As New TextWriterTraceListener(New StreamWriter(path, True) With {.AutoFlush = True}, path)
        Trace.Listeners.Add(listener)
        Return listener
    End Function

    Public Shared Sub CloseLogFileAndRemoveFromTraceListener(ByVal listener As TraceListener)
        If IsNothing(listener) Then Exit Sub
        Trace.Listeners.Remove(listener)
        listener.Flush()
        listener.Close()
    End Sub

    Public Function IsLogFileSizeTooBig(ByVal path As String) As Boolean
        Dim fi As New FileInfo(path)
        Return fi.Exists AndAlso fi.Length > CV247Constants.MAXIMUM_LOG_FILE_SIZE
    End Function

    ''' <summary>
    ''' Deletes the DVR service's log files (*.txt, *.log, also in the pipe log folder) not written for
    ''' LOG_FILE_KEEP_DAYS days. Files in use are left.
    ''' </summary>
    Public Sub DetectAndRemoveLogFiles_DVR()
        Dim oldest As Date = Now.AddDays(-LOG_FILE_KEEP_DAYS)
        For Each dir As DirectoryInfo In New DirectoryInfo() {GetDVRServiceLogDirectoryInfo(), GetDVRServiceIPCLogDirectoryInfo()}
            If Not dir.Exists Then Continue For
            For Each pattern As String In New String() {CV247Constants.FILE_SEARCH_PATTERN_TXT, CV247Constants.FILE_SEARCH_PATTERN_LOG}
                For Each f As FileInfo In dir.GetFiles(pattern)
                    If f.LastWriteTime < oldest Then
                        Try
                            f.Delete()
                            Log("Removed old log file: " & f.FullName)
                        Catch ex As IOException
                            Log("Could not remove log file " & f.FullName & ": " & ex.Message)
                        End Try
                    End If
                Next
            Next
        Next
    End Sub
#End Region

#Region "Time"
    ''' <summary>
    ''' Reads a time written by ToDateTimeString_ISO8601 (with or without offset, as local time), or else
    ''' one in the 24-7 culture's format. An empty text gives Date.MinValue.
    ''' </summary>
    Public Function ParseDate(ByVal s As String, ByVal adjustToUniversal As Boolean) As Date
        If String.IsNullOrEmpty(s) Then Return Date.MinValue
        Dim d As Date
        If Not Date.TryParseExact(s.Trim(), New String() {ISO8601_FORMAT, ISO8601_OFFSET_FORMAT, "o"}, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, d) Then
            d = Date.Parse(s, GetFormatCulture())
        End If
        Return If(adjustToUniversal AndAlso d <> Date.MinValue, d.ToUniversalTime(), d)
    End Function

    Public Function ToDateTimeString_ISO8601(ByVal d As Date) As String
        Return d.ToString(ISO8601_FORMAT, CultureInfo.InvariantCulture)
    End Function

    Public Function ToDateTimeString_ISO8601(ByVal d As DateTimeOffset) As String
        Return d.ToString(ISO8601_OFFSET_FORMAT, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Date.MinValue in the ISO 8601 24-hour form: the "no time" value of the XML time fields.
    ''' </summary>
    Public Function GetDateTimeMinValueIn24hrs() As String
        Return ToDateTimeString_ISO8601(Date.MinValue)
    End Function

    ''' <summary>
    ''' The start of a DVR action submitted now: the 24-7 start/stop capture offset ahead, to the whole second.
    ''' </summary>
    Public Function GetDVRStartActionDateTimeOffset() As Date
        Dim t As Date = Now.AddSeconds(CV247Constants.OBLETRA_SCHEDULE_RECORDING_TIME_OFFSET)
        Return New Date(t.Year, t.Month, t.Day, t.Hour, t.Minute, t.Second, t.Kind)
    End Function

    Public Function ToLongTimeShortDateString(ByVal d As Date) As String
        Return ToLongTimeString(d) & " " & ToShortDateString(d)
    End Function

    Public Function ToLongTimeString(ByVal d As Date) As String
        Return d.ToString("T", GetFormatCulture())
    End Function

    Public Function ToShortDateString(ByVal d As Date) As String
        Return d.ToString("d", GetFormatCulture())
    End Function

    Public Function ToGeneralDateLongTime(ByVal d As Date) As String
        Return d.ToString("G", GetFormatCulture())
    End Function

    ''' <summary>
    ''' "1h 5m", "2d 3h", "45s": the non-zero parts; a zero span is "0s".
    ''' </summary>
    Public Function ToReadableString(ByVal span As TimeSpan) As String
        Dim parts As New List(Of String)
        If span.Days > 0 Then parts.Add(span.Days & "d")
        If span.Hours > 0 Then parts.Add(span.Hours & "h")
        If span.Minutes > 0 Then parts.Add(span.Minutes & "m")
        If span.Seconds > 0 OrElse parts.Count = 0 Then parts.Add(span.Seconds & "s")
        Return String.Join(" ", parts)
    End Function

    ''' <summary>
    ''' The 24-7 culture's .NET culture, or the current culture while no supported country code is set.
    ''' </summary>
    Private Function GetFormatCulture() As CultureInfo
        Dim ci As CultureInfo = CVCultureInfo.DotNetCultureInfo
        Return If(ci, CultureInfo.CurrentCulture)
    End Function
#End Region

#Region "Disk and folders"
    ''' <summary>
    ''' "512 B", "1.5 KB", "12.3 GB": 1024-based, one decimal.
    ''' </summary>
    Public Function GetFormattedHDSpace(ByVal bytes As ULong) As String
        Dim units As String() = {"B", "KB", "MB", "GB", "TB"}
        Dim value As Double = bytes
        Dim unit As Integer = 0
        While value >= 1024 AndAlso unit < units.Length - 1
            value /= 1024
            unit += 1
        End While
        If unit = 0 Then Return bytes.ToString(GetFormatCulture()) & " B"
        Return value.ToString("0.0", GetFormatCulture()) & " " & units(unit)
    End Function

    ''' <summary>
    ''' Free bytes for the current user on the drive (mount) that holds the path.
    ''' </summary>
    Public Function GetHardDriveFreeSpace(ByVal path As String) As ULong
        Dim fullPath As String = IO.Path.GetFullPath(path)
        Dim best As DriveInfo = Nothing
        For Each drive As DriveInfo In DriveInfo.GetDrives()
            Dim root As String = drive.RootDirectory.FullName
            If fullPath.StartsWith(root, StringComparison.OrdinalIgnoreCase) AndAlso drive.IsReady AndAlso
                (IsNothing(best) OrElse root.Length > best.RootDirectory.FullName.Length) Then best = drive
        Next
        If IsNothing(best) Then Throw New IOException("No drive found for " & path)
        Return CULng(best.AvailableFreeSpace)
    End Function

    Public Function GetHardDriveFreeSpaceInMB(ByVal path As String) As Decimal
        Return CDec(GetHardDriveFreeSpace(path)) / (1024D * 1024D)
    End Function

    Public Function GetDVRHardDriveFreeSpaceInByte(ByVal appSrc As ApplicationSource) As ULong
        Dim captureFolder As String = DirectShowUtils.Instance.GetFullPathToDefaultCaptureFolder(appSrc)
        Return GetHardDriveFreeSpace(captureFolder)
    End Function

    Public Sub CreateDirectory(ByVal dir As DirectoryInfo)
        dir.Refresh()
        If Not dir.Exists Then dir.Create()
    End Sub

    ''' <summary>
    ''' The Windows folder, whose Temp and Logs folders the DVR service and UI share; off Windows the SystemRoot
    ''' environment variable, else the temp folder.
    ''' </summary>
    Private Function GetDVRBaseDirectory() As String
        Dim windowsDir As String = Environment.GetEnvironmentVariable("SystemRoot")
        If String.IsNullOrEmpty(windowsDir) Then windowsDir = Environment.GetFolderPath(Environment.SpecialFolder.Windows)
        If String.IsNullOrEmpty(windowsDir) Then windowsDir = Path.GetTempPath()
        Return windowsDir
    End Function

    ''' <summary>
    ''' %SystemRoot%\Temp\DVR\FileWatch: the DVR action, event and scan-progress files.
    ''' </summary>
    Public Function GetCVDVRFileWatchDirectory() As DirectoryInfo
        Return New DirectoryInfo(Path.Combine(GetDVRBaseDirectory(), CV247Constants.CVDVR_FILE_WATCH_FOLDER))
    End Function

    ''' <summary>
    ''' The 24-7 file-watch folder under the common application data: ElvaRia\247\FileWatch.
    ''' </summary>
    Public Function GetCV247FileWatchDirectory_HL() As DirectoryInfo
        Return New DirectoryInfo(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), CV247Constants.OBLETRA_FILE_WATCH_FOLDER))
    End Function

    ''' <summary>
    ''' The folder of the DVR service's programs (this library's folder).
    ''' </summary>
    Public Function GetDVRServiceDirectoryInfo() As DirectoryInfo
        Return New DirectoryInfo(Path.GetDirectoryName(GetType(CV247Utility).Assembly.Location))
    End Function

    ''' <summary>
    ''' %SystemRoot%\Logs\ElvaRia DVR Service.
    ''' </summary>
    Public Function GetDVRServiceLogDirectoryInfo() As DirectoryInfo
        Return New DirectoryInfo(Path.Combine(GetDVRBaseDirectory(), CV247Constants.CVDVR_LOG_FOLDER))
    End Function

    ''' <summary>
    ''' The Pipe folder of the DVR service log folder.
    ''' </summary>
    Public Function GetDVRServiceIPCLogDirectoryInfo() As DirectoryInfo
        Return New DirectoryInfo(Path.Combine(GetDVRServiceLogDirectoryInfo().FullName, "Pipe"))
    End Function

    ''' <summary>
    ''' True when the file lies in the DVR capture folder.
    ''' </summary>
    Public Function IsExternalVideoFileInDVRCaptureFolder(ByVal filePath As String) As Boolean
        Dim captureFolder As String = Path.GetFullPath(DirectShowUtils.Instance.GetFullPathToDefaultCaptureFolder(ApplicationSource.DVR)).TrimEnd(Path.DirectorySeparatorChar)
        Dim fileFolder As String = Path.GetDirectoryName(Path.GetFullPath(filePath))
        Return fileFolder.Equals(captureFolder, StringComparison.OrdinalIgnoreCase) OrElse
               fileFolder.StartsWith(captureFolder & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' The path as its UTF-16 bytes read back as UTF-8, the form it takes in a UTF-16 file read as UTF-8 (an
    ''' SBE profile).
    ''' </summary>
    Public Function Utf8ToUtf16(ByVal path As String) As String
        Return Text.Encoding.UTF8.GetString(Text.Encoding.Unicode.GetBytes(path))
    End Function
#End Region

#Region "Registry"
    ''' <summary>
    ''' A value of the 24-7 key as stored (String, Integer or Byte()), or Nothing when it is absent.
    ''' </summary>
    Public Function Read247RegistryValueByKey(ByVal name As String) As Object
        Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(CV247_REGISTRY_KEY)
            If IsNothing(key) Then Return Nothing
            Return key.GetValue(name)
        End Using
    End Function

    Public Sub Write247RegistryValue(ByVal name As String, ByVal value As Object)
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(CV247_REGISTRY_KEY)
            key.SetValue(name, value)
        End Using
    End Sub

    ''' <summary>
    ''' The 24-7 country code (61, 44, 64, 27), 0 when not set.
    ''' </summary>
    Public Function ReadCountryCode() As Short
        Dim value As Object = Read247RegistryValueByKey(CV247Constants.CV_247_REG_COUNTRY_CODE)
        Dim code As Short = 0
        If Not IsNothing(value) Then Short.TryParse(value.ToString(), code)
        Return code
    End Function

    ''' <summary>
    ''' The cloud EPG queue end point, or an empty text when not set.
    ''' </summary>
    Public Function ReadCloud247EndPointEPG() As String
        Dim value As Object = Read247RegistryValueByKey(CV247Constants.CV_247_REG_CLOUD_ENDPOINT_EPG)
        Return If(IsNothing(value), String.Empty, value.ToString())
    End Function
#End Region

#Region "Region"
    ''' <summary>
    ''' The cloud data centre of this 24-7 device, from its country, state and region (CVCultureInfo); a device
    ''' outside the listed cities goes to its country's first data centre.
    ''' </summary>
    Public Function GetCV247Region() As Cloud247DataCentre
        Dim config As New XmlConfigUtility With {.CountryCode = CVCultureInfo.CountryCode,
                                                 .State = If(CVCultureInfo.State, String.Empty),
                                                 .Region = If(CVCultureInfo.Region, String.Empty)}
        Try
            If config.IsDataCentre_AU_Melbourne() Then Return Cloud247DataCentre.MEL
            If config.IsDataCentre_AU_Perth() Then Return Cloud247DataCentre.PER
            If config.IsDataCentre_AU_Brisbane() Then Return Cloud247DataCentre.BNE
            If config.IsDataCentre_AU_Adelaide() Then Return Cloud247DataCentre.ADL
            If config.IsDataCentre_UK_Edinburgh() Then Return Cloud247DataCentre.EDI
        Catch ex As ArgumentException
            ' A state or region that names none of the country's enum members: the country's first data centre.
            Log("Unknown state or region: " & ex.Message)
        End Try
        If CVCultureInfo.IsCountryCodeGBR Then Return Cloud247DataCentre.LDN
        If CVCultureInfo.IsCountryCodeNZL Then Return Cloud247DataCentre.AKL
        Return Cloud247DataCentre.SYD
    End Function

    ''' <summary>
    ''' The region's code in the cloud services: its number in Cloud247DataCentre.
    ''' </summary>
    Public Function GetCV247RegionCode(ByVal region As Cloud247DataCentre) As Integer
        Return CInt(region)
    End Function

    Public Function IsDataCentre_NZ(ByVal region As Cloud247DataCentre) As Boolean
        Return region = Cloud247DataCentre.AKL
    End Function

    Public Function IsDataCentre_UK(ByVal region As Cloud247DataCentre) As Boolean
        Return region = Cloud247DataCentre.LDN OrElse region = Cloud247DataCentre.EDI
    End Function

    ''' <summary>
    ''' The user's country as its three-letter ISO 3166 code.
    ''' </summary>
    Public Function GetUserLocaleDefaultCountryName3() As String
        Return RegionInfo.CurrentRegion.ThreeLetterISORegionName
    End Function

    ''' <summary>
    ''' The channel name as the cloud knows it: without the " (Unavailable)" mark of a lost channel, trimmed.
    ''' </summary>
    Public Function GetCloud247ChannelName(ByVal channelName As String) As String
        If IsNothing(channelName) Then Return String.Empty
        Dim name As String = channelName.Trim()
        If name.EndsWith(CV247Constants.LOST_CHANNEL_POSTFIX.Trim()) Then name = name.Substring(0, name.Length - CV247Constants.LOST_CHANNEL_POSTFIX.Trim().Length)
        Return name.Trim()
    End Function
#End Region

#Region "Tuning"
    Public Function GetDVBService(ByVal tunerInput As ICVTunerInput) As DvbService
        Return TryCast(tunerInput, DvbService)
    End Function

    Public Function GetDABTService(ByVal tunerInput As ICVTunerInput) As DABService
        Return TryCast(tunerInput, DABService)
    End Function

    ''' <summary>
    ''' The service with these tuning values (frequency within the country's offset) in the given list, or in
    ''' the tuner's channel file (xmlFile, or the tuner's _DTTChannels.xml when Nothing); failing that, the
    ''' service named subChannel; Nothing when neither is found.
    ''' </summary>
    Public Function GetDVBServiceByTuningParam(ByVal appSrc As ApplicationSource, ByVal input As TunerInput,
                                               ByVal frequency As Integer, ByVal onid As Integer, ByVal tsid As Integer, ByVal sid As Integer,
                                               ByVal tunerFriendlyID As Byte, ByVal subChannel As String, ByVal xmlFile As String,
                                               ByVal dvbServiceList As List(Of DvbService)) As DvbService
        Dim services As List(Of DvbService) = dvbServiceList
        If IsNothing(services) OrElse services.Count = 0 Then
            If String.IsNullOrEmpty(xmlFile) Then xmlFile = DirectShowUtils.Instance.GetFreeViewXMLFileInfo(appSrc, tunerFriendlyID).FullName
            services = New List(Of DvbService)
            Dim networks As List(Of DvbNetwork) = DirectShowUtils.Instance.GetDVBNetworkList(xmlFile, False)
            If IsNothing(networks) Then
                Log("Could not read channel file " & xmlFile)
            Else
                For Each network As DvbNetwork In networks
                    services.AddRange(network.DvbServices)
                Next
            End If
        End If

        Dim found As DvbService = services.Find(Function(s) Not IsNothing(s.DVBNetwork) AndAlso
                                                    CVCultureInfo.IsDVBFrequencyEqual(CInt(s.DVBNetwork.Frequency), frequency) AndAlso
                                                    s.DVBNetwork.OriginalNetworkID = onid AndAlso
                                                    s.DVBNetwork.TransportStreamID = tsid AndAlso
                                                    s.ServiceID = sid)
        If IsNothing(found) AndAlso Not String.IsNullOrEmpty(subChannel) Then
            found = services.Find(Function(s) String.Equals(s.ServiceName, subChannel, StringComparison.OrdinalIgnoreCase))
        End If
        Return found
    End Function

    ''' <summary>
    ''' "ABC (177.5 MHz)": the name with its frequency (kHz) in MHz.
    ''' </summary>
    Public Function GetDVBServiceNameDisplay(ByVal serviceName As String, ByVal frequency As Long) As String
        Return String.Format(CultureInfo.InvariantCulture, "{0} ({1:0.###} MHz)", serviceName, frequency / 1000.0)
    End Function

    Public Function FindTVTuners(ByVal appSrc As ApplicationSource, ByVal countryCode As Integer) As IList(Of CaptureDevice)
        Return CaptureDeviceFinder.FindTVTuners(appSrc, countryCode)
    End Function

    Public Function GetCaptureFileExtension(ByVal format As DTTRecordFormat) As String
        Select Case format
            Case DTTRecordFormat.dvrms
                Return CaptureAndConvert.Constants.FILE_EXTENSION_DVRMS
            Case DTTRecordFormat.wtv
                Return CaptureAndConvert.Constants.FILE_EXTENSION_WTV
            Case Else
                Return CaptureAndConvert.Constants.FILE_EXTENSION_TS
        End Select
    End Function

    ''' <summary>
    ''' True for the actions that record (manual or scheduled capture).
    ''' </summary>
    Public Function IsSBEContentRecording(ByVal action As TunerActions) As Boolean
        Return action = TunerActions.START_CAPTURE_MANUAL OrElse action = TunerActions.START_CAPTURE_SCHEDULE
    End Function
#End Region

#Region "IIS"
    Public Function GetTunerPublishingPointTitle(ByVal tunerFriendlyID As Byte) As String
        Return CV247Constants.CV_247_NAME & " Tuner " & tunerFriendlyID.ToString()
    End Function

    Public Function GetTunerSmoothStreamingWebsiteName(ByVal tunerFriendlyID As Byte) As String
        Return CV247Constants.OBLETRA_CMD_IIS_SMOOTH_STREAMING_NAME & "T" & tunerFriendlyID.ToString()
    End Function

    Public Function GetTunerSmoothStreamingWebsitePhysicalPath(ByVal tunerFriendlyID As Byte) As String
        Return Path.Combine(CV247Constants.OBLETRA_IIS7_ROOT_PATH.Replace("\"c, Path.DirectorySeparatorChar), GetTunerSmoothStreamingWebsiteName(tunerFriendlyID))
    End Function

    ''' <summary>
    ''' Commits IIS configuration under the machine-wide IIS configuration mutex.
    ''' </summary>
    Public Sub CommitIISServerConfigChanges(ByVal sm As ServerManager)
        Using m As MutexLocker = CreateMutex(False, GetGlobalMutexName(CV247Constants.OBLETRA_MUTEX_IIS7_SERVER_CONFIG))
            m._mutex.WaitOne(CV247Constants.OBLETRA_MUTEX_TIME_OUT)
            sm.CommitChanges()
        End Using
    End Sub
#End Region

#Region "Process helpers"
    ''' <summary>
    ''' A named mutex (see MutexLocker); initiallyOwned waits for it at once. Dispose releases it, so the
    ''' caller must hold it by then.
    ''' </summary>
    Public Function CreateMutex(ByVal initiallyOwned As Boolean, ByVal name As String) As MutexLocker
        Dim m As New MutexLocker(name)
        If initiallyOwned Then m._mutex.WaitOne()
        Return m
    End Function

    Public Function GetGlobalMutexName(ByVal name As String) As String
        Return "Global\" & name
    End Function

    ''' <summary>
    ''' The parts of a DVR pipe message joined by the DVR delimiter "#".
    ''' </summary>
    Public Function GetIPCArgumentString(ByVal args As IEnumerable) As String
        Return String.Join(CV247IPCMessage.OBLETRA_IPC_Delimiter_DVR, args.Cast(Of Object).Select(Function(a) Convert.ToString(a)))
    End Function

    ''' <summary>
    ''' Adds an alert to the 24-7 e-mail event file (CV247Event.xml in the 24-7 file-watch folder) that the
    ''' monitoring service sends on; entries older than six days are dropped.
    ''' </summary>
    Public Sub ReportCloudAlertEmailEvent(ByVal eventName As CV247Events, ByVal body As String, ByVal id As Long)
        Dim file As FileInfo = GetWatchXMLCloudEmailEvent(GetCV247FileWatchDirectory_HL().FullName)
        Using m As MutexLocker = CreateMutex(False, GetGlobalMutexName(CV247Constants.OBLETRA_EVENT_FILE_MUTEX))
            m._mutex.WaitOne(CV247Constants.OBLETRA_MUTEX_TIME_OUT)
            Dim watch As Xml247EventWatch = If(ReadXml(Of Xml247EventWatch)(file), New Xml247EventWatch)
            For i As Integer = watch.Count - 1 To 0 Step -1
                If watch(i).CanBeDeleted() Then watch.RemoveRange(i, 1)
            Next
            watch.Add(New Xml247EventWatch.QItem With {.ID = id, .EventName = eventName, .EventSource = Environment.MachineName,
                                                      .EventTime = ToDateTimeString_ISO8601(Now), .Description = body})
            WriteXml(file, watch)
        End Using
        Log("Reported cloud alert " & eventName.ToString())
    End Sub

    Public Function IsNumericValue(ByVal s As String, ByVal style As NumberStyles) As Boolean
        Dim d As Double
        Return Double.TryParse(s, style, CultureInfo.CurrentCulture, d)
    End Function

    Public Function UppercaseFirstLetter(ByVal s As String) As String
        If String.IsNullOrEmpty(s) Then Return s
        Return Char.ToUpper(s(0)) & s.Substring(1)
    End Function

    ''' <summary>
    ''' True on screens less than 800 pixels high, where the DVR uses its compact layout.
    ''' </summary>
    Public Function IsSmallScreenDVR() As Boolean
        Return Screen.PrimaryScreen.WorkingArea.Height < 800
    End Function
#End Region

#Region "File-watch XML"
    Public Function GetWatchXMLQueueDVRAction(ByVal dir As String, ByVal tunerFriendlyID As Byte) As FileInfo
        Return New FileInfo(Path.Combine(dir, "T" & tunerFriendlyID.ToString() & CV247Constants.CVDVR_WATCH_XML_FILE_QUEUE_DVR_TUNER_ACTION))
    End Function

    Public Function GetWatchXMLQueueDVREvent(ByVal dir As String) As FileInfo
        Return New FileInfo(Path.Combine(dir, CV247Constants.CVDVR_WATCH_XML_FILE_QUEUE_DVR_EVENT))
    End Function

    Public Function GetWatchXMLCloudEmailEvent(ByVal dir As String) As FileInfo
        Return New FileInfo(Path.Combine(dir, CV247Constants.OBLETRA_EVENT_XML_FILE))
    End Function

    Public Function GetTunerScanDVBTProgressFile(ByVal dir As String, ByVal tunerFriendlyID As Byte) As FileInfo
        Return New FileInfo(Path.Combine(dir, "T" & tunerFriendlyID.ToString() & CV247Constants.CVDVR_TUNER_XML_FILE_SCAN_DVBT_PROGRESS))
    End Function

    Public Function ReadXmlDVREvent(ByVal file As FileInfo) As XmlDVREvent
        Return ReadXmlLocked(Of XmlDVREvent)(file, CV247Constants.CVDVR_TUNER_ACTION_FILE_MUTEX)
    End Function

    Public Sub WriteXmlDVREvent(ByVal file As FileInfo, ByVal xmlEvent As XmlDVREvent)
        WriteXmlLocked(file, xmlEvent, CV247Constants.CVDVR_TUNER_ACTION_FILE_MUTEX)
    End Sub

    Public Function ReadXmlDVRTunerAction(ByVal file As FileInfo) As XmlDVRTunerAction
        Return ReadXmlLocked(Of XmlDVRTunerAction)(file, CV247Constants.CVDVR_TUNER_ACTION_FILE_MUTEX)
    End Function

    ''' <summary>
    ''' Reads the tuner's action file (T&lt;id&gt;_action.xml in the DVR file-watch folder) for the given reader.
    ''' </summary>
    Public Function ReadXmlDVRTunerAction(ByVal tunerFriendlyID As Byte, ByVal reader As DVR_STAKEHOLDER) As XmlDVRTunerAction
        Log(reader.ToString() & " reads the action file of tuner " & tunerFriendlyID.ToString())
        Return ReadXmlDVRTunerAction(GetWatchXMLQueueDVRAction(GetCVDVRFileWatchDirectory().FullName, tunerFriendlyID))
    End Function

    ''' <summary>
    ''' Saves the tuner's action file (T&lt;id&gt;_action.xml in the DVR file-watch folder) with its owner and tuner.
    ''' </summary>
    Public Sub WriteXmlDVRTunerAction(ByVal action As XmlDVRTunerAction, ByVal owner As DVR_STAKEHOLDER, ByVal tunerFriendlyID As Byte)
        action.ActionOwner = owner
        action.TunerFriendlyID = tunerFriendlyID
        Dim file As FileInfo = GetWatchXMLQueueDVRAction(GetCVDVRFileWatchDirectory().FullName, tunerFriendlyID)
        WriteXmlLocked(file, action, CV247Constants.CVDVR_TUNER_ACTION_FILE_MUTEX)
    End Sub

    Public Function ReadXmlDVRExternal(ByVal file As FileInfo) As XmlDVRExternal
        Return ReadXmlLocked(Of XmlDVRExternal)(file, CV247Constants.CVDVR_TUNER_ACTION_FILE_MUTEX)
    End Function

    Public Sub WriteXmlDVRExternal(ByVal file As FileInfo, ByVal external As XmlDVRExternal)
        WriteXmlLocked(file, external, CV247Constants.CVDVR_TUNER_ACTION_FILE_MUTEX)
    End Sub

    Public Function ReadXmlDVROptimise(ByVal file As FileInfo) As XmlDVROptimise
        Return ReadXmlLocked(Of XmlDVROptimise)(file, CV247Constants.CVDVR_TUNER_ACTION_FILE_MUTEX)
    End Function

    Public Sub WriteXmlDVROptimise(ByVal file As FileInfo, ByVal optimise As XmlDVROptimise)
        WriteXmlLocked(file, optimise, CV247Constants.CVDVR_TUNER_ACTION_FILE_MUTEX)
    End Sub

    Public Function ReadXmlDVRScanDVBTProgress(ByVal tunerFriendlyID As Byte) As XmlDVRScanDVBTProgress
        Dim file As FileInfo = GetTunerScanDVBTProgressFile(GetCVDVRFileWatchDirectory().FullName, tunerFriendlyID)
        Return ReadXmlLocked(Of XmlDVRScanDVBTProgress)(file, CV247Constants.CVDVR_TUNER_SCAN_DVBT_PROGRESS_MUTEX)
    End Function

    Public Sub WriteXmlDVRScanDVBTProgress(ByVal tunerFriendlyID As Byte, ByVal progress As XmlDVRScanDVBTProgress)
        Dim file As FileInfo = GetTunerScanDVBTProgressFile(GetCVDVRFileWatchDirectory().FullName, tunerFriendlyID)
        WriteXmlLocked(file, progress, CV247Constants.CVDVR_TUNER_SCAN_DVBT_PROGRESS_MUTEX)
    End Sub

    Public Function ReadXml247EventWatch(ByVal file As FileInfo) As Xml247EventWatch
        Return ReadXmlLocked(Of Xml247EventWatch)(file, CV247Constants.OBLETRA_EVENT_FILE_MUTEX)
    End Function

    ''' <summary>
    ''' Reads the file under the named machine-wide mutex; Nothing when the file does not exist or cannot be read (logged).
    ''' </summary>
    Private Function ReadXmlLocked(Of T As Class)(ByVal file As FileInfo, ByVal mutexName As String) As T
        Using m As MutexLocker = CreateMutex(False, GetGlobalMutexName(mutexName))
            m._mutex.WaitOne(CV247Constants.OBLETRA_MUTEX_TIME_OUT)
            Return ReadXml(Of T)(file)
        End Using
    End Function

    Private Sub WriteXmlLocked(Of T)(ByVal file As FileInfo, ByVal obj As T, ByVal mutexName As String)
        Using m As MutexLocker = CreateMutex(False, GetGlobalMutexName(mutexName))
            m._mutex.WaitOne(CV247Constants.OBLETRA_MUTEX_TIME_OUT)
            WriteXml(file, obj)
        End Using
    End Sub

    Private Function ReadXml(Of T As Class)(ByVal file As FileInfo) As T
        file.Refresh()
        If Not file.Exists Then Return Nothing
        Try
            Using fs As New FileStream(file.FullName, FileMode.Open, FileAccess.Read, FileShare.Read)
                Return DirectCast(New XmlSerializer(GetType(T)).Deserialize(fs), T)
            End Using
        Catch ex As Exception
            Log("Could not read " & file.FullName & ": " & ex.Message)
            Return Nothing
        End Try
    End Function

    Private Sub WriteXml(Of T)(ByVal file As FileInfo, ByVal obj As T)
        If Not IsNothing(file.Directory) AndAlso Not file.Directory.Exists Then file.Directory.Create()
        Using fs As New FileStream(file.FullName, FileMode.Create, FileAccess.Write, FileShare.None)
            Dim serializer As New XmlSerializer(GetType(T))
            serializer.Serialize(fs, obj)
        End Using
        file.Refresh()
        Log("Saved " & file.FullName)
    End Sub
#End Region

#Region "UI"
    ''' <summary>
    ''' Runs the action on the control's UI thread, waiting for it.
    ''' </summary>
    Public Sub UIThreadInvoke(ByVal control As Control, ByVal action As Action)
        If control.InvokeRequired Then
            control.Invoke(action)
        Else
            action()
        End If
    End Sub

    Public Sub UpdateComponentText(ByVal control As Control, ByVal text As String)
        UIThreadInvoke(control, Sub() control.Text = text)
    End Sub

    Public Sub UpdateComponentEnable(ByVal control As Control, ByVal enable As Boolean)
        UIThreadInvoke(control, Sub() control.Enabled = enable)
    End Sub

    Public Sub UpdateComponentVisible(ByVal control As Control, ByVal visible As Boolean)
        UIThreadInvoke(control, Sub() control.Visible = visible)
    End Sub

    Public Sub UpdateComponentRefresh(ByVal control As Control)
        UIThreadInvoke(control, Sub() control.Refresh())
    End Sub

    Public Sub UpdateComponentTooltip(ByVal tip As ToolTip, ByVal control As Control, ByVal text As String)
        UIThreadInvoke(control, Sub() tip.SetToolTip(control, text))
    End Sub

    Public Sub UpdateComponentBackColor(ByVal control As Control, ByVal color As Color)
        UIThreadInvoke(control, Sub() control.BackColor = color)
    End Sub

    Public Sub UpdateComponentCheckBoxChecked(ByVal checkBox As CheckBox, ByVal checked As Boolean)
        UIThreadInvoke(checkBox, Sub() checkBox.Checked = checked)
    End Sub

    ''' <summary>
    ''' Fades the form out (opacity down to 0 over about a third of a second).
    ''' </summary>
    Public Sub UpdateComponentOpacityFadeOut(ByVal form As Form)
        UIThreadInvoke(form, Sub()
                                 For opacity As Double = form.Opacity To 0 Step -0.1
                                     form.Opacity = opacity
                                     form.Refresh()
                                     Thread.Sleep(30)
                                 Next
                                 form.Opacity = 0
                             End Sub)
    End Sub

    Public Sub UpdateFormProgressBarValue(ByVal progressBar As ProgressBar, ByVal value As Integer)
        UIThreadInvoke(progressBar, Sub() progressBar.Value = Math.Max(progressBar.Minimum, Math.Min(progressBar.Maximum, value)))
    End Sub

    Public Sub UpdateDataGridViewCellItem(ByVal cell As DataGridViewCell, ByVal value As Object)
        UIThreadInvoke(cell.DataGridView, Sub() cell.Value = value)
    End Sub

    Public Sub UpdateDataGridViewCellItemTooltip(ByVal cell As DataGridViewCell, ByVal text As String)
        UIThreadInvoke(cell.DataGridView, Sub() cell.ToolTipText = text)
    End Sub

    ''' <summary>
    ''' Colours the item; select also selects it and scrolls it into view.
    ''' </summary>
    Public Sub UpdateListViewItemBackgroundColor(ByVal listView As ListView, ByVal item As ListViewItem, ByVal color As Color, ByVal [select] As Boolean)
        UIThreadInvoke(listView, Sub()
                                     item.BackColor = color
                                     If [select] Then
                                         item.Selected = True
                                         item.EnsureVisible()
                                     End If
                                 End Sub)
    End Sub

    Public Sub UpdateListViewUnselectAll(ByVal listView As ListView)
        UIThreadInvoke(listView, Sub() listView.SelectedItems.Clear())
    End Sub

    ''' <summary>
    ''' Binds the items to the list (combo) box, shown by displayMember, valued by valueMember.
    ''' </summary>
    Public Sub AddRangeListControl(ByVal listControl As ListControl, ByVal items As IList, ByVal displayMember As String, ByVal valueMember As String)
        UIThreadInvoke(listControl, Sub()
                                        listControl.DataSource = items
                                        listControl.DisplayMember = displayMember
                                        listControl.ValueMember = valueMember
                                    End Sub)
    End Sub

    Public Sub RemoveRangeListControl(ByVal listControl As ListControl)
        UIThreadInvoke(listControl, Sub() listControl.DataSource = Nothing)
    End Sub

    ''' <summary>
    ''' Shows the wait cursor for the time-consuming start that follows.
    ''' </summary>
    Public Sub InitBusyCursor()
        Cursor.Current = Cursors.WaitCursor
    End Sub

    Public Function ConvertContentAlignmentToStringFormat(ByVal alignment As ContentAlignment) As StringFormat
        Dim sf As New StringFormat()
        Select Case alignment
            Case ContentAlignment.TopLeft, ContentAlignment.MiddleLeft, ContentAlignment.BottomLeft
                sf.Alignment = StringAlignment.Near
            Case ContentAlignment.TopRight, ContentAlignment.MiddleRight, ContentAlignment.BottomRight
                sf.Alignment = StringAlignment.Far
            Case Else
                sf.Alignment = StringAlignment.Center
        End Select
        Select Case alignment
            Case ContentAlignment.TopLeft, ContentAlignment.TopCenter, ContentAlignment.TopRight
                sf.LineAlignment = StringAlignment.Near
            Case ContentAlignment.BottomLeft, ContentAlignment.BottomCenter, ContentAlignment.BottomRight
                sf.LineAlignment = StringAlignment.Far
            Case Else
                sf.LineAlignment = StringAlignment.Center
        End Select
        Return sf
    End Function

    Public Function GetDVRBackColorListViewAlter() As Color
        Return GetDVRBackColorRGB242()
    End Function

    Public Function GetDVRBackColorListViewHighlight() As Color
        Return Color.FromArgb(255, 224, 192)
    End Function

    Public Function GetDVRBackColorRGB242() As Color
        Return Color.FromArgb(242, 242, 242)
    End Function

    Public Function GetDVRBackColorRGB248() As Color
        Return Color.FromArgb(248, 248, 248)
    End Function

    Public Function GetGUIForeColorEnabled() As Color
        Return Color.FromArgb(64, 64, 64)
    End Function

    Public Function GetGUIForeColorDisabled() As Color
        Return Color.FromArgb(160, 160, 160)
    End Function
#End Region

    Private Sub Log(ByVal msg As String)
        SyncLock _logSyncLockObj
            Try
                If Not IsNothing(LogFile) AndAlso Not IsNothing(msg) Then
                    LogFile.WriteLine(NowTimeString & msg)
                    LogFile.Flush()
                End If
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub
End Class
End Namespace
