' Defines the data carriers for a tuner recording schedule and for two XML-serialized settings
' documents, both rooted at a "Param" element. TunerSchedule wraps a tuning service and three
' schedule events. It reads DVB or DAB identifiers and the frequency by casting that service to
' the concrete class that its support flags indicate. XmlChannelMapping and XmlConfigUtility are
' the document roots. Their IsEqual methods compare a few scalar fields and then hand the rest to
' the collection's IsEqual. ChannelConfig wraps a protected List(Of Channel), and its IsEqual
' pairs channels by ID position rather than by search. The data-centre checks combine the country
' code, an enum parsed from State or Region, and sometimes an exact Region string.
Imports CaptureAndConvert.Process
Imports CaptureAndConvert.Utilities
Imports CaptureAndConvert.ConversionProfiling
Imports CaptureAndConvert.OnscreenConfiguration

Imports CaptureAndConvert.Graphs
Imports CaptureAndConvert.Jobs
Imports CaptureAndConvert.Settings.ConfigSettings
Imports CaptureAndConvert.ScheduleTask
Imports CaptureAndConvert
Imports ScheduleTimer

''' <summary>
''' Pairs one tuning service with its start, stop and time-sync events, and derives broadcast
''' identifiers from that service on each call.
''' </summary>
Public Class TunerSchedule
    ''' <summary>
    ''' The backing fields of the auto-properties are assigned directly. TunerCaptureSource is never
    ''' set here, so it keeps its default enum value until a caller assigns it.
    ''' </summary>
    Public Sub New(ByVal cvTuningService As ICVTunerInput, _
            ByVal rewStart As ScheduleEventWrapper, _
            ByVal rewStop As ScheduleEventWrapper, _
            ByVal rewTimeSync As ScheduleEventWrapper, _
            ByVal isRecordFor24Hours As Boolean)

        TuningService = cvTuningService
        _RewStart = rewStart
        _RewStop = rewStop
        _RewTimeSync = rewTimeSync
        _IsRecordFor24Hours = isRecordFor24Hours
    End Sub
    Property TunerCaptureSource As TunerInput
    Property IsRecordFor24Hours As Boolean
    Property TuningService As ICVTunerInput
    Property RewStart As ScheduleEventWrapper
    Property RewStop As ScheduleEventWrapper
    Property RewTimeSync As ScheduleEventWrapper

    ''' <summary>
    ''' The DAB check runs first, so a service that the utility resolves as DAB yields False without
    ''' the DVB lookup. When both lookups return Nothing the result is also False.
    ''' </summary>
    Public Function IsValidSubtitle() As Boolean
        If Not IsNothing(DABTunerService) Then Return False
        If Not IsNothing(DVBTunerService) Then Return DVBTunerService.IsValidSubtitle
        Return False
    End Function
    ''' <summary>
    ''' Nothing is cached: each call asks the utility singleton again, so IsValidSubtitle can
    ''' trigger up to two lookups per call.
    ''' </summary>
    Public Function DABTunerService() As DABService
        Return Utility.CV247Utility.Instance.GetDABTService(TuningService)
    End Function
    Public Function DVBTunerService() As DvbService
        Return Utility.CV247Utility.Instance.GetDVBService(TuningService)
    End Function

    ''' <summary>
    ''' Returns 0 unless the service reports DVB-T or DVB-S support. When those flags are set,
    ''' DirectCast throws InvalidCastException if the object is not actually a DvbService.
    ''' TransportStreamId and ServiceId follow the same rule.
    ''' </summary>
    Public Function OriginalNetworkId() As UInt16
        Dim tmp As UInt16 = 0
        If TuningService.SupportDVBT OrElse TuningService.SupportDVBS Then
            tmp = DirectCast(TuningService, DvbService).DVBNetwork.OriginalNetworkID
        End If
        Return tmp
    End Function
    Public Function TransportStreamId() As UInt16
        Dim tmp As UInt16 = 0
        If TuningService.SupportDVBT OrElse TuningService.SupportDVBS Then
            tmp = DirectCast(TuningService, DvbService).DVBNetwork.TransportStreamID
        End If
        Return tmp
    End Function
    Public Function ServiceId() As UInt16
        Dim m_serviceId As UInt16 = 0
        If TuningService.SupportDVBT OrElse TuningService.SupportDVBS Then
            m_serviceId = DirectCast(TuningService, DvbService).ServiceID
        End If
        Return m_serviceId
    End Function
    ''' <summary>
    ''' DVB is tested before DAB, so a service flagging both reports the DVB network frequency. With
    ''' no matching flag the result is 0. CUInt raises OverflowException for a DVB frequency outside
    ''' the UInt32 range.
    ''' </summary>
    Public Function Frequency() As UInt32
        Dim _Freq As UInt32 = 0
        If TuningService.SupportDVBT OrElse TuningService.SupportDVBS Then
            _Freq = CUInt(DirectCast(TuningService, DvbService).DVBNetwork.Frequency)
        ElseIf TuningService.SupportDABT Then
            _Freq = DirectCast(TuningService, CaptureAndConvert.Graphs.DABService).DABMultiplex.Frequency
        End If
        Return _Freq
    End Function
    Public Function ServiceName() As String
        Return TuningService.ChannelName
    End Function
    ''' <summary>
    ''' Each label is padded to 25 characters so the values line up in one column. For example,
    ''' "Start Time: " has 12 characters and gets 13 trailing spaces. Both the stop and sync lines
    ''' print their event's StartTime. A Nothing event wrapper throws NullReferenceException here.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim totalChar As Integer = 25
        Dim _text As String = String.Empty

        _text = TuningService.ToString _
        & ControlChars.NewLine & ("Start Time: ").PadRight(totalChar) _
            & Utility.CV247Utility.Instance.ToLongTimeShortDateString(_RewStart.StartTime) _
        & ControlChars.NewLine & ("Stop Time: ").PadRight(totalChar) _
            & Utility.CV247Utility.Instance.ToLongTimeShortDateString(_RewStop.StartTime) _
        & ControlChars.NewLine & ("Sync Time: ").PadRight(totalChar) _
            & Utility.CV247Utility.Instance.ToLongTimeShortDateString(_RewTimeSync.StartTime) _
        & ControlChars.NewLine & ("IsRecordFor24Hours: ").PadRight(totalChar) _
            & _IsRecordFor24Hours.ToString
        Return _text
    End Function
End Class


''' <summary>
''' XmlSerializer builds instances through the parameterless constructor, which creates an empty
''' ChannelConfig. Channels is therefore not Nothing unless the document or a caller sets it so.
''' </summary>
<Serializable()> _
<System.Xml.Serialization.XmlRoot("Param", IsNullable:=True)> _
Public Class XmlChannelMapping
    Public Sub New()
        MyBase.New()
        Me.Channels = New ChannelConfig
    End Sub
    <System.Xml.Serialization.XmlElement(ElementName:="Channel")> _
    Public Property Channels As ChannelConfig
    ''' <summary>
    ''' Iteration is driven by the other object's channels. Channels present only in this instance
    ''' are not checked, so a.IsEqual(b) and b.IsEqual(a) can differ.
    ''' </summary>
    Public Function IsEqual(ByVal m_cv247Config As XmlChannelMapping) As Boolean
        If IsNothing(m_cv247Config) Then Return False
        Return (m_cv247Config.Channels.IsEqual(Me.Channels))
    End Function
End Class


''' <summary>
''' Exposes only a chosen subset of List(Of Channel) through ICollection. XmlSerializer relies on
''' the Add method and the Integer indexer to read and write the repeated Channel elements.
''' </summary>
<Serializable()> _
Public Class ChannelConfig
    Implements ICollection(Of ChannelConfig.Channel)

    Public Sub New()
        TunerList = New List(Of Channel)
    End Sub

    Protected Property TunerList As List(Of Channel)

    <Serializable()> _
    <System.Xml.Serialization.XmlType(TypeName:="Channel")> _
    Public Class Channel
        Implements IComparable(Of ChannelConfig.Channel)
        ''' <summary>
        ''' The empty-string defaults let Equals and IsEqual call .Equals on the names of a freshly
        ''' built channel without a null reference.
        ''' </summary>
        Public Sub New()
            ID = 0
            CurrentName = String.Empty
            MappedName = String.Empty
        End Sub
        <System.Xml.Serialization.XmlAttribute(AttributeName:="ID", DataType:="int")> _
        Public Property ID As Integer
        <System.Xml.Serialization.XmlAttribute(AttributeName:="CurrentName", DataType:="string")> _
        Public Property CurrentName As String
        <System.Xml.Serialization.XmlAttribute(AttributeName:="MappedName", DataType:="string")> _
        Public Property MappedName As String

        ''' <summary>
        ''' ID is ignored, and the names are compared case-sensitively. Because Channel has no
        ''' IEquatable, List's Contains, Remove and IndexOf use this override. Two channels with
        ''' different IDs but the same names therefore count as the same item.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If obj Is Nothing OrElse Not TypeOf obj Is Channel Then Return False
            Dim m_tunerObj As Channel = DirectCast(obj, Channel)

            Return Me.CurrentName.Equals(m_tunerObj.CurrentName) AndAlso _
                    Me.MappedName.Equals(m_tunerObj.MappedName)
        End Function

        ''' <summary>
        ''' Orders by ID alone, so the parameterless Sort arranges channels by ascending ID. Passing
        ''' Nothing as other throws NullReferenceException.
        ''' </summary>
        Public Function CompareTo(ByVal other As ChannelConfig.Channel) As Integer _
            Implements IComparable(Of ChannelConfig.Channel).CompareTo
            Return Collections.Comparer.Default.Compare(Me.ID, other.ID)
        End Function
        ''' <summary>
        ''' Labels are padded to 20 characters; "Channel ID:" (11 characters) gets 9 trailing
        ''' spaces.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim totalChar As Integer = 20
            Return ("Channel ID:").PadRight(totalChar) _
                & ID & ControlChars.NewLine _
                & ("CurrentName:").PadRight(totalChar) _
                & CurrentName & ControlChars.NewLine _
                & ("MappedName:").PadRight(totalChar) _
                & MappedName
        End Function
        ''' <summary>
        ''' Matches Equals but is typed and calls Equals on the argument's names. An argument with a
        ''' Nothing CurrentName or MappedName throws.
        ''' </summary>
        Public Function IsEqual(ByVal m_tuner As Channel) As Boolean
            If IsNothing(m_tuner) Then Return False
            Return m_tuner.CurrentName.Equals(Me.CurrentName) AndAlso _
        m_tuner.MappedName.Equals(Me.MappedName)
        End Function

    End Class
    ''' <summary>
    ''' Pairs channels by position: a channel with ID n is compared with TunerList(n - 1), so IDs
    ''' must be 1-based and this list must be ordered by ID. For example, an incoming channel with
    ''' ID 3 is checked against index 2. An ID of 0, or one above Count, throws
    ''' ArgumentOutOfRangeException. An empty argument returns True.
    ''' </summary>
    Public Function IsEqual(ByVal m_cv247Config As ChannelConfig) As Boolean
        If IsNothing(m_cv247Config) Then Return False
        For Each tuner In m_cv247Config
            If Not tuner.IsEqual(Me.TunerList(tuner.ID - 1)) Then Return False
        Next
        Return True
    End Function

#Region "ICollection(Of Channel)"

    Public Sub Add(ByVal item As Channel) Implements System.Collections.Generic.ICollection(Of Channel).Add
        TunerList.Add(item)
    End Sub

    Public Sub Clear() Implements System.Collections.Generic.ICollection(Of Channel).Clear
        TunerList.Clear()
    End Sub

    Public Function Contains(ByVal item As Channel) As Boolean Implements System.Collections.Generic.ICollection(Of Channel).Contains
        Return TunerList.Contains(item)
    End Function

    Public Sub CopyTo(ByVal array() As Channel, ByVal arrayIndex As Integer) Implements System.Collections.Generic.ICollection(Of Channel).CopyTo
        TunerList.CopyTo(array, arrayIndex)
    End Sub

    Public ReadOnly Property Count() As Integer Implements System.Collections.Generic.ICollection(Of Channel).Count
        Get
            Return TunerList.Count
        End Get
    End Property

    Public ReadOnly Property IsReadOnly() As Boolean Implements System.Collections.Generic.ICollection(Of Channel).IsReadOnly
        Get
            Return False
        End Get
    End Property

    Public Function Remove(ByVal item As Channel) As Boolean Implements System.Collections.Generic.ICollection(Of Channel).Remove
        Return TunerList.Remove(item)
    End Function

#End Region

#Region "List(Of Channel)"

    ''' <summary>
    ''' Returns Nothing when no channel matches, since Channel is a reference type.
    ''' </summary>
    Public Function Find(ByVal match As Predicate(Of Channel)) As Channel
        Return TunerList.Find(match)
    End Function

    Public Function FindAll(ByVal match As Predicate(Of Channel)) As List(Of Channel)
        Return TunerList.FindAll(match)
    End Function

    ''' <summary>
    ''' The index is zero-based list position, not the channel ID. An out-of-range index throws
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Default Public Property Item(ByVal index As Integer) As Channel
        Get
            Return TunerList(index)
        End Get
        Set(ByVal value As Channel)
            TunerList(index) = value
        End Set
    End Property

    Public Function IndexOf(ByVal item As Channel) As Integer
        Return TunerList.IndexOf(item)
    End Function

    Public Sub Sort(ByVal comparer As IComparer(Of Channel))
        TunerList.Sort(comparer)
    End Sub

    Public Sub Sort()
        TunerList.Sort()
    End Sub

#End Region

#Region "IEnumerable(Of Channel)"
    ''' <summary>
    ''' Both enumerators come from the wrapped list, so adding or removing channels during a For
    ''' Each throws InvalidOperationException.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of Channel) Implements System.Collections.Generic.IEnumerable(Of Channel).GetEnumerator
        Return TunerList.GetEnumerator
    End Function
    Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return TunerList.GetEnumerator
    End Function
#End Region

    ''' <summary>
    ''' Returns how many channels the predicate removed; 0 when none matched.
    ''' </summary>
    Public Function RemoveAll(ByVal match As System.Predicate(Of Channel)) As Integer
        Return TunerList.RemoveAll(match)
    End Function
End Class


''' <summary>
''' Version is serialized as an attribute of the Param root and defaults to "3" for new instances.
''' </summary>
<Serializable()> _
<System.Xml.Serialization.XmlRoot("Param", IsNullable:=True)> _
Public Class XmlConfigUtility
    <System.Xml.Serialization.XmlAttribute("Version")> _
    Public Version As String = "3"
    ''' <summary>
    ''' Non-null string defaults keep IsEqual's State and Region comparisons from failing on a
    ''' freshly built instance.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.Username = String.Empty
        Me.Password = String.Empty
        Me.AccountID = 0
        Me.CountryCode = 0
        Me.State = String.Empty
        Me.Region = String.Empty
        Me.TimeServers = 0
        Me.IP4Adress = String.Empty
        Me.Tuners = New TunerConfig
    End Sub

    <System.Xml.Serialization.XmlElement(ElementName:="Username")> _
    Public Property Username As String
    <System.Xml.Serialization.XmlElement(ElementName:="Password")> _
    Public Property Password As String
    <System.Xml.Serialization.XmlElement(ElementName:="AccountID", DataType:="int")> _
    Public Property AccountID As Integer
    <System.Xml.Serialization.XmlElement(ElementName:="CountryCode", DataType:="int")> _
    Public Property CountryCode As Integer
    <System.Xml.Serialization.XmlElement(ElementName:="State", DataType:="string")> _
    Public Property State As String
    <System.Xml.Serialization.XmlElement(ElementName:="Region", DataType:="string")> _
    Public Property Region As String
    <System.Xml.Serialization.XmlElement(ElementName:="TimeServers", DataType:="int")> _
    Public Property TimeServers As Integer
    <System.Xml.Serialization.XmlElement(ElementName:="IP4Adress", DataType:="string")> _
    Public Property IP4Adress As String
    <System.Xml.Serialization.XmlElement(ElementName:="Tuner")> _
    Public Property Tuners As TunerConfig

    ''' <summary>
    ''' Only CountryCode, State, Region and the tuner collection take part. Username, Password,
    ''' AccountID, TimeServers and IP4Adress are ignored. An argument whose State or Region is
    ''' Nothing throws NullReferenceException.
    ''' </summary>
    Public Function IsEqual(ByVal m_cv247Config As XmlConfigUtility) As Boolean
        If IsNothing(m_cv247Config) Then Return False
        If Not m_cv247Config.CountryCode = Me.CountryCode OrElse _
            Not m_cv247Config.State.Equals(Me.State) OrElse _
            Not m_cv247Config.Region.Equals(Me.Region) Then Return False
        Return (m_cv247Config.Tuners.IsEqual(Me.Tuners))
    End Function

    ''' <summary>
    ''' Outside Australia this returns NSW instead of parsing. Every shown caller tests the country
    ''' first with AndAlso, so that fallback never makes a foreign config look Australian.
    ''' </summary>
    Private Function GetState_AUS() As AUSState
        If Not DirectShowUtils.Instance.IsCountryCode_AUS(Me.CountryCode) Then Return AUSState.NSW
        Return CV247ExtensionModule.Parse(Of AUSState)(Me.State)
    End Function
    Private Function GetState_NZL() As NZLState
        If Not DirectShowUtils.Instance.IsCountryCode_NZL(Me.CountryCode) Then Return NZLState.Auckland
        Return CV247ExtensionModule.Parse(Of NZLState)(Me.State)
    End Function
    ''' <summary>
    ''' Spaces in Region become underscores before parsing. Outside Britain London is returned, but
    ''' the UK checks test the country code first.
    ''' </summary>
    Private Function GetRegion_GBR() As GBRRegion
        If Not DirectShowUtils.Instance.IsCountryCode_GBR(Me.CountryCode) Then Return GBRRegion.London
        Return CV247ExtensionModule.Parse(Of GBRRegion)(Me.Region.Replace(" ", "_"))
    End Function

    ''' <summary>
    ''' All three conditions must hold, and the Region text must match exactly and case-sensitively.
    ''' For example, an Australian code with State parsing to NSW and Region "Sydney" gives True,
    ''' while Region "sydney" gives False. The other Australian checks differ only in state and
    ''' city.
    ''' </summary>
    Public Function IsDataCentre_AU_Sydney() As Boolean
        Dim m_isSydney As Boolean = False
        If DirectShowUtils.Instance.IsCountryCode_AUS(Me.CountryCode) AndAlso _
            GetState_AUS() = AUSState.NSW AndAlso Me.Region.Equals("Sydney") Then m_isSydney = True
        Return m_isSydney
    End Function
    Public Function IsDataCentre_AU_Melbourne() As Boolean
        Dim m_isMelbourne As Boolean = False
        If DirectShowUtils.Instance.IsCountryCode_AUS(Me.CountryCode) AndAlso _
            GetState_AUS() = AUSState.VIC AndAlso Me.Region.Equals("Melbourne") Then m_isMelbourne = True
        Return m_isMelbourne
    End Function
    Public Function IsDataCentre_AU_Perth() As Boolean
        Dim m_isPerth As Boolean = False
        If DirectShowUtils.Instance.IsCountryCode_AUS(Me.CountryCode) AndAlso _
            GetState_AUS() = AUSState.WA AndAlso Me.Region.Equals("Perth") Then m_isPerth = True
        Return m_isPerth
    End Function
    Public Function IsDataCentre_AU_Brisbane() As Boolean
        Dim m_isBrisbane As Boolean = False
        If DirectShowUtils.Instance.IsCountryCode_AUS(Me.CountryCode) AndAlso _
            GetState_AUS() = AUSState.QLD AndAlso Me.Region.Equals("Brisbane") Then m_isBrisbane = True
        Return m_isBrisbane
    End Function
    Public Function IsDataCentre_AU_Adelaide() As Boolean
        Dim m_isAdelaide As Boolean = False
        If DirectShowUtils.Instance.IsCountryCode_AUS(Me.CountryCode) AndAlso _
            GetState_AUS() = AUSState.SA AndAlso Me.Region.Equals("Adelaide") Then m_isAdelaide = True
        Return m_isAdelaide
    End Function
    ''' <summary>
    ''' The state must parse to Auckland, while the Region text must be "Waiatarua", not "Auckland".
    ''' </summary>
    Public Function IsDataCentre_NZ_Aukland() As Boolean
        Dim m_isWaiataruaAukland As Boolean = False
        If DirectShowUtils.Instance.IsCountryCode_NZL(Me.CountryCode) AndAlso _
            GetState_NZL() = NZLState.Auckland AndAlso Me.Region.Equals("Waiatarua") Then m_isWaiataruaAukland = True
        Return m_isWaiataruaAukland
    End Function
    ''' <summary>
    ''' The UK checks use only the parsed region enum and compare no Region text. Edinburgh is
    ''' reported for any config whose region parses to Scotland.
    ''' </summary>
    Public Function IsDataCentre_UK_London() As Boolean
        Dim m_isLondon As Boolean = False
        If DirectShowUtils.Instance.IsCountryCode_GBR(Me.CountryCode) AndAlso _
            GetRegion_GBR() = GBRRegion.London Then m_isLondon = True
        Return m_isLondon
    End Function
    Public Function IsDataCentre_UK_Edinburgh() As Boolean
        Dim m_isEdinburgh As Boolean = False
        If DirectShowUtils.Instance.IsCountryCode_GBR(Me.CountryCode) AndAlso _
            GetRegion_GBR() = GBRRegion.Scotland Then m_isEdinburgh = True
        Return m_isEdinburgh
    End Function

    ''' <summary>
    ''' The kind of the tuner whose ID is tunerFriendlyID: DVB-S, DVB-T or DAB. With no such
    ''' tuner, or one of another kind, the default TunerInput value is returned.
    ''' </summary>
    Public Function GetTunerSource(ByVal tunerFriendlyID As Byte) As TunerInput
        ' The three searches set precedence: a tuner with this ID that supports several kinds
        ' reports DVBS over DVBT, and DVBT over DAB.
        Dim m_tunerSource As TunerInput = Nothing
        If Not IsNothing(Me.Tuners.Find(Function(p1) p1.ID = tunerFriendlyID AndAlso p1.SupportDVBS)) Then
            m_tunerSource = TunerInput.DVBS
        ElseIf Not IsNothing(Me.Tuners.Find(Function(p1) p1.ID = tunerFriendlyID AndAlso p1.SupportDVBT)) Then
            m_tunerSource = TunerInput.DVBT
        ElseIf Not IsNothing(Me.Tuners.Find(Function(p1) p1.ID = tunerFriendlyID AndAlso p1.SupportDABT)) Then
            m_tunerSource = TunerInput.DAB
        End If
        Return m_tunerSource
    End Function
End Class
