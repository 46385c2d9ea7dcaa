' Holds the per-country settings of the application and answers questions that depend on them.
' SetCulture fills the fields from the country code, and reads that code through CV247Utility when
' none is set, so it must run before the name, URL, culture and comparison members are used. The
' country tests delegate to DirectShowUtils, and CheckTimeZone, GetCountryStates and
' GetStateRegions branch on those tests. GetCountryAlphaName3, GetNTPURL and SetCulture switch on
' the literal codes 61, 44, 64 and 27 instead. Log output goes to an optional listener assigned
' through LogFile, under a lock shared by all instances.
Imports System.Globalization
Imports CaptureAndConvert
Imports CaptureAndConvert.Constants
Imports CaptureAndConvert.Utilities

Namespace Utility
Public Class CV247CultureInfo

    ''' <summary>
    ''' Zero means no country chosen yet; SetCulture replaces a zero with the code read through
    ''' CV247Utility.
    ''' </summary>
    Private _countryCode As Short
    Private _countryName, _countryName2Letters, _countryName3Letters As String
    Private _region, _state As String
    Private _updateURL As String
    Private _testURL As String
    ''' <summary>
    ''' Set by SetCulture to 7 for code 61 and 8 for codes 44 and 64; it stays 0 for code 27 and for
    ''' unknown codes.
    ''' </summary>
    Private _dvbTVBandwidth As Integer
    ''' <summary>
    ''' Offset used by GetFrequencySet and IsDVBFrequencyEqual: 125 for code 61, 167 for code 44,
    ''' and 0 otherwise, so for those other countries only exact frequencies match.
    ''' </summary>
    Private _dvbTVFrequencyOffset As Integer

    Private _defaultCaptureFormat As DTTRecordFormat
    Private _dotNetCultureInfo As CultureInfo

    ''' <summary>
    ''' Optional listener; when it is Nothing, the logging helpers write nothing.
    ''' </summary>
    Private _log As Diagnostics.TextWriterTraceListener
    ''' <summary>
    ''' Shared, so writes from every instance are serialized, even though each instance has its own
    ''' listener.
    ''' </summary>
    Private Shared _logSyncLockObj As Object = New Object()


#Region "Public Properites"

    Public Property LogFile() As Diagnostics.TextWriterTraceListener
        Get
            Return _log
        End Get
        Set(ByVal value As Diagnostics.TextWriterTraceListener)
            _log = value
        End Set
    End Property

    ''' <summary>
    ''' Get a value indicating if the CountryCode is of Australia
    ''' </summary>
    Public ReadOnly Property IsCountryCodeAUS() As Boolean
        Get
            Return DirectShowUtils.Instance.IsCountryCode_AUS(_countryCode)
        End Get
    End Property
    ''' <summary>
    ''' Get a value indicating if the CountryCode is of United Kingdom
    ''' </summary>
    Public ReadOnly Property IsCountryCodeGBR() As Boolean
        Get
            Return DirectShowUtils.Instance.IsCountryCode_GBR(_countryCode)
        End Get
    End Property
    ''' <summary>
    ''' Get a value indicating if the Country is New Zealand
    ''' </summary>
    Public ReadOnly Property IsCountryCodeNZL() As Boolean
        Get
            Return DirectShowUtils.Instance.IsCountryCode_NZL(_countryCode)
        End Get
    End Property
    ''' <summary>
    ''' Get a value indicating if the Country is South Africa
    ''' </summary>
    Public ReadOnly Property IsCountryCodeZAF() As Boolean
        Get
            Return DirectShowUtils.Instance.IsCountryCode_ZAF(_countryCode)
        End Get
    End Property

    ''' <summary>
    ''' Get a value indicating if we can support DVB teletext for the current Country
    ''' </summary>
    Public ReadOnly Property IsCountrySupportDVBTeletext() As Boolean
        Get
            ' Only the Australia test decides teletext support; no other country enables it.
            Return Me.IsCountryCodeAUS
        End Get
    End Property

    ''' <summary>
    ''' Get a value indicating if we can support DVB subtitle for the current Country
    ''' </summary>
    Public ReadOnly Property IsCountrySupportDVBSubtitle() As Boolean
        Get
            Return (Me.IsCountryCodeGBR OrElse Me.IsCountryCodeNZL)
        End Get
    End Property

    ''' <summary>
    ''' Get the DotNet format used for date and time strings
    ''' </summary>
    Public ReadOnly Property DotNetCultureInfo() As CultureInfo
        Get
            ' Nothing until SetCulture has run for one of the four known codes.
            Return _dotNetCultureInfo
        End Get
    End Property

    ''' <summary>
    ''' Get a System.Globalization.DateTimeFormatInfo that defines the culturally appropriate format of displaying Date and Time
    ''' </summary>
    Public ReadOnly Property DotNetDateTimeFormat() As DateTimeFormatInfo
        Get
            ' Dereferences the culture object, so SetCulture must have set it first.
            Return _dotNetCultureInfo.DateTimeFormat
        End Get
    End Property

    Public ReadOnly Property CountryCode() As Short
        Get
            Return _countryCode
        End Get
    End Property

    Public ReadOnly Property CountryName() As String
        Get
            Return _countryName
        End Get
    End Property

    Public ReadOnly Property CountryName2Letters() As String
        Get
            Return _countryName2Letters
        End Get
    End Property

    Public ReadOnly Property CountryName3Letters() As String
        Get
            Return _countryName3Letters
        End Get
    End Property

    Public ReadOnly Property UpdateURL() As String
        Get
            Return _updateURL
        End Get
    End Property

    Public Property Region() As String
        Get
            Return _region
        End Get
        Set(ByVal value As String)
            _region = value
        End Set
    End Property

    Public Property State() As String
        Get
            Return _state
        End Get
        Set(ByVal value As String)
            _state = value
        End Set
    End Property

    Public ReadOnly Property TestURL() As String
        Get
            Return _testURL
        End Get
    End Property

    Public ReadOnly Property DVBTVBandwidth() As Integer
        Get
            Return _dvbTVBandwidth
        End Get
    End Property

    Public ReadOnly Property DVBTVFrequencyOffset() As Integer
        Get
            Return _dvbTVFrequencyOffset
        End Get
    End Property

    Public ReadOnly Property DefaultCaptureFormat() As DTTRecordFormat
        Get
            Return _defaultCaptureFormat
        End Get
    End Property

#End Region

#Region "Constructors"

    Public Sub New()
        ' Zero makes SetCulture read the stored country code instead of keeping a preset one.
        _countryCode = 0
    End Sub

#End Region

#Region "Shared Public Methods"

    ''' <summary>
    ''' Shared check that needs no instance: true when any one of the four country tests accepts the
    ''' code.
    ''' </summary>
    Public Shared Function IsCountryCodeSupported(ByVal countryCode As Short) As Boolean
        Return (DirectShowUtils.Instance.IsCountryCode_AUS(countryCode) OrElse DirectShowUtils.Instance.IsCountryCode_GBR(countryCode) OrElse _
                DirectShowUtils.Instance.IsCountryCode_NZL(countryCode) OrElse DirectShowUtils.Instance.IsCountryCode_ZAF(countryCode))
    End Function

#End Region

#Region "Public Methods"

    ' check whether machine timezone is correct
    Public Sub CheckTimeZone()
        ' LnLog puts a blank line before this entry, so each time-zone check starts a new block in
        ' the log.
        LnLog("Current Time Zone standard name: " & TimeZone.CurrentTimeZone.StandardName)
        Log("Current Time Zone Daylight name: " & TimeZone.CurrentTimeZone.DaylightName)
        Log("UTC Time offset: " & TimeZone.CurrentTimeZone.GetUtcOffset(Now).ToString)

        ' The same current-zone object gives both the log lines above and the name checked below,
        ' and Now is sampled again for the daylight test.
        Dim currentZone As TimeZone = TimeZone.CurrentTimeZone
        Dim currentTZName As String
        If (currentZone.IsDaylightSavingTime(Now)) Then
            currentTZName = currentZone.DaylightName
            Log("Local time zone is using daylight saving.")
        Else
            currentTZName = currentZone.StandardName
            Log("Local time zone is using standard time.")
        End If

        ' Only the time zone name currently in effect is checked, so the daylight name is compared
        ' during daylight saving. Australia, the UK, New Zealand and South Africa have accepted
        ' names. Any other code ends in the exception below.
        If Me.IsCountryCodeAUS Then
            If (Not currentTZName.Equals("AUS Central Standard Time") And _
                Not currentTZName.Equals("AUS Central Daylight Time") And _
                Not currentTZName.Equals("AUS Eastern Standard Time") And _
                Not currentTZName.Equals("AUS Eastern Daylight Time") And _
                Not currentTZName.Equals("E. Australia Standard Time") And _
                Not currentTZName.Equals("E. Australia Daylight Time") And _
                Not currentTZName.Equals("W. Australia Standard Time") And _
                Not currentTZName.Equals("W. Australia Daylight Time") And _
                Not currentTZName.Equals("Cen. Australia Standard Time") And _
                Not currentTZName.Equals("Cen. Australia Daylight Time") And _
                Not currentTZName.Equals("Tasmania Standard Time") And _
                Not currentTZName.Equals("Tasmania Daylight Time") _
               ) Then
                Throw New Exception("ElvaRia 24-7 Configuration Utility detected that your country code is set to 61 (Australia)." & vbNewLine & vbNewLine & _
                                    "Please change Time Zone in line with your local city in the Control Panel.")
            End If
        ElseIf Me.IsCountryCodeGBR Then
            If (Not currentTZName.Equals("GMT Standard Time") AndAlso _
                Not currentTZName.Equals("GMT Daylight Time")) Then
                Throw New Exception("Please change your Time Zone to '(GMT) Greenwich Mean Time : Dublin, Edinburgh, Lisbon, London' in the Control Panel.")
            End If
        ElseIf Me.IsCountryCodeNZL Then
            If (Not currentTZName.Equals("New Zealand Standard Time") AndAlso _
                Not currentTZName.Equals("New Zealand Daylight Time")) Then
                Throw New Exception("Please change your Time Zone to '(GMT +12:00) Auckland, Wellington' in the Control Panel.")
            End If
        ElseIf Me.IsCountryCodeZAF Then
            If (Not currentTZName.Equals("South Africa Standard Time") AndAlso _
                Not currentTZName.Equals("South Africa Daylight Time")) Then
                Throw New Exception("Please change your Time Zone to '(GMT +02:00) Harare, Pretoria' in the Control Panel.")
            End If
        Else
            Throw New Exception("Detected unsupported country code: " & _countryCode.ToString + "!")
        End If
    End Sub

    ''' <summary>
    ''' Close, then Dispose, then clear the field, so later Log calls skip writing; any exception
    ''' during closing is ignored.
    ''' </summary>
    Public Sub CloseLog()
        Try
            If Not IsNothing(_log) Then
                _log.Close()
                _log.Dispose()
                _log = Nothing
            End If
        Catch ex As System.Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns the exact frequency first, then the lower and upper offset variants; with the
    ''' Australian offset of 125, an input of 177500 gives {177500, 177375, 177625}, and with an
    ''' offset of 0 all three entries are the same.
    ''' </summary>
    Public Function GetFrequencySet(ByVal freq As Integer) As Integer()
        Return New Integer() {freq, freq - _dvbTVFrequencyOffset, freq + _dvbTVFrequencyOffset}
    End Function

    Public Function IsDVBFrequencyEqual(ByVal freq1 As Integer, ByVal freq2 As Integer) As Boolean
        ' A match is exact or one offset step away in either direction; with offset 167, 100000
        ' equals 100167 and 99833 but not 100334.
        Return (freq1 = freq2 OrElse freq1 + _dvbTVFrequencyOffset = freq2 OrElse freq1 - _dvbTVFrequencyOffset = freq2)
    End Function

    ''' <summary>
    ''' Checks if the current machine uses the standard format for date and time and determines the regional settings.
    ''' </summary>
    Public Function IsStandardFormatEqual() As Boolean
        ' Compares with the two-letter region of the running machine; _countryName2Letters must
        ' already be set by SetCulture, and the comparison is case-sensitive.
        If Not _countryName2Letters.Equals(RegionInfo.CurrentRegion.TwoLetterISORegionName) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Checks the default three letters abbreviated original name of the country, based on the ISO 3166-1 standard.
    ''' </summary>
    Public Function IsInternationalLocaleEqual() As Boolean
        ' Same check for the three-letter name, against the default country of the user locale as
        ' returned by CV247Utility.
        If Not _countryName3Letters.Equals(CV247Utility.Instance.GetUserLocaleDefaultCountryName3()) Then
            Return False
        End If
        Return True
    End Function

    Public Function DoesCountryHaveStates() As Boolean
        ' Only Australia and New Zealand count as having states, although GetCountryStates also
        ' returns a list for the UK.
        If IsCountryCodeAUS Or IsCountryCodeNZL Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function GetCountryAlphaName3() As String
        ' Returns Nothing for any code other than the four listed, including 0 before SetCulture
        ' has read a code.
        Select Case _countryCode
            Case 61
                Return AUS_COUNTRY_NAME_ALPHA_3
            Case 64
                Return NZL_COUNTRY_NAME_ALPHA_3
            Case 44
                Return GBR_COUNTRY_NAME_ALPHA_3
            Case 27
                Return ZAF_COUNTRY_NAME_ALPHA_3
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Returns a space-separated list of host,flag entries for the country's time servers, or an
    ''' empty string for any other code.
    ''' </summary>
    Public Function GetNTPURL(ByVal _osInfo As OSVersionEnum) As String
        Dim url As String = String.Empty
        Select _countryCode
            Case 61
                url = "0.au.pool.ntp.org,0x1 1.au.pool.ntp.org,0x1 2.au.pool.ntp.org,0x1 3.au.pool.ntp.org,0x1"
            Case 44
                url = "0.uk.pool.ntp.org,0x1 1.uk.pool.ntp.org,0x1 2.uk.pool.ntp.org,0x1 3.uk.pool.ntp.org,0x1"
            Case 64
                url = "2.nz.pool.ntp.org,0x1 0.oceania.pool.ntp.org,0x1 1.oceania.pool.ntp.org,0x1"
            Case 27
                url = "0.za.pool.ntp.org,0x1 1.za.pool.ntp.org,0x1 2.za.pool.ntp.org,0x1 3.za.pool.ntp.org,0x1"
        End Select
        Return url
    End Function

#Region "State and Regions Methods"

    ''' <summary>
    ''' Returns enum names for Australia, spaced display names for the UK regions and New Zealand,
    ''' and Nothing for every other country.
    ''' </summary>
    Public Function GetCountryStates() As String()
        If Me.IsCountryCodeAUS Then
            Return [Enum].GetNames(GetType(AUSState))
        ElseIf Me.IsCountryCodeGBR Then
            Return GetGBRRegionNames()
        ElseIf Me.IsCountryCodeNZL Then
            Return GetNZLStateNames()
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Index 3 is overwritten with a spaced name; GetStateRegions searches this same array, so a
    ''' caller must pass back the spaced form to find that entry.
    ''' </summary>
    Private Function GetNZLStateNames() As String()
        Dim items As String() = [Enum].GetNames(GetType(NZLState))
        items(3) = "Hawkes Bay"
        Return items
    End Function

    ''' <summary>
    ''' Each entry replaces the underscored enum name at the same index, so this list must follow
    ''' the declaration order of GBRRegion below; any names past index 14 would keep their raw form.
    ''' </summary>
    Private Function GetGBRRegionNames() As String()
        Dim items As String() = [Enum].GetNames(GetType(GBRRegion))

        items(0) = "Northern Ireland"
        items(1) = "Scotland"
        items(2) = "Wales"
        items(3) = "East England"
        items(4) = "East Midlands"
        items(5) = "London"
        items(6) = "North East England"
        items(7) = "North England"
        items(8) = "North West England"
        items(9) = "South East England"
        items(10) = "South England"
        items(11) = "South England (Oxon)"
        items(12) = "South West England"
        items(13) = "West England"
        items(14) = "West Midlands"

        Return items
    End Function

    ''' <summary>
    ''' Looks up the name among the state names and returns its index, while the matching area list
    ''' goes to regions. For other countries the function ends without setting regions, so the
    ''' caller gets 0 and an unchanged array.
    ''' </summary>
    Public Function GetStateRegions(ByVal stateName As String, ByRef regions As String()) As Integer
        If Me.IsCountryCodeAUS Then
            ' Exact, case-sensitive match against the raw enum names; this matching relies on each
            ' AUSState value being equal to its position in the enum.
            Dim index As Integer = Array.IndexOf([Enum].GetNames(GetType(AUSState)), stateName)
            If index >= 0 Then
                Select Case index
                    Case AUSState.NSW
                        regions = CV247Constants.AUS_States_NSW
                    Case AUSState.ACT
                        regions = CV247Constants.AUS_States_ACT
                    Case AUSState.WA
                        regions = CV247Constants.AUS_States_WA
                    Case AUSState.QLD
                        regions = CV247Constants.AUS_States_QLD
                    Case AUSState.VIC
                        regions = CV247Constants.AUS_States_VIC
                    Case AUSState.SA
                        regions = CV247Constants.AUS_States_SA
                    Case AUSState.TAS
                        regions = CV247Constants.AUS_States_TAS
                    Case AUSState.NT
                        regions = CV247Constants.AUS_States_NT
                End Select
            Else
                ' An unknown state name falls back to the first list and index 0, just like a real
                ' first entry, so a caller cannot tell these two cases apart from the result.
                regions = CV247Constants.AUS_States_NSW
                Return 0
            End If
            Return index
        ElseIf Me.IsCountryCodeNZL Then
            ' Uses the adjusted names, so "Hawkes Bay" matches here while the enum spelling does
            ' not.
            Dim index As Integer = Array.IndexOf(GetNZLStateNames(), stateName)
            If index >= 0 Then
                Select Case index
                    Case NZLState.Auckland
                        regions = CV247Constants.NZL_Areas_Auckland
                    Case NZLState.Waikato
                        regions = CV247Constants.NZL_Areas_Waikato
                    Case NZLState.Tauranga
                        regions = CV247Constants.NZL_Areas_Tauranga
                    Case NZLState.Hawkes_Bay
                        regions = CV247Constants.NZL_Areas_HawkesBay
                    Case NZLState.Manawatu
                        regions = CV247Constants.NZL_Areas_Manawatu
                    Case NZLState.Wellington
                        regions = CV247Constants.NZL_Areas_Wellington
                    Case NZLState.Christchurch
                        regions = CV247Constants.NZL_Areas_Christchurch
                    Case NZLState.Dunedin
                        regions = CV247Constants.NZL_Areas_Dunedin
                End Select
            Else
                ' Same fallback as for Australia: the first area list and index 0.
                regions = CV247Constants.NZL_Areas_Auckland
                Return 0
            End If
            Return index
        End If
    End Function

#End Region

    Public Sub SetCulture()

        If _countryCode = 0 Then
            ' Only a zero code is replaced, so calling SetCulture again keeps the code found the
            ' first time.
            _countryCode = CV247Utility.Instance.ReadCountryCode()
        End If

        ' Set before the country switch, so every country, including an unknown one, gets this
        ' capture format.
        _defaultCaptureFormat = DTTRecordFormat.MPEG2_TRANSPORT

        Select Case _countryCode
            Case 61
                ' Passing True lets the user's overrides from the machine's regional settings
                ' apply to the created culture.
                _dotNetCultureInfo = New CultureInfo(AUS_CULTURE, True)
                _countryName = AUS_COUNTRY_NAME
                _countryName2Letters = AUS_COUNTRY_NAME_ALPHA_2
                _countryName3Letters = AUS_COUNTRY_NAME_ALPHA_3
                _updateURL = "http://au.vendor.example/24_7/obletra_update.php?"
                _testURL = "http://au.vendor.example/"
                _dvbTVBandwidth = 7
                _dvbTVFrequencyOffset = 125
            Case 44
                _dotNetCultureInfo = New CultureInfo(GBR_CULTURE, True)
                _countryName = GBR_COUNTRY_NAME
                _countryName2Letters = GBR_COUNTRY_NAME_ALPHA_2
                _countryName3Letters = GBR_COUNTRY_NAME_ALPHA_3
                _updateURL = "http://uk.vendor.example/24_7/obletra_update.php?"
                _testURL = "http://uk.vendor.example/"
                _dvbTVBandwidth = 8
                _dvbTVFrequencyOffset = 167
                ' Only the UK branch presets State; for the other countries State keeps whatever a
                ' caller assigned.
                _state = "UK State"
            Case 64
                _dotNetCultureInfo = New CultureInfo(NZL_CULTURE, True)
                _countryName = NZL_COUNTRY_NAME
                _countryName2Letters = NZL_COUNTRY_NAME_ALPHA_2
                _countryName3Letters = NZL_COUNTRY_NAME_ALPHA_3
                _updateURL = "http://nz.vendor.example/24_7/obletra_update.php?"
                _testURL = "http://nz.vendor.example/"
                _dvbTVBandwidth = 8
                _dvbTVFrequencyOffset = 0
            ' This branch leaves bandwidth and offset at their previous values, which are 0 on a
            ' new instance.
            Case 27
                _dotNetCultureInfo = New CultureInfo(ZAF_CULTURE, True)
                _countryName = ZAF_COUNTRY_NAME
                _countryName2Letters = ZAF_COUNTRY_NAME_ALPHA_2
                _countryName3Letters = ZAF_COUNTRY_NAME_ALPHA_3
                _updateURL = "http://za.vendor.example/24_7/obletra_update.php?"
                _testURL = "http://za.vendor.example/"
        End Select
    End Sub

    Public Function Clone() As CV247CultureInfo
        ' The new instance starts at code 0, so SetCulture reads the stored country code instead
        ' of copying this one; the clone differs if this instance was set up under another code.
        Dim ci As New CV247CultureInfo
        ci.SetCulture()
        ' Copied after SetCulture so the copied State overwrites the UK preset.
        ci.State = _state
        ci.Region = _region
        Return ci
    End Function

    Public Overrides Function ToString() As String
        ' Calls ToString on the culture object, so it needs SetCulture to have run first.
        Return "Country Code: " & _countryCode.ToString & vbCrLf & _
               "Country Name: " & _countryName & vbCrLf & _
               "2-letter Country Name: " & _countryName2Letters & vbCrLf & _
               "3-letter Country Name: " & _countryName3Letters & vbCrLf & _
               "State: " & _state & vbCrLf & _
               "Region: " & _region & vbCrLf & _
               "Test URL: " & _testURL & vbCrLf & _
               "CultureInfo: " & _dotNetCultureInfo.ToString
    End Function

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Writes one timestamped line and flushes at once; a null message or a missing listener writes
    ''' nothing, and any write error is swallowed under the shared lock.
    ''' </summary>
    Private Sub Log(ByVal msg As String)
        SyncLock _logSyncLockObj
            Try
                If Not IsNothing(_log) And Not IsNothing(msg) Then
                    _log.WriteLine(CV247Utility.Instance.NowTimeString & msg)
                    _log.Flush()
                End If
            Catch ex As System.Exception
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Like Log, but puts an empty line before the entry.
    ''' </summary>
    Private Sub LnLog(ByVal msg As String)
        SyncLock _logSyncLockObj
            Try
                If Not IsNothing(_log) And Not IsNothing(msg) Then
                    _log.WriteLine(vbCrLf & CV247Utility.Instance.NowTimeString & msg)
                    _log.Flush()
                End If
            Catch ex As System.Exception
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Like Log, but puts an empty line after the entry.
    ''' </summary>
    Private Sub LogLn(ByVal msg As String)
        SyncLock _logSyncLockObj
            Try
                If Not IsNothing(_log) And Not IsNothing(msg) Then
                    _log.WriteLine(CV247Utility.Instance.NowTimeString & msg & vbNewLine)
                    _log.Flush()
                End If
            Catch ex As System.Exception
            End Try
        End SyncLock
    End Sub

#End Region

#Region "Public Enum"

    Public Enum AspectRatio As Integer
        AR_4_3 = 0
        AR_16_9
    End Enum

    ''' <summary>
    ''' Declaration order must stay in step with the indices used in GetGBRRegionNames.
    ''' </summary>
    Public Enum GBRRegion As Integer
        Northern_Ireland = 0
        Scotland
        Wales
        East_England
        East_Midlands
        London
        North_East_England
        North_England
        North_West_England
        South_East_England
        South_England
        South_England_Oxon
        South_West_England
        West_England
        West_Midlands
    End Enum

#End Region

End Class
End Namespace
