' Holds the editor's fixed settings: the log file name and size limit, default counts and
' intervals, update frequencies, and playback, navigation and foot-pedal delay values. CvLog reads
' the log name and size limit. Each MAX/MIN/NORMAL group gives bounds with a default between them.
Option Explicit On
Option Strict On
Option Infer Off

Class CvConstants
    ' Log file
    Friend Const EDITOR_LOG_NAME As String = "DorvoVelLog.txt"
    ''' <summary>
    ''' "HH" is the 24-hour hour, so morning and evening times print differently without an
    ''' AM/PM marker.
    ''' </summary>
    Friend Const TIME_STAMP_FORMAT As String = "HH:mm:ss.fff"
    ''' <summary>
    ''' 1 * 1024 * 1024 = 1,048,576 bytes. CleanUpLog deletes the log only when its length is
    ''' strictly greater than this.
    ''' </summary>
    Friend Const MAX_LOG_FILE_SIZE As Long = 1 * 1024 * 1024         ' 1024 KB

    Friend Const DEFAULT_MAX_NUM_RECENT_OPENED_MOVIES As Integer = 6

    Friend Const TRACKBAR_UPDATE_FREQUENCY As Long = 61
    Friend Const TRACKBAR_NAVIGATION_SMALL_CHANGES As Long = 200                ' 0.02 sec
    ''' <summary>
    ''' The trailing comments make one unit 0.1 ms: 200 is 0.02 s, and 30000 is 3 s. The ^ operator
    ''' yields a Double, so Option Strict needs CLng here.
    ''' </summary>
    Friend Const TRACKBAR_NAVIGATION_LARGE_CHANGES As Long = CLng(3 * 10 ^ 4)   ' 3 sec

    Friend Const DATAGRIDVIEW_UPDATE_FREQUENCY As Long = 61

    Friend Const SUBTITLEBAR_UPDATE_FREQUENCY As Long = 61

    Friend Const DEFAULT_AUTO_SAVE_INTERVAL As Long = 60000

    ' Logger 
    Friend Const MAX_CONTROL_UPDATE_FREQUENCY As Long = 30 * 60 * 1000

    '  Subtitle Editor
    Friend Const DEFAULT_SUBTITLE_FILE_EXTENSION As String = ".srt"

    ' Control Font Size
    Friend Const SUBTITLE_TEXT_PREVIEW_FONT_SIZE As Single = 11.25

    ' Playback Rate
    Friend Const NORMAL_PLAYBACK_RATE As Double = 1.0
    Friend Const NORMAL_PLAYBACK_SOUND_PITCH_RATE As Double = 1.0
    Friend Const PLAYBACK_SPEED_OFFSET_RATIO As Double = 0.618

    ' Adjust Playback Speed Form
    Friend Const FORM_ADJUST_PLAYBACK_SPEED_STANDARD_SPEED As Integer = 100

    ' Navigation Speed
    Friend Const MAX_NAVIGATION_SPEED As Long = CLng(10 ^ 8)
    ''' <summary>
    ''' Navigation speed runs from 10,000 to 100,000,000, and the normal 30,000,000 lies between
    ''' them.
    ''' </summary>
    Friend Const MIN_NAVIGATION_SPEED As Long = CLng(10 ^ 4)

    Friend Const NORMAL_NAVIGATION_SPEED As Long = CLng(3 * 10 ^ 7)
    Friend Const NORMAL_NAVIGATION_SPEED_SCALE As Integer = 10
    Friend Const NORMAL_NAVIGATION_SPEED_ACCURACY As Integer = 3
    Friend Const MAX_NAVIGATION_SPEED_ACCURACY As Integer = 5
    Friend Const MIN_NAVIGATION_SPEED_ACCURACY As Integer = 0

    ' Footpedal Delay
    Friend Const NORMAL_INPUT_DELAY As Decimal = -300
    Friend Const MAX_INPUT_DELAY As Decimal = 0
    ''' <summary>
    ''' The delays are zero or negative, from -5000 up to 0, with -300 as the default.
    ''' </summary>
    Friend Const MIN_INPUT_DELAY As Decimal = -5000

End Class
