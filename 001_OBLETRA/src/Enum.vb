Option Strict On
Imports Microsoft.Win32
Imports System.Xml.Serialization

''' <summary>
''' Play, FF and RW are separate bits with Initial as zero, but there is no Flags attribute, so
''' ToString of a combined value prints a number.
''' </summary>
Public Enum FootPedalStatus As Integer
	Initial = 0
	Play = 1
	FF = 2
	RW = 4
End Enum

Public Enum CV247ManagerOutputModes
	ImportOnly = 0
	ImportExport = 1
	ExportOnly = 2
End Enum

Public Enum CV247Services
	Recording
	Subtitle
	EPGReporting
	VideoTranscoding
End Enum

''' <summary>
''' Values run 1 to 16 in drive-letter order starting at D; zero matches no member.
''' </summary>
Public Enum CV247CaptureHDVolume As Integer
	D = 1
	E = 2
	F = 3
	G = 4
	H = 5
	I = 6
	J = 7
	K = 8
	L = 9
	M = 10
	N = 11
	O = 12
	P = 13
	Q = 14
	R = 15
    S = 16
End Enum

Public Enum OSVersionEnum
	Windows7 = 0
	WindowsXP
	WindowsVista
	OtherOS
End Enum

Public Enum SupportedCountry
    AUS
    GBR
	NZL
End Enum

''' <summary>
''' XmlSerializer writes enum members by name, so renaming a member breaks XML already stored.
''' </summary>
<XmlType("ConversionStatus")> _
Public Enum ConversionStatus
	Queuing
	Failure
	Success
	Expired
	' 044's recording queue: a new queue item is Queued (Pending until it is done), then Finished or Failed.
	Queued = Queuing
	Pending = Queuing
	Finished = Success
	Failed = Failure
End Enum

''' <summary>
''' Members are numbered implicitly from 0, so inserting one shifts the value of every later member.
''' </summary>
Public Enum ConversionType
	SUB2SRT
	TS2SUB
	TS2SRT
    WTV2SUB
    WTV2SRT
    WTV2MP4    ''add wtv2mp4 job type
	TSIndexing
	EPG
End Enum

Public Enum TunerActions
	IDLE
	START_PREVIEW
	STOP_PREVIEW
	START_RENDER

	''Tuner
	START_CAPTURE_MANUAL
	START_CAPTURE_SCHEDULE
	START_247_CAPTURE
	START_SCAN_Channel

	START_RELOCATE_DVR_FOLDER

	STOP_CAPTURE

	ADD_EXTERNAL_VIDEO

	DISPOSE_GRAPH

	''MCE
	Capture

	' 044's recording service: the commands of its work threads, and the queue actions it acts on
	DVBT_SCAN = START_SCAN_Channel
	PREVIEW = START_PREVIEW
	MANUAL_RECORDING = START_CAPTURE_MANUAL
	SCHEDULED_RECORDING = START_CAPTURE_SCHEDULE
	STOP_CURRENT_TUNER_CAPTURE = STOP_CAPTURE
	CLOSE_GRAPH_ENGINE = DISPOSE_GRAPH
	RESTART_CAPTURE = 13
	Delete = 14
	Restart = 15
	Remove = 16
	Wake = 17

	' 055's recorder UI: the requests it writes into the action files
	TunerWork_Unknown = IDLE
	TunerWork_PreviewStartRequested = START_PREVIEW
	TunerWork_PreviewStopRequested = STOP_PREVIEW
	TunerWork_RenderSBESource = START_RENDER
	TunerWork_CaptureStartRequested = START_CAPTURE_MANUAL
	TunerWork_ScheduleCaptureStartRequested = START_CAPTURE_SCHEDULE
	TunerWork_CaptureStopRequested = STOP_CAPTURE
	TunerWork_ScanDVBTDeviceRequested = START_SCAN_Channel
	AddedFromExternal = ADD_EXTERNAL_VIDEO
	Record = START_CAPTURE_SCHEDULE
	TunerWork_PreviewExternalStart = 18
	START_CAPTURE_SCHEDULE_NOW = 19
	DVRService_Stop = 20
End Enum

''' <summary>
''' XmlType sets the XML type name, and members are written by name.
''' </summary>
<XmlType("TunerWorkStates")> _
Public Enum TunerWorkStates As Integer
	IDLE = 0
	TUNER_FAILED = 1
	PREVIEW_STARTED = 2
	SCHEDULE_ADDED = 3
	SCHEDULE_CAPTURE_TIMER_STARTED = 4
	SCHEDULE_CAPTURE_INIT = 5
	SCHEDULE_CAPTURE_STARTED = 6
	MANUAL_CAPTURE_STARTED = 7
	CAPTURE_STOPPED = 8
	CAPTURE_DELETED = 9
	DVBT_SCAN_STARTED = 10
	DVBT_SCAN_SUCCEEDED = 11
	DVBT_SCAN_FAILED = 12
	GRAPH_DISPOSED = 13
	GRAPH_DISPOSED_DEL = 14
	LOW_HD_SPACE = 15

	' 044's work threads (their state in memory) and its controller
	None = 16
	StartRecordingRequestReceived = 17
	TaskScheduled = SCHEDULE_CAPTURE_TIMER_STARTED
	WaitingForDTTProgram = SCHEDULE_CAPTURE_INIT
	Recording = SCHEDULE_CAPTURE_STARTED
	ManualRecording = MANUAL_CAPTURE_STARTED
	PreviewStarted = PREVIEW_STARTED
	ScanStarted = DVBT_SCAN_STARTED
	CaptureStopped = CAPTURE_STOPPED
	CaptureGraphDisposed = GRAPH_DISPOSED
	HDDiskSpaceLow = LOW_HD_SPACE
	STATE_STOPPED = CAPTURE_STOPPED
	STATE_ERROR = IDLE
	STATE_PROCESSING = 18
	STATE_THREAD_ENDED = 19
	STATE_FINISHED = 20

	' 055's recorder UI and the recorder's reports in the action files
	TunerIdle = IDLE
	TuningDVBTStart = DVBT_SCAN_STARTED
	TUNER_STATUS_NO_WORK_ITEM = IDLE
	TUNER_STATUS_FAILURE = TUNER_FAILED
	TUNER_STATUS_START_SCAN_DVBT = DVBT_SCAN_STARTED
	TUNER_STATUS_FINISH_SCAN_DVBT = DVBT_SCAN_SUCCEEDED
	TUNER_STATUS_SCAN_DVBT_NO_SIGNAL = DVBT_SCAN_FAILED
	TUNER_STATUS_START_SCHEDULE_ITEM_CAPTURING = SCHEDULE_CAPTURE_INIT
	TUNER_STATUS_START_MANUAL_ITEM_CAPTURING = SCHEDULE_CAPTURE_STARTED
	TUNER_STATUS_NEW_OUTPUTFILE_REJECTED = GRAPH_DISPOSED
	TUNER_STATUS_NEW_OUTPUTFILE_REJECT_NEED_FILE_DELETION = GRAPH_DISPOSED_DEL
	TUNER_STATUS_VALID_SBE_PROFILE = 21
	TUNER_STATUS_VALID_OUTPUT_FILE = 22
	TUNER_STATUS_INTERRUPTED = 23
	TUNER_STATUS_READY_TO_CAPTURE = 24
	Moved = 25
End Enum

Public Enum AUSState As Integer
	NSW
	ACT
	WA
	QLD
	VIC
	SA
	TAS
	NT
End Enum

Public Enum NZLState As Integer
	Auckland
	Waikato
	Tauranga
	Hawkes_Bay
	Manawatu
	Wellington
	Christchurch
	Dunedin
End Enum

Public Enum GBRRegion As Integer
	Northern_Ireland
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

''' <summary>
''' Only Other is numbered explicitly; the rest follow from 1 in order, so keep new events at the
''' end to keep existing numbers.
''' </summary>
Public Enum CV247Events As Integer
	'Other will be for all events that do not fall into any defined category. E.g External process
	Other = 0
	'Service events
	RecordingServiceRunning
	RecordingServiceStopped
	EPGReportingServiceRunning
	EPGReportingServiceStopped
	SubtitleServiceRunning
	SubtitleServiceStopped
	'Task/Process failure events
	ChannelRecordingFailedToStart
	ChannelRecordingFailedToStop
	ChannelEPGDataFailedToDownload
	ChannelRecordingMetaDataChanged
	EPGServiceFatalError
	EPGReportingFailed
	EPGServiceStoppedWorking
	NowNextEPGUpdateNotRespond
	EPGResidualListTooBig
	EPGSchedulerNotExit
	'Task/Process Abnormality
	LowDVBTReception
	ZeroDVBTReception
	RecordingFileStoppedToGrow
	MissingEPG
	MissingEPGNetworkError
    EPGReportingDuplicate
    DiskIOError
	'No event; numbered apart so the events above keep their values
	None = -1
End Enum

Public Enum ScheduleTimerType
	SingleEvent = 0
	MultipleEvent_Daily
End Enum

''' <summary>
''' The XML type name is FileUpdater, not the enum's own name.
''' </summary>
<XmlType("FileUpdater")> _
Public Enum DVR_STAKEHOLDER
	DVR_SERVICE
	DVR_SUB_PROCESS
	DVR_CLIENT
	' the recording service writing a tuner's action file (044), the user in the recorder UI (055)
	TUNER_STAKEHOLDER = DVR_SERVICE
	DVR_HUMAN_USER = DVR_CLIENT
End Enum

Public Enum RecordingEvents
	Start
	[Stop]
	TimeServerSync
End Enum

''' <summary>
''' Serialized by member name under the XML type name Cloud247DataCentre.
''' </summary>
<XmlType("Cloud247DataCentre")> _
Public Enum Cloud247DataCentre
	SYD
	MEL
	PER
	BNE
	ADL
	AKL
	LDN
	EDI
End Enum

Public Enum TimeServerSyncStates
    SYNC_NONE
    SYNC_RECENTLY
    SYNC_DONE
    SYNC_ERROR
End Enum

Namespace Utility
Public Enum AppSrc
	CV247Installer
	CV247Upgrader
	CV247ConfigTool
	CV247RecordService
End Enum

Public Enum TimeServerTypes As Integer
	[Global] = 0
	UserDefined = 1
	WAN_ADDC = 2
	LAN_ADDC = 3
	NO_SYNC = 4
End Enum
End Namespace
