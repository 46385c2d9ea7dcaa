Imports System.IO
Imports System.Threading
Imports ElvaRiaPackageUtil
Imports ElvaRia.Components.FootpedalLibrary
Imports ElvaRia.Components.CommonFolder

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend Class ElvaRiaSubtitleEditForm
    Inherits System.Windows.Forms.Form

#Region "Event Declaration"

    ''' <summary>
    ''' Notify if the process of the program is changed
    ''' </summary>
    ''' <remarks></remarks>
    Friend Event StateChanged As StateChangedEventHandler
    ''' <summary>
    ''' Event - Processing Progress Changed
    ''' </summary>
    ''' <remarks></remarks>
    Friend Event ProcessProgressChanged As ProcessProgressChangedEventHandler

#End Region

#Region "Component Constant"

    ''' <summary>
    ''' define the maximum value of the indicator in the status bar
    ''' </summary>
    ''' <remarks></remarks>
    Private Const MAX_ACTIVITY_INDICATOR_VALUE As Integer = 3

#End Region

#Region "File Dialog Const"

    ''' <summary>
    ''' define the filter for the subtitle file in the file dialog
    ''' </summary>
    ''' <remarks></remarks>
    Private Const FILE_DIALOG_FILTER_SUBTITLE_FILE As String = "SRT Subtitle Files (*.srt)|*.srt|All Files (*.*)|*.*"

    ''' <summary>
    '''  define the filter for the movie file in the file dialog
    ''' </summary>
    ''' <remarks></remarks>
    Private Const FILE_DIALOG_FILTER_VIDEO_FILE As String = "All Videos (*.wmv, *.mpg, *.avi)|*.wmv;*.mpg;*.avi|WMV Videos (*.wmv)|*.wmv|MPEG Videos (*.mpg)|*.mpg|AVI Videos (*.avi)|*.avi|All Files (*.*)|*.*"

#End Region

#Region "Component Variable"

    ''' <summary>
    ''' Used to suspend UI update when the timer component is active
    ''' </summary>
    ''' <remarks></remarks>
    Private blSuspendUiUpdate As Boolean

    ''' <summary>
    ''' Used to Suspend the update Data grid view 
    ''' </summary>
    ''' <remarks></remarks>
    Private blSuspendDataGridUpdate As Boolean

    ''' <summary>
    ''' to represent the current Updating Dataset
    ''' </summary>
    ''' <remarks></remarks>
    Private blUpdatingDataSet As Boolean

    ''' <summary>
    '''  This Variable is used to disable the timer label Click
    ''' </summary>
    ''' <remarks></remarks>
    Private blDisableTimeLabelClick As Boolean

    ''' <summary>
    ''' save the user option
    ''' - the system will automatically export the file
    ''' </summary>
    ''' <remarks></remarks>
    Private blAutoExportToLibrary As Boolean

    ''' <summary>
    ''' Use to check the user first time press
    ''' </summary>
    ''' <remarks></remarks>
    Private blFirstTabPress As Boolean

    ''' <summary>
    ''' save the current number of remain process if this value is greater than zero -> file is Processing 
    ''' Preventd the User from changing files if it isn't equal to zero
    ''' </summary>
    ''' <remarks></remarks>
    Private intProcCount As Integer

    ''' <summary>
    ''' Save the max value of process in this program when it is loading the subtitle xml file
    ''' </summary>
    ''' <remarks></remarks>
    Private intNumProcOnLoad As Integer

    ''' <summary>
    ''' Save the last State of Editing with the Start Time Selection Box/End time Selection Box/Text/ Demision/Start/End
    ''' </summary>
    ''' <remarks></remarks>
    Private intCntEditField As EditField

    ''' <summary>
    ''' Save the last State of current state time, start time and end time
    ''' </summary>
    ''' <remarks></remarks>
    Private intCntEditMode As EditMode

    ''' <summary>
    ''' Original Width of DataGrid Control
    ''' </summary>
    ''' <remarks></remarks>
    Private intOrgDataGridWidth As Integer
    ''' <summary>
    ''' Original height for the player and data group box
    ''' </summary>
    ''' <remarks></remarks>
    Private intOrgGrbPlayerAndDataHeight As Integer

    ''' <summary>
    ''' Next Start Time for the first item created by the user
    ''' </summary>
    ''' <remarks></remarks>
    Private intNxtNewStartTime As Long

#End Region

#Region "Component Object"

    ''' <summary>
    ''' Mutex variable, prevent the user from running the multiple copy
    ''' </summary>
    ''' <remarks></remarks>
    Private mutMainProcess As System.Threading.Mutex

    '' Current state of the thread
    Private cntStrState As String

    ' Waiter object for tracking bar Event
    Private cntTrkRegHandle As RegisteredWaitHandle

    ' Signal object for tracking bar Event
    Private cntTrkSigHandle As AutoResetEvent

    '' event argument for the tracking bar
    Private cntTrkState As CvEventArgs

    ' wait Object for data grid view manipulation
    Private cntDgvRegHandle As RegisteredWaitHandle

    'Singal Object for data grid view
    Private cntDgvSigHandle As AutoResetEvent

    ' Event Args Object for data grid view
    Private cntDgvState As CvEventArgs

    ''' <summary>
    ''' This field is declared without WithEvents, so no Handles clause can bind to the player. Its
    ''' events have to be wired with AddHandler. They should be removed with RemoveHandler before
    ''' the field is replaced, or the old player keeps calling into this form.
    ''' </summary>
    Private cntPlayer As DorvoVel.PlayerControl.CvPlayer

    ''' <summary>
    ''' This is not WithEvents, so it has the same rule as the player field: subscribe with
    ''' AddHandler and unsubscribe before the control is replaced.
    ''' </summary>
    Private ctrlText As DorvoVel.TextControl.CvTextControl

    ''' <summary>
    ''' This is not WithEvents, so any event subscription to the controller has to be made and
    ''' removed by hand.
    ''' </summary>
    Private ctrlFile As FileController

    Private ctrlPlayback As PlaybackController

    Private ctrlSubtitlePreview As SubtitlePreviewController

    ''' <summary>
    ''' Collection of the list of the movie file is opened by this program
    ''' </summary>
    ''' <remarks></remarks>
    Private cntLstMiOpenedMovies As ArrayList

#End Region

    ''' <summary>
    ''' Unlike the other menu items, this one is Private, so only this class can reach it.
    ''' WithEvents still lets Handles clauses in this class bind to its events.
    ''' </summary>
    Private WithEvents miFileSaveAndExitOption As System.Windows.Forms.ToolStripMenuItem

    ''' <summary>
    ''' IContainer extends IDisposable, so every component added to this container can be released
    ''' in one Dispose call through it.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' These column fields refer to the column objects of dgvSubtitleItem. Removing a column from
    ''' the grid does not clear its field.
    ''' </summary>
    Friend WithEvents dgvSubtitleColStartTime As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dgvSubtitleColEndTime As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dgvSubtitleColSubtitleText As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dgvSubtitleColItemState As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents lblDuration As System.Windows.Forms.Label
    Friend WithEvents lblTimeSeparator As System.Windows.Forms.Label

End Class
