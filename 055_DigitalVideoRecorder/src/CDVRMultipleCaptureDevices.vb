' Holds the state and startup logic of a form that manages several capture devices for a digital
' video recorder. Both constructors run the designer's InitializeComponent first and only then
' touch controls, then store the caller's base form, category, paths and server settings, and
' style the edit and optimise buttons. CreateLogWriter trims a shared text log to its newest
' separator-delimited blocks and registers a trace listener on it. A context-menu handler rebuilds
' the index of the selected recording. Fields such as the transcoding list, abort and exit flags,
' and the record-log lock hold state for other methods of the partial class.
#Region "Imports"
Imports System
Imports CaptureAndConvert.Utilities
Imports CaptureAndConvert.Devices
Imports ElvaRia.DVDRIP.BLL
Imports System.IO
Imports System.Management
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Diagnostics
Imports System.Text
Imports System.Windows.Forms
Imports System.ComponentModel
Imports ElvaRia.CvControls
Imports ElvaRia.Components.DVRUtility
Imports OBLETRA.Plugin.TunerModel
Imports ElvaRia.Components.MediaEditor.VideoConversion
Imports ElvaRia.Components.MediaEditor
Imports System.Collections.Generic
Imports ElvaRia.Base
Imports ElvaRia.DVDRip.Base
Imports OBLETRA.Utility
Imports OBLETRA
Imports ElvaRia.LiveCaptionSync
Imports ElvaRia.Components.Configuration
#End Region

Partial Public Class CDVRMultipleCaptureDevices
    Inherits Form

#Region "Properties"

    ''' <summary>
    ''' Shared, so every instance of the form locks on this same object rather than one per form.
    ''' </summary>
    Private Shared TunerInitSyncLockObj As Object = New Object

#Region "Event Delegates"
    Public Event OnTranscodeVideoError As TranscodeVideoErrorHandler
    Public Event CompressionComplete As CompressionCompleteEventHandler
    ''' <summary>
    ''' Shared events are raised and subscribed on the class itself, so one handler receives
    ''' notifications from every instance, and a subscriber stays referenced until it removes its
    ''' handler.
    ''' </summary>
    Public Shared Event LowHDSpaceEvent As LowHDSpaceHander
    Public Shared Event DVBTChannelScanInit As EventHandler
#End Region

    Private _LowHDSpaceLowBound As ULong

    ''' <summary>
    ''' 1610612736 equals 1.5 × 1024 × 1024 × 1024; this bound is fixed, while the lower bound below
    ''' can be changed at run time.
    ''' </summary>
    Private Const LowHDSpaceUpperBound As ULong = 1610612736UL

    Private Property LowHDSpaceLowBound() As ULong
        Get
            Return Me._LowHDSpaceLowBound
        End Get
        Set(ByVal value As ULong)
            Me._LowHDSpaceLowBound = value
        End Set
    End Property

    ''' <summary>
    ''' A VB array bound of 5 gives six slots (indexes 0 to 5), one for each of the six device
    ''' picture-box pairs declared below.
    ''' </summary>
    Private tooltips(5) As ToolTip
#End Region

    Public ReadOnly Property LibraryDataPath() As String
        Get
            Return DataPath
        End Get
    End Property

    Private currentTabpageIndex As Short = 0
    'current displayed tab index

    Private allDevices As List(Of KeyValuePair(Of OBLETRA.XmlDVRTunerAction, Boolean)) = Nothing

    Private deviceControls As New List(Of CDVRRecordControl)
    '<- DVR User Control's collection

#Region "Basic class variables declaration"

    ''' <summary>
    ''' Declared as Object, so members read from it, such as CVTrayIcon in the first constructor,
    ''' are resolved late at run time rather than checked at compile time.
    ''' </summary>
    Private [base] As Object

#End Region

    Private DataPath As String

    Private DatabasePath As String

    Private serverIP As String

    Private isLocalManager As Boolean

    Private categoryID As Integer = 0

    Private inputFilePath As String = ""

#Region "Debug trace"

    Private th As System.Threading.Thread = Nothing

    Private cvbls As CVBasicLoadScreen

    Private emptyEditContextMenu As ContextMenu

    Private optimiseContextMenu As ContextMenu

    Private optimiseContextMenuAbortConversion As ContextMenu

    Private _dvdRipper As DVDRipper

    Private convertMessage As String = ""

#Region "Directshow Capture"
    Private useDirectShowEditor As Boolean = True
#End Region

    Public IsExternalVideo As Boolean = False

#End Region

    Private lastClickedStep2LVI As ListViewItem

    Private lastCVStatusStr As String = Nothing

    Private VideoSettingsContextMenu As ContextMenu

    ''' <summary>
    ''' Created in both constructors and handed out through VideoRecordLogXmlLock, so any caller
    ''' reading or writing the record log can share one reader/writer lock.
    ''' </summary>
    Private _videoRecordLogXmlLock As ReaderWriterLock

    Private _osd As OperatingSystemDetector

    Private _logWriter As TextWriterTraceListener

    ''' <summary>
    ''' Only readable from outside through IsClosingDVR.
    ''' </summary>
    Private _isClosingDVR As Boolean = False

    Public ReadOnly Property IsClosingDVR() As Boolean
        Get
            Return _isClosingDVR
        End Get
    End Property

#Region "Abort All conversion"

    Private _AbortAllConversion As Boolean = False

    Private Property AbortAllConversion() As Boolean
        Get
            Return Me._AbortAllConversion
        End Get
        Set(ByVal value As Boolean)
            Me._AbortAllConversion = value
        End Set
    End Property

#End Region

#Region "Store optimise queue in memory"

    Private _TranscodingList As IList(Of TunerOptimiseItem)

    Private Property TranscodingList() As IList(Of TunerOptimiseItem)
        Get
            Return Me._TranscodingList
        End Get
        Set(ByVal value As IList(Of TunerOptimiseItem))
            Me._TranscodingList = value
        End Set
    End Property

#End Region

    Private converter As IVideoConverter = Nothing

    ''' <summary>
    ''' Maps an integer key to an event that threads can block on until it is set.
    ''' </summary>
    Private cvEventListWaitForTunerQueueStart As New Dictionary(Of Integer, ManualResetEvent)

    ''' <summary>
    ''' Used when no input file is supplied; unlike the overload below, it leaves the form's
    ''' visibility alone and captures the base form's tray-icon text.
    ''' </summary>
    Public Sub New(ByRef baseForm As Object, ByVal categoryID As Integer, ByVal DataPath As String, ByVal DatabasePath As String, ByVal isLocalManager As Boolean, ByVal serverIP As String)

        InitializeComponent()

        ' Runs after InitializeComponent because the designer-created controls do not exist before
        ' that call.
        CheckAndInitializeDVRInSmallScreen()

        Me.safeModeCheckBox.Visible = False

        'store the [base]
        Me.[base] = baseForm

        'store the categoryid
        Me.categoryID = categoryID

        'store the DB and data path
        Me.DataPath = DataPath
        Me.DatabasePath = DatabasePath
        Me.isLocalManager = isLocalManager
        Me.serverIP = serverIP

        'initialise all menu items
        IniMenuItem()

        Try
            ' If no base form was passed the text is empty; if the late-bound lookup of
            ' CVTrayIcon.Text fails, the exception is logged and the text falls back to empty
            ' instead of aborting construction.
            Me.lastCVStatusStr = _
                    System.Convert.ToString(If(Not IsNothing(Me.[base]), _
                                               Me.[base].CVTrayIcon.Text, _
                                               String.Empty))
        Catch ex As Exception
            Me.LogException(ex)
            Me.lastCVStatusStr = String.Empty
        End Try

        Me._videoRecordLogXmlLock = New ReaderWriterLock
        Me._osd = New OperatingSystemDetector

        ' Copies the caption set by the designer so the custom drawn text matches it.
        Me.startEditButton.TextToDraw = Me.startEditButton.Text

        Me.startEditButton.BackgroundImageEnabled = My.Resources.button_168x64
        Me.startEditButton.BackgroundImageDisabled = My.Resources.button_168x64disabled
        Me.startEditButton.SetButtonColors()

        Me.startOptimiseButton.TextToDraw = Me.startOptimiseButton.Text
        Me.startOptimiseButton.BackgroundImageEnabled = My.Resources.button_168x64
        Me.startOptimiseButton.BackgroundImageDisabled = My.Resources.button_168x64disabled
        Me.startOptimiseButton.SetButtonColors()

    End Sub

    ''' <summary>
    ''' Overload that also takes an input file path; it hides the form and does not read the
    ''' tray-icon text, so lastCVStatusStr stays Nothing here.
    ''' </summary>
    Public Sub New(ByRef baseForm As Object, ByVal categoryID As Integer, ByVal inputFilePath As String, ByVal DataPath As String, ByVal DatabasePath As String, ByVal isLocalManager As Boolean, ByVal serverIP As String)

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        CheckAndInitializeDVRInSmallScreen()

        Me.safeModeCheckBox.Visible = False

        'store the [base]
        Me.[base] = baseForm

        'store the categoryid
        Me.categoryID = categoryID

        'store the input file path
        Me.inputFilePath = inputFilePath

        'store the DB and data path
        Me.DataPath = DataPath
        Me.DatabasePath = DatabasePath
        Me.isLocalManager = isLocalManager
        Me.serverIP = serverIP

        ' Hidden straight after construction, before the menus and buttons are set up.
        Me.Visible = False

        'initialise all menu items
        IniMenuItem()

        Me._videoRecordLogXmlLock = New ReaderWriterLock
        Me._osd = New OperatingSystemDetector

        Me.startEditButton.TextToDraw = Me.startEditButton.Text

        Me.startEditButton.BackgroundImageEnabled = My.Resources.button_168x64
        Me.startEditButton.BackgroundImageDisabled = My.Resources.button_168x64disabled
        Me.startEditButton.SetButtonColors()

        Me.startOptimiseButton.TextToDraw = Me.startOptimiseButton.Text
        Me.startOptimiseButton.BackgroundImageEnabled = My.Resources.button_168x64
        Me.startOptimiseButton.BackgroundImageDisabled = My.Resources.button_168x64disabled
        Me.startOptimiseButton.SetButtonColors()

    End Sub

    ''' <summary>
    ''' Reads the whole log into groups of lines, where each group starts at a separator line, keeps
    ''' only the newest groups, then appends a fresh separator for this session and hooks the writer
    ''' into the shared Logger.
    ''' </summary>
    Private Sub CreateLogWriter()
        ' Caps the number of separator-delimited groups kept, not calendar days as such.
        Const maxDays As Integer = 9

        Dim separator As String = New String("="c, 150)

        Dim logRecords As New List(Of List(Of String))
        'stored the monthly logs
        Dim tempRecords As List(Of String) = New List(Of String)

        Dim logFilename As String = Path.Combine(OBLETRA.Utility.CV247Utility.Instance().GetDVRServiceLogDirectoryInfo().FullName, "ElvaRiaDVRLog.txt")
        ' OpenOrCreate lets the first run start from an empty file instead of failing.
        Dim logStream As FileStream = New FileStream(logFilename, FileMode.OpenOrCreate, FileAccess.ReadWrite)
        Dim logReader As StreamReader = New StreamReader(logStream)
        Dim logWriter As StreamWriter
        Dim line As String = Nothing

        Do
            line = logReader.ReadLine()
            If line IsNot Nothing Then
                ' The count check stops a separator on the very first line from producing an empty
                ' group; it simply opens the first group.
                If line = separator AndAlso tempRecords.Count > 0 Then
                    logRecords.Add(tempRecords)
                    tempRecords = New List(Of String)
                End If
                tempRecords.Add(line)
            End If

        Loop While (line IsNot Nothing)

        ' The loop only closes a group when the next separator arrives, so the final group has to
        ' be added here.
        If tempRecords.Count > 0 Then logRecords.Add(tempRecords)

        ' Example: with 12 groups, the loop below runs i from 3 to 11 and rewrites only the newest
        ' 9 groups.
        If logRecords.Count > maxDays Then
            logStream.Close()
            ' FileMode.Create truncates the file, so only the groups written below survive.
            logStream = New FileStream(logFilename, FileMode.Create, FileAccess.ReadWrite)

            logWriter = New StreamWriter(logStream)
            logWriter.AutoFlush = True

            For i As Integer = logRecords.Count - maxDays To logRecords.Count - 1
                For Each item As String In logRecords(i)
                    logWriter.WriteLine(item)
                Next
            Next

        Else
            ' The reader has already consumed the whole stream, leaving the position at the end,
            ' so this writer appends after the existing text.
            logWriter = New StreamWriter(logStream)
            logWriter.AutoFlush = True
        End If

        ' Marks the start of this run, so the next call to this method treats everything after it
        ' as one new group.
        logWriter.WriteLine(separator)

        Me._logWriter = New TextWriterTraceListener(logWriter)

        ' AutoFlush was set on both paths, so each traced line reaches the file immediately rather
        ' than waiting for a buffer flush.
        CaptureAndConvert.Utilities.Logger.AddLogFile(Me._logWriter)
    End Sub

#Region "Directions"

    ''' <summary>
    ''' Acts only on the first selected item. If its Tag is not a TunerScheduleItem, DirectCast
    ''' throws, and the Catch below logs the error and shows it to the user.
    ''' </summary>
    Private Sub RebuildMpegIndex(ByVal sender As Object, ByVal e As System.EventArgs) Handles RebuildIndexToolStripMenuItem.Click
        Try

            If (step2ListView.SelectedItems.Count > 0) Then
                Dim aTunerScheduleItem As TunerScheduleItem = DirectCast(step2ListView.SelectedItems(0).Tag, TunerScheduleItem)
                Me.BeginBuildIndex(aTunerScheduleItem.m_tuner.OutputFile)
            End If

        Catch ex As Exception

            Me.LogException(ex)

            MsgBox("The ElvaRia Digital Video Recorder has detected an error whilst re-building index file of the selected video." _
& vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, "ElvaRia Digital Video Recorder")
        End Try

    End Sub

#End Region

#Region "Digital optimisation and edit"

    Private _ExitDVR As Boolean = False

    Private Property ExitDVR() As Boolean
        Get
            Return Me._ExitDVR
        End Get
        Set(ByVal value As Boolean)
            Me._ExitDVR = value
        End Set
    End Property

#Region "Track DVR Aborted file List"
    ''' <summary>
    ''' Initialised at declaration, so it is an empty list rather than Nothing until something
    ''' replaces it.
    ''' </summary>
    Private _DVRAbortedFileList As List(Of String) = New List(Of String)

    Private Property DVRAbortedFileList() As List(Of String)
        Get
            Return Me._DVRAbortedFileList
        End Get
        Set(ByVal value As List(Of String))
            Me._DVRAbortedFileList = value
        End Set
    End Property
#End Region

#End Region

    ''' <summary>
    ''' Shared with other components that touch the video record log, so their reads and writes are
    ''' serialised through this one lock.
    ''' </summary>
    Public ReadOnly Property VideoRecordLogXmlLock() As ReaderWriterLock
        Get
            Return Me._videoRecordLogXmlLock
        End Get
    End Property

    ''' <summary>
    ''' Nothing until CreateLogWriter has run.
    ''' </summary>
    Public ReadOnly Property LogWriter() As TextWriterTraceListener
        Get
            Return Me._logWriter
        End Get
    End Property

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets Handles clauses in this class bind to these designer-created controls.
    ''' </summary>
    Friend WithEvents editQueueItemColumnHeader As System.Windows.Forms.ColumnHeader
    Friend WithEvents optimiseQueueColumnHeader As System.Windows.Forms.ColumnHeader
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents step1Label As System.Windows.Forms.Label
    Friend WithEvents step2Label As System.Windows.Forms.Label
    Friend WithEvents step3Label As System.Windows.Forms.Label
    Friend WithEvents VideoSettingsLinkLabel As System.Windows.Forms.LinkLabel
    Friend WithEvents serverDiskSpaceLabel As System.Windows.Forms.Label
    Friend WithEvents device1ActivePictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents device2ActivePictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents device3ActivePictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents device4ActivePictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents device5ActivePictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents device6ActivePictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents device1InActivePictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents device2InActivePictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents device3InActivePictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents device4InActivePictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents device5InActivePictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents device6InActivePictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents noCaptureDevicesLabel As System.Windows.Forms.Label
    Friend WithEvents encodingTimeRemainingValueLabel As System.Windows.Forms.Label
    ''' <summary>
    ''' Both constructors hide this check box right after InitializeComponent.
    ''' </summary>
    Friend WithEvents safeModeCheckBox As CheckBox
    Friend WithEvents ToolStripMenuItem1 As ToolStripSeparator
    Friend WithEvents EditRecordingToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents DeleteToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem3 As ToolStripSeparator
    Friend WithEvents PreviewRecordingToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SaveVideoAsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem2 As ToolStripSeparator
    Friend WithEvents AddAnExistingDigitalRecordingToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents RefreshToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents localDiskSpaceLabel As System.Windows.Forms.LinkLabel
    Friend WithEvents errorColumnHeader As System.Windows.Forms.ColumnHeader
    Friend WithEvents encodingTimeRemainingLabel As System.Windows.Forms.Label

    Private _indexBuildStatus As String
End Class
