' Keeps a list of tuner settings that can be serialized to XML, one entry per tuner, and answers
' questions about what each tuner is doing. Each Tuner entry holds channel identifiers, start and
' stop times, a requested Action and a reported Status. Its predicate methods combine Action,
' Status and the current clock to place the tuner in a preview, manual or scheduled capture,
' channel scan or external-video flow. Times are stored as strings and parsed again on every
' check. The outer class wraps a List and passes each collection operation straight to it.
Imports OBLETRA.Utility

<Serializable()> _
Public Class TunerConfig
    Implements ICollection(Of Tuner)

    ''' <summary>
    ''' One tuner's settings and state. Simple values are written as XML attributes and the rest as
    ''' child elements. Entries compare by ID, so sorting the outer list puts them in ascending ID
    ''' order.
    ''' </summary>
    <Serializable()> _
    <System.Xml.Serialization.XmlType(TypeName:="Tuner")> _
    Public Class Tuner
        Implements IComparable(Of Tuner)

#Region " Properties "

        ''' <summary>
        ''' The XML type unsignedByte matches the Byte property, so IDs run from 0 to 255. The
        ''' collection's IsEqual finds the matching entry at position ID - 1, which treats IDs as
        ''' 1-based.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute(AttributeName:="ID", DataType:="unsignedByte")> _
        Public Property ID() As Byte = 0

        <System.Xml.Serialization.XmlAttributeAttribute(AttributeName:="SubChannel", DataType:="string")> _
        Public Property SubChannel() As String = String.Empty

        <System.Xml.Serialization.XmlAttributeAttribute(AttributeName:="Frequency", DataType:="int")> _
        Public Property Frequency() As Integer = 0

        <System.Xml.Serialization.XmlAttributeAttribute(AttributeName:="ONID", DataType:="int")> _
        Public Property ONID() As Integer = 0

        <System.Xml.Serialization.XmlAttributeAttribute(AttributeName:="TSID", DataType:="int")> _
        Public Property TSID() As Integer = 0

        <System.Xml.Serialization.XmlAttributeAttribute(AttributeName:="SID", DataType:="int")> _
        Public Property SID() As Integer = 0

        <System.Xml.Serialization.XmlAttributeAttribute(AttributeName:="VideoID", DataType:="int")> _
        Public Property VideoID() As Integer = 0

        <System.Xml.Serialization.XmlAttributeAttribute(AttributeName:="AudioID", DataType:="int")> _
        Public Property AudioID() As Integer = 0

        <System.Xml.Serialization.XmlElement(ElementName:="StartTime", DataType:="string")> _
        Public Property StartTime() As String = CV247Utility.Instance().GetDateTimeMinValueIn24hrs()

        <System.Xml.Serialization.XmlElement(ElementName:="StartTimeActual", DataType:="string")> _
        Public Property StartTimeActual() As String = CV247Utility.Instance().GetDateTimeMinValueIn24hrs()

        <System.Xml.Serialization.XmlElement(ElementName:="StopTime", DataType:="string")> _
        Public Property StopTime() As String = CV247Utility.Instance().GetDateTimeMinValueIn24hrs()

        <System.Xml.Serialization.XmlElement(ElementName:="Action")> _
        Public Property Action() As TunerActions = TunerActions.IDLE

        <System.Xml.Serialization.XmlElement(ElementName:="VideoSource")> _
        Public Property VideoSource() As CaptureAndConvert.TunerInput = CaptureAndConvert.TunerInput.ID1_DVBT

        <System.Xml.Serialization.XmlElement(ElementName:="SBEProfile", DataType:="string")> _
        Public Property SBEProfile() As String = String.Empty

        <System.Xml.Serialization.XmlElement(ElementName:="OutputFile", DataType:="string")> _
        Public Property OutputFile() As String = String.Empty

        <System.Xml.Serialization.XmlElement(ElementName:="Title", DataType:="string")> _
        Public Property Title() As String = String.Empty

        <System.Xml.Serialization.XmlElement(ElementName:="Status")> _
        Public Property Status() As TunerWorkStates = TunerWorkStates.IDLE

        <System.Xml.Serialization.XmlElement(ElementName:="EPGScan", DataType:="boolean")> _
        Public Property EPGScan() As Boolean = True

        <System.Xml.Serialization.XmlElement(ElementName:="EPGReport", DataType:="boolean")> _
        Public Property EPGReport() As Boolean = True

        <System.Xml.Serialization.XmlElement(ElementName:="LiveStreamPort", DataType:="string")> _
        Public Property LiveStreamPort() As String = String.Empty

        <System.Xml.Serialization.XmlElement(ElementName:="RecordingFolderShare", DataType:="string")> _
        Public Property RecordingFolderShare() As String = String.Empty

        <System.Xml.Serialization.XmlElement(ElementName:="LiveStreamingMode")> _
        Public Property LiveStreamingMode() As CaptureAndConvert.LiveStreamingModes = CaptureAndConvert.LiveStreamingModes.SkyPE

        <System.Xml.Serialization.XmlElement(ElementName:="LiveStreamingQuality")> _
        Public Property LiveStreamingQuality() As CaptureAndConvert.LiveStreamingQuality = CaptureAndConvert.LiveStreamingQuality.Regular

        <System.Xml.Serialization.XmlElement(ElementName:="RecordingEnabled")> _
        Public Property RecordingEnabled() As Boolean = True

#End Region

#Region " Methods "
        ''' <summary>
        ''' Compares only Action, VideoSource, the four tuning values and the parsed start time. ID,
        ''' SubChannel, stop time and Status are ignored. List.Contains, IndexOf and Remove in the
        ''' outer class go through this method, so two entries with different IDs can match each
        ''' other.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            'Check for null and type.
            If obj Is Nothing OrElse Not TypeOf obj Is Tuner Then
                Return False
            Else
                Dim p As Tuner = DirectCast(obj, Tuner)
                ' The start times are compared as parsed dates, so two different strings that
                ' parse to the same moment count as equal.
                Return (Action = p.Action) AndAlso _
                       (VideoSource = p.VideoSource) AndAlso _
                       (Frequency = p.Frequency) AndAlso _
                       (ONID = p.ONID) AndAlso _
                       (TSID = p.TSID) AndAlso _
                       (SID = p.SID) AndAlso _
                       (StartTimeValue() = p.StartTimeValue())
            End If
        End Function
        ''' <summary>
        ''' Orders entries by ID only. The parameterless Sort in the outer class relies on this.
        ''' </summary>
        Public Function CompareTo(ByVal other As Tuner) As Integer Implements IComparable(Of Tuner).CompareTo
            Return Comparer.Default.Compare(Me.ID, other.ID)
        End Function
        Public Function StartTimeValue() As Date
            Return CV247Utility.Instance().ParseDate(StartTime, False)
        End Function
        Public Function StartTimeActualValue() As Date
            Return CV247Utility.Instance().ParseDate(StartTimeActual, False)
        End Function
        Public Function StopTimeValue() As Date
            Return CV247Utility.Instance().ParseDate(StopTime, False)
        End Function

        ''' <summary>
        ''' Builds a multi-line dump with each label padded to 20 characters. A label longer than
        ''' that, such as the last one, is not cut and just runs into its value. The streaming mode,
        ''' quality and recording-enabled flag are left out.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim labelWidth As Integer = 20
            Return "Tuner ID:".PadRight(labelWidth) & ID & vbCrLf & _
            "Action:".PadRight(labelWidth) & Action.ToString() & vbCrLf & _
            "SunChannel:".PadRight(labelWidth) & SubChannel & vbCrLf & _
            "Frequency:".PadRight(labelWidth) & Frequency.ToString() & vbCrLf & _
            "ONID:".PadRight(labelWidth) & ONID.ToString() & vbCrLf & _
            "TSID:".PadRight(labelWidth) & TSID.ToString() & vbCrLf & _
            "SID:".PadRight(labelWidth) & SID.ToString() & vbCrLf & _
            "VideoID:".PadRight(labelWidth) & VideoID.ToString() & vbCrLf & _
            "AudioID:".PadRight(labelWidth) & AudioID.ToString() & vbCrLf & _
            "StartTime:".PadRight(labelWidth) & StartTime & vbCrLf & _
            "StartTimeActual:".PadRight(labelWidth) & StartTimeActual & vbCrLf & _
            "StopTime:".PadRight(labelWidth) & StopTime & vbCrLf & _
            "SBEProfile:".PadRight(labelWidth) & SBEProfile & vbCrLf & _
            "OutputFile:".PadRight(labelWidth) & OutputFile & vbCrLf & _
            "Title:".PadRight(labelWidth) & Title & vbCrLf & _
            "Status:".PadRight(labelWidth) & Status.ToString() & vbCrLf & _
            "EPGScan:".PadRight(labelWidth) & EPGScan.ToString() & vbCrLf & _
            "EPGReport:".PadRight(labelWidth) & EPGReport.ToString() & vbCrLf & _
            "LiveStreamPort:".PadRight(labelWidth) & LiveStreamPort.ToString() & vbCrLf & _
            "RecordingFolderShare:".PadRight(labelWidth) & RecordingFolderShare
        End Function
        ''' <summary>
        ''' A stricter match than Equals. It also checks SubChannel, VideoID, AudioID and the stop
        ''' time, and it compares the time strings as text rather than as parsed dates. The outer
        ''' IsEqual uses it to decide whether two configurations differ.
        ''' </summary>
        Public Function IsEqual(ByVal m_tuner As Tuner) As Boolean
            If IsNothing(m_tuner) Then
                Return False
            End If

            Return m_tuner.Action = Action AndAlso _
                   m_tuner.VideoSource = VideoSource AndAlso _
                   m_tuner.SubChannel.Equals(SubChannel) AndAlso _
                   m_tuner.Frequency = Frequency AndAlso _
                   m_tuner.ONID = ONID AndAlso _
                   m_tuner.TSID = TSID AndAlso _
                   m_tuner.SID = SID AndAlso _
                   m_tuner.VideoID = VideoID AndAlso _
                   m_tuner.AudioID = AudioID AndAlso _
                   m_tuner.StartTime.Equals(StartTime) AndAlso _
                   m_tuner.StopTime.Equals(StopTime)
        End Function
        ''' <summary>
        ''' True only when all four tuning identifiers match, whatever the Action or Status.
        ''' </summary>
        Public Function IsSameChannel(ByVal m_frequency As Integer, ByVal m_onid As Integer, ByVal m_tsid As Integer, ByVal m_sid As Integer) As Boolean
            Return Frequency = m_frequency AndAlso ONID = m_onid AndAlso ONID = m_onid AndAlso TSID = m_tsid AndAlso SID = m_sid
        End Function
        ''' <summary>
        ''' The profile string must be non-empty. Several started and ready checks below depend on
        ''' this.
        ''' </summary>
        Public Function IsValidSBEProfile() As Boolean
            Return Not SBEProfile.Equals(String.Empty)
        End Function
        Public Function IsValidOutputFile() As Boolean
            Return Not String.IsNullOrEmpty(OutputFile)
        End Function

        Public Function IsValidVideoTitle() As Boolean
            Return Not String.IsNullOrEmpty(Title)
        End Function
        Public Function IsInputExternal() As Boolean
            Return IsComposite(VideoSource)
        End Function
        Public Function SupportDVBT() As Boolean
            Return IsDVBT(VideoSource)
        End Function
        Public Function SupportDVBS() As Boolean
            Return IsDVBS(VideoSource)
        End Function
        Public Function SupportDABT() As Boolean
            Return IsDABT(VideoSource)
        End Function

        ' for DVRGUI display only
        Public Function IsTunerStatus_TUNER_FAILED() As Boolean
            Return Status = TunerWorkStates.TUNER_FAILED
        End Function
        ' for DVRGUI display only
        Public Function IsTunerStatus_LOW_HD_SPACE() As Boolean
            Return Status = TunerWorkStates.LOW_HD_SPACE
        End Function
        ' for DVRGUI display only
        Public Function IsTunerAction_START_PREVIEW() As Boolean
            Return Action = TunerActions.START_PREVIEW
        End Function
        ' for DVRGUI display only
        Public Function IsTunerAction_STOP_PREVIEW() As Boolean
            Return Action = TunerActions.STOP_PREVIEW
        End Function
        ''' <summary>
        ''' Counts only once Status has returned to IDLE, so a stop that has been requested but not
        ''' finished reads False.
        ''' </summary>
        Public Function IsTunerAction_STOP_CAPTURE() As Boolean
            Return Action = TunerActions.STOP_CAPTURE AndAlso Status = TunerWorkStates.IDLE
        End Function
        Public Function IsTunerAction_ADD_EXTERNAL_VIDEO() As Boolean
            Return Action = TunerActions.ADD_EXTERNAL_VIDEO AndAlso Status = TunerWorkStates.IDLE
        End Function
        Public Function IsTunerAction_START_CAPTURE_SCHEDULE() As Boolean
            Return Action = TunerActions.START_CAPTURE_SCHEDULE
        End Function
        Public Function IsTunerScheduleCapturingInitialised() As Boolean
            'Schedule Capturing Step2.1: Initialised
            Return Action = TunerActions.START_CAPTURE_SCHEDULE AndAlso Status = TunerWorkStates.SCHEDULE_CAPTURE_INIT
        End Function
        ''' <summary>
        ''' Both time bounds are strict. With a start of 20:00:00 and a stop of 21:00:00, the result
        ''' is True only strictly between those two moments.
        ''' </summary>
        Public Function IsTunerScheduleCapturingStarted() As Boolean
            'Schedule Capturing Step2.2: Started
            'Manual Capturing Step2.2: Started
            If Action = TunerActions.START_CAPTURE_SCHEDULE AndAlso Status = TunerWorkStates.SCHEDULE_CAPTURE_STARTED AndAlso IsValidSBEProfile() Then
                If StartTimeActualValue = Date.MinValue Then ' This is to handle compatibility when some cv247SvrCS module has not been updated. 
                    Return StartTimeValue() < Now AndAlso Now < StopTimeValue()
                Else
                    Return StartTimeActualValue() < Now AndAlso Now < StopTimeValue()
                End If
            Else
                Return False
            End If
        End Function
        Public Function IsTunerPreviewingStarted() As Boolean
            'Previewing Capturing Step2.2: Started
            Return IsTunerAction_START_PREVIEW() AndAlso Status = TunerWorkStates.PREVIEW_STARTED
        End Function
        ''' <summary>
        ''' Unlike the scheduled check, there is no stop-time bound here. The capture only needs to
        ''' have begun.
        ''' </summary>
        Public Function IsTunerManualCapturingStarted() As Boolean
            'Manual Capturing Step2.2: Started 
            Return Action = TunerActions.START_CAPTURE_MANUAL AndAlso Status = TunerWorkStates.MANUAL_CAPTURE_STARTED AndAlso IsValidSBEProfile() AndAlso StartTimeActualValue() < Now
        End Function
        ''' <summary>
        ''' The 5-second rule is measured from the scheduled StartTime, not StartTimeActual. A start
        ''' of 10:00:00 gives False at 10:00:04 and True from 10:00:05.
        ''' </summary>
        Public Function CanScheduledCapturingBeStopped() As Boolean
            'The schedule captering can be stopped by an user after 5 seconds.
            'Only Schedule Capturing Step2.2: Started can be stopped by user.
            'Only manual capturing which has been started also can be stopped by user.
            If IsTunerScheduleCapturingStarted() Then
                Return New TimeSpan(Now.Ticks - StartTimeValue.Ticks).TotalSeconds >= 5
            Else
                Return False
            End If
        End Function
        ''' <summary>
        ''' Applies only before the start. A start 20 seconds away gives True, 45 seconds away gives
        ''' False, and once the start has passed the result is False.
        ''' </summary>
        Public Function IsTunerScheduleCapturingStartSoon() As Boolean
            'Schedule Capturing Step2.1: Initialised
            'It will start in less than 30 seconds.
            If Action = TunerActions.START_CAPTURE_SCHEDULE AndAlso Now < StartTimeValue() Then
                Return New TimeSpan(StartTimeValue.Ticks - Now.Ticks).TotalSeconds < 30
            Else
                Return False
            End If
        End Function
        ''' <summary>
        ''' Same test as the one above with a 60-minute window. A start 59 minutes away is True and
        ''' 61 minutes away is False.
        ''' </summary>
        Public Function IsTunerScheduleCapturingStartInAHour() As Boolean
            'Schedule Capturing Step2.1: Initialised
            'It will start in one hour.
            If Action = TunerActions.START_CAPTURE_SCHEDULE AndAlso Now < StartTimeValue() Then
                Return New TimeSpan(StartTimeValue.Ticks - Now.Ticks).TotalMinutes < 60
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' The three excluded statuses mark a capture that has already ended, so only a live or
        ''' initialising capture within 30 seconds of its start qualifies. Example: start 12:00:00,
        ''' now 12:00:25 gives True, and now 12:00:31 gives False.
        ''' </summary>
        Public Function IsTunerScheduleCapturingJustStarted() As Boolean
            'Schedule Capturing Step2.2: Started
            'It has just been started not more than 30 seconds.
            If Action = TunerActions.START_CAPTURE_SCHEDULE AndAlso _
            Not (Status = TunerWorkStates.CAPTURE_STOPPED OrElse _
                 Status = TunerWorkStates.GRAPH_DISPOSED OrElse _
                 Status = TunerWorkStates.CAPTURE_DELETED) AndAlso _
            StartTimeValue() <= Now Then
                Return New TimeSpan(Now.Ticks - StartTimeValue.Ticks).TotalSeconds < 30
            Else
                Return False
            End If
        End Function
        ''' <summary>
        ''' A manual or scheduled capture counts as finished when it has reached an end status and
        ''' has an output file. LOW_HD_SPACE counts as an end status.
        ''' </summary>
        Public Function IsTunerCapturingDone() As Boolean
            If (Action = TunerActions.START_CAPTURE_MANUAL OrElse _
                Action = TunerActions.START_CAPTURE_SCHEDULE) AndAlso _
                (Status = TunerWorkStates.CAPTURE_STOPPED OrElse _
                 Status = TunerWorkStates.CAPTURE_DELETED OrElse _
                 Status = TunerWorkStates.GRAPH_DISPOSED OrElse _
                 Status = TunerWorkStates.LOW_HD_SPACE) AndAlso _
                IsValidOutputFile() Then
                Return True
            Else
                Return False
            End If
        End Function
        ''' <summary>
        ''' Same as IsTunerCapturingDone except that CAPTURE_DELETED does not count, so a recording
        ''' whose file was deleted is left out.
        ''' </summary>
        Public Function IsTunerCapturingDoneExceptDeleted() As Boolean
            If (Action = TunerActions.START_CAPTURE_MANUAL OrElse _
                Action = TunerActions.START_CAPTURE_SCHEDULE) AndAlso _
                (Status = TunerWorkStates.CAPTURE_STOPPED OrElse _
                 Status = TunerWorkStates.GRAPH_DISPOSED OrElse _
                 Status = TunerWorkStates.LOW_HD_SPACE) AndAlso _
                IsValidOutputFile() Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Function IsScanDVBTIntheMiddle() As Boolean
            Return IsScanDVBT() AndAlso Status = TunerWorkStates.DVBT_SCAN_STARTED
        End Function
        Public Function IsScanDVBT() As Boolean
            Return Action = TunerActions.START_SCAN_Channel
        End Function
        ''' <summary>
        ''' The failed branch does not check Action, so any entry with DVBT_SCAN_FAILED counts as
        ''' done.
        ''' </summary>
        Public Function IsScanDVBTDone() As Boolean
            Return IsScanDVBTSucceeded() OrElse Status = TunerWorkStates.DVBT_SCAN_FAILED
        End Function
        Public Function IsScanDVBTSucceeded() As Boolean
            Return IsScanDVBT() AndAlso Status = TunerWorkStates.DVBT_SCAN_SUCCEEDED
        End Function
        Public Function IsExternalItem() As Boolean
            Return Action = TunerActions.ADD_EXTERNAL_VIDEO
        End Function
        Public Function IsSBEContentRecording() As Boolean
            Return Action = TunerActions.START_CAPTURE_MANUAL OrElse _
                   Action = TunerActions.START_CAPTURE_SCHEDULE
        End Function
        ''' <summary>
        ''' Any span under 5 seconds is too short, and a stop time before the start time always is.
        ''' Example: 20:00:00 to 20:00:03 gives 3 seconds, which returns True.
        ''' </summary>
        Public Function IsCaptureDurationTooShort() As Boolean
            If StopTimeValue() >= StartTimeValue() Then
                Return New TimeSpan(StopTimeValue.Ticks - StartTimeValue.Ticks).TotalSeconds < 5
            Else
                Return True
            End If
        End Function
        ''' <summary>
        ''' Adds a 5-second margin, so a scheduled start 3 seconds from now already counts as
        ''' expired. Every Action other than START_CAPTURE_SCHEDULE returns False.
        ''' </summary>
        Public Function IsScheduleStartTimeExpired() As Boolean
            Dim fiveSecondsInFuture As Date = Now.AddSeconds(5)
            If Action = TunerActions.START_CAPTURE_SCHEDULE Then
                Return StartTimeValue() < fiveSecondsInFuture
            Else
                Return False
            End If
        End Function
        ''' <summary>
        ''' Requires an SBE profile plus one of five statuses: preview, manual or scheduled capture
        ''' started, capture stopped, or capture deleted. Stopped and deleted recordings can
        ''' therefore still be rendered.
        ''' </summary>
        Public Function IsTunerReadyForRender() As Boolean
            If IsValidSBEProfile Then
                If Status = TunerWorkStates.PREVIEW_STARTED OrElse _
                   Status = TunerWorkStates.MANUAL_CAPTURE_STARTED OrElse _
                   Status = TunerWorkStates.SCHEDULE_CAPTURE_STARTED OrElse _
                   Status = TunerWorkStates.CAPTURE_STOPPED OrElse _
                   Status = TunerWorkStates.CAPTURE_DELETED Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Function
        ''' <summary>
        ''' Action is not checked. Any entry with a deleted status and an output file matches.
        ''' </summary>
        Public Function IsTunerRecordingDeleted() As Boolean
            Return (Status = TunerWorkStates.CAPTURE_DELETED OrElse _
            Status = TunerWorkStates.GRAPH_DISPOSED_DEL) AndAlso _
            IsValidOutputFile()
        End Function
        Public Function IsTunerRecordingEnabled() As Boolean
            Return RecordingEnabled
        End Function
        Public Function GetDVRStep2VideoDescription() As String
            ' An empty Title adds nothing, and a non-empty one adds " (Title)". Example: "clip.ts
            ' - External (News)".
            Return GetOutputFileDescription() & If(Title.Equals(String.Empty), Title, " (" & Title & ")")
        End Function
        ''' <summary>
        ''' External items show only the file name. Other entries show "Composite" or the
        ''' SubChannel, then the actual start and the stop time in 12-hour, day/month/year form.
        ''' </summary>
        Public Function GetOutputFileDescription() As String
            If IsExternalItem() Then
                Return IO.Path.GetFileName(OutputFile) & " - External"
            Else
                Return String.Format("{0}, {1} to {2}", _
                                     If(IsComposite(VideoSource), "Composite", SubChannel), _
                                     StartTimeActualValue.ToString("hh:mm:ss tt dd/MM/yyyy"), _
                                     StopTimeValue.ToString("hh:mm:ss tt dd/MM/yyyy"))
            End If
        End Function
        ''' <summary>
        ''' True when the stop time is not after the start time, which is how an overnight recording
        ''' looks when times wrap past midnight. Equal times also count.
        ''' </summary>
        Public Function IsRecordingTimespanCrossingMidnightPoint() As Boolean
            Return StartTimeValue() >= StopTimeValue()
        End Function
#End Region

    End Class

#Region " Constructors "

    ''' <summary>
    ''' Creating the list here means the collection members never meet a Nothing list unless a
    ''' subclass replaces it.
    ''' </summary>
    Public Sub New()
        TunerList = New List(Of Tuner)
    End Sub

#End Region

#Region " Fields "

    ''' <summary>
    ''' The storage behind every collection member. It is protected so subclasses can reach it
    ''' directly.
    ''' </summary>
    Protected Property TunerList() As List(Of Tuner)

#End Region

#Region " Properties "

    ''' <summary>
    ''' Indexes by position, not by tuner ID. An index outside 0 to Count - 1 throws, as List does.
    ''' </summary>
    Default Public Overloads Property Item(ByVal index As Integer) As Tuner
        Get
            Return TunerList(index)
        End Get
        Set(ByVal value As Tuner)
            TunerList(index) = value
        End Set
    End Property

#End Region

#Region " Methods "
    ''' <summary>
    ''' Returns the first match, or Nothing when no entry matches.
    ''' </summary>
    Public Overloads Function Find(ByVal match As Predicate(Of Tuner)) As Tuner
        Return TunerList.Find(match)
    End Function
    ''' <summary>
    ''' Returns a new list that is empty when nothing matches. Changes to it do not affect this
    ''' collection.
    ''' </summary>
    Public Overloads Function FindAll(ByVal match As Predicate(Of Tuner)) As List(Of Tuner)
        Return TunerList.FindAll(match)
    End Function
    Public ReadOnly Property Count() As Integer Implements System.Collections.Generic.ICollection(Of Tuner).Count
        Get
            Return TunerList.Count
        End Get
    End Property

    Public ReadOnly Property IsReadOnly() As Boolean Implements System.Collections.Generic.ICollection(Of Tuner).IsReadOnly
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Matches through Tuner.Equals, so it can return the position of a different entry that shares
    ''' the same channel, action, source and start time.
    ''' </summary>
    Public Overloads Function IndexOf(ByVal item As Tuner) As Integer
        Return TunerList.IndexOf(item)
    End Function
    ''' <summary>
    ''' Lets callers order entries by something other than the default ID order.
    ''' </summary>
    Public Overloads Sub Sort(ByVal comparer As System.Collections.Generic.IComparer(Of Tuner))
        TunerList.Sort(comparer)
    End Sub
    Public Overloads Sub Sort()
        TunerList.Sort()
    End Sub
    ''' <summary>
    ''' Each tuner in the argument is checked against this list's entry at position ID - 1, so both
    ''' lists must be ordered so that ID 1 sits at index 0. Example: the argument's tuner 3 is
    ''' compared with TunerList(2). Only entries present in the argument are visited.
    ''' </summary>
    Public Function IsEqual(ByVal m_cv247Config As TunerConfig) As Boolean
        If IsNothing(m_cv247Config) Then
            Return False
        Else
            For Each m_tuner In m_cv247Config
                If Not m_tuner.IsEqual(TunerList(m_tuner.ID - 1)) Then
                    Return False
                End If
            Next
            Return True
        End If
    End Function

    ''' <summary>
    ''' Adds duplicates without any check and does not keep the list sorted. Call Sort() to restore
    ''' ID order.
    ''' </summary>
    Public Sub Add(ByVal item As Tuner) Implements System.Collections.Generic.ICollection(Of Tuner).Add
        TunerList.Add(item)
    End Sub

    Public Sub Clear() Implements System.Collections.Generic.ICollection(Of Tuner).Clear
        TunerList.Clear()
    End Sub

    ''' <summary>
    ''' Matching uses Tuner.Equals, not IsEqual.
    ''' </summary>
    Public Function Contains(ByVal item As Tuner) As Boolean Implements System.Collections.Generic.ICollection(Of Tuner).Contains
        Return TunerList.Contains(item)
    End Function

    Public Sub CopyTo(ByVal array() As Tuner, ByVal arrayIndex As Integer) Implements System.Collections.Generic.ICollection(Of Tuner).CopyTo
        TunerList.CopyTo(array, arrayIndex)
    End Sub

    ''' <summary>
    ''' Removes the first entry that Tuner.Equals matches, which is not necessarily the same
    ''' instance.
    ''' </summary>
    Public Function Remove(ByVal item As Tuner) As Boolean Implements System.Collections.Generic.ICollection(Of Tuner).Remove
        Return TunerList.Remove(item)
    End Function
    ''' <summary>
    ''' Returns how many entries were removed, which is 0 when none match.
    ''' </summary>
    Public Overloads Function RemoveAll(ByVal match As Predicate(Of Tuner)) As Integer
        Return TunerList.RemoveAll(match)
    End Function

    ''' <summary>
    ''' Enumerates the list in its current order. Changing the list during a For Each makes the
    ''' enumerator throw, as List does.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of Tuner) Implements System.Collections.Generic.IEnumerable(Of Tuner).GetEnumerator
        Return TunerList.GetEnumerator()
    End Function
    Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return TunerList.GetEnumerator()
    End Function
#End Region

End Class
