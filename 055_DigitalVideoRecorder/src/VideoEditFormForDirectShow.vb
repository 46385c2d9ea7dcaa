Imports System.IO
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Security.Permissions
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Imports System.Runtime.InteropServices
Imports System.Threading
Imports ElvaRia.Components.DVRUtility
Imports CaptureAndConvert
Imports CaptureAndConvert.APIWrapper
Imports CaptureAndConvert.CaptureGraphBuilder2
Imports CaptureAndConvert.FileInfoForm
Imports CaptureAndConvert.SplitTimeForm
Imports CaptureAndConvert.Filehelper
Imports CaptureAndConvert.Constants
Imports CaptureAndConvert.VideoIndex
Imports CaptureAndConvert.ProcessWrapper
Imports CaptureAndConvert.DShowNET
Imports ElvaRia.Base.Components.DeviceInfo
Imports CaptureAndConvert.GlobalVariables
Imports CaptureAndConvert.UpdateFileConfigXml

Imports ElvaRia.Base.Utility.ObjectHelper
Partial Public Class VideoEditFormForDirectShow
    Inherits System.Windows.Forms.Form

#Region "Windows Form Designer generated code"
    ''' <summary>
    ''' Every component added to this container is disposed along with the form.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' When disposing is False the call comes from the finalizer, so the managed container is
        ' left alone.
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        ' The base class must be disposed whether or not disposing is True.
        MyBase.Dispose(disposing)
    End Sub

#End Region

#Region "Constants for frame capturing"

    ''' <summary>
    ''' 10,000,000 intervals of 100 ns make one second, the unit DirectShow uses for reference
    ''' times; for example, 2.5 seconds is 25,000,000 units.
    ''' </summary>
    Private Const ONE_HUNDRED_NANO_SECS As Long = 10000000

    'The smallest time step that can be used for moving the player position
    Private Const MINIMAL_TIME_STEP As Double = 0.5
    Private Const POS_BUTTON_LEFT As Integer = 16
    Private Const POS_BUTTON_RIGHT As Integer = 428

#End Region


#Region "Member Variables"

    'A value of true indicates that advanced mode is active 
    Private advancedMode As Boolean
    'Holds the times that are selected by the user in advanced editing
    'mode for encoding segments from the recorded video file
    Private chapterRefTimes As New List(Of Long)

    'Holds the mark labels for splitting.
    Private splitMarkers As New ArrayList
    'The file location where

    Private outputLocation As String
    'When generated during a recording session, contains the files that
    'can be edited for each recording made
    Private fileList() As String
    'Holds a count of how many times the edit form has tried to find the file
    'Necessary due to delays in video file creation
    Private findFileAttempt As Integer

    ' Variables used by the CVEditPlayer
    Private player As CaptureAndConvert.ElvaRiaEditPlayer.CVEditPlayer
    Private videofilename As String

    'The data from the item to be encoded


    'A flag used to determine whether the current slider position is one
    'that must be preserved while dragging the slider handle

    'Identifies the current clip start time and end time if the slider
    'A flag used to determine whether the user has clicked on the slider box
    'for the chapter
    Private userClickedChapterSplitBox As Boolean
    'The currentFrames bitmap held at all times

    'The hovering preview pic related with timeline

    Private navigateFrameList As ArrayList ' ArrayList<Bitmap> for edit form
    'Y-position of the hoverring pic
    Private navigatePicLocationY As Integer
    'Recognize the status of current preview pic is faded in or out. If faded in, it is true
    'Index for continuous item in NavigateFrameList
    'Pic region in video which is used to initialize preview pic

    ''' <summary>
    ''' The preview size is fixed at compile time, while its position above is not. A 47 by 32
    ''' picture holds 1,504 pixels.
    ''' </summary>
    Private Const NAVIGATE_PIC_WIDTH As Integer = 47
    Private Const NAVIGATE_PIC_HEIGHT As Integer = 32

#End Region

    Private _showNavigateTooltip As CBalloonToolTip



    Private _libraryDataPath As String

    ''' <summary>
    ''' This is prompt text, not a date, so passing it to DateTime.Parse throws a FormatException.
    ''' </summary>
    Private Const DEFAULT_BROADCAST_DATE_MESSAGE As String = "When did this video air?"

    ' Catch when a user cancels from the form in Base Mode

    ' Used to disable autosegment for short videos in Base Mode
    Private showAutoSegmentOption As Boolean

    'Indicates whether the video file being loaded has a slow (less than 1 fps) fps
    Private _tunerFriendly As Byte

    ''' <summary>
    ''' WithEvents lets Handles clauses attach to these controls. Assigning a new control to one of
    ''' these fields detaches the handlers from the old control and attaches them to the new one.
    ''' </summary>
    Private WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Private WithEvents ButtonInput As System.Windows.Forms.Button
    Private WithEvents TextBoxInput As System.Windows.Forms.TextBox
    Private WithEvents chapterNameColumnHeader As System.Windows.Forms.ColumnHeader
    Private WithEvents startFrameColumnHeader As System.Windows.Forms.ColumnHeader
    Private WithEvents endFrameColumnHeader As System.Windows.Forms.ColumnHeader
    Private WithEvents ListViewChapterSplitTimes As ChapterSplitTimesListView
    Private WithEvents ButtonInsertSplit As System.Windows.Forms.Button
    Private WithEvents ButtonDeleteSplit As System.Windows.Forms.Button
    Private WithEvents ButtonSaveChapters As System.Windows.Forms.Button
    Private WithEvents ButtonAutoSplit As System.Windows.Forms.Button
    Private WithEvents GroupBoxVideoInfo As System.Windows.Forms.GroupBox
    Private WithEvents LabelVideoCurTime As System.Windows.Forms.Label
    Private WithEvents LabelVideoCurFrame As System.Windows.Forms.Label
    Private WithEvents LabelVideoCurFrameValue As System.Windows.Forms.Label
    Friend WithEvents grpVideoSummary As System.Windows.Forms.GroupBox
    Friend WithEvents lblSeries As System.Windows.Forms.Label
    Friend WithEvents txtSeries As System.Windows.Forms.TextBox
    Friend WithEvents txtDescription As System.Windows.Forms.TextBox
    Friend WithEvents lblDescription As System.Windows.Forms.Label
    Friend WithEvents lblRating As System.Windows.Forms.Label
    Friend WithEvents cmbRating As System.Windows.Forms.ComboBox
    Friend WithEvents txtChannel As System.Windows.Forms.TextBox
    Friend WithEvents lblChannel As System.Windows.Forms.Label
    Friend WithEvents lblBroadcastDate As System.Windows.Forms.Label
    Friend WithEvents txtCreator As System.Windows.Forms.TextBox
    Friend WithEvents lblCreator As System.Windows.Forms.Label
    Friend WithEvents txtProductionYear As System.Windows.Forms.TextBox
    Friend WithEvents lblProductionYear As System.Windows.Forms.Label
    Friend WithEvents txtBroadcastDate As System.Windows.Forms.TextBox
    Friend WithEvents mncBroadcastDate As System.Windows.Forms.MonthCalendar
End Class
