' Declares the private, event-bound control fields of a partial Windows Forms form. These include
' labels, buttons, text boxes, timers, list column headers, an image list, a numeric spinner, a
' context menu and a PreviewPanel. No code here creates or arranges these controls. Each field
' holds Nothing until it is assigned. Because each is declared WithEvents, any method in the
' partial class can bind to its events with a Handles clause.
#Region "imports"
Imports System
Imports System.Windows.Forms
Imports System.Drawing
Imports ElvaRia.Components.DVRUtility.Connections.IConnector


#End Region

Partial Public Class VideoEditFormForDirectShow
    Inherits System.Windows.Forms.Form

#Region "variables"


    ''' <summary>
    ''' With WithEvents, assigning a new control to one of these fields unhooks Handles-bound
    ''' handlers from the old instance and hooks them to the new one. Setting a field to Nothing
    ''' detaches them.
    ''' </summary>
    Private WithEvents LabelVideoCurTimeValue As Label

    Private WithEvents LabelTotalTimeValue As Label
    Private WithEvents LabelTotalTime As Label
    Private WithEvents LabelFirstFrame As Label
    Private WithEvents LabelLastFrame As Label
    Private WithEvents LabelCurrentChapName As Label
    Private WithEvents LabelChapterMarkerBar As Label
    Private WithEvents LabelCurrentChapNameValue As Label
#End Region

    Private WithEvents ButtonSwitch As Button

    ''' <summary>
    ''' Handles-bound Tick handlers on these timers run only while the timer is enabled. Each run is
    ''' spaced by its Interval in milliseconds.
    ''' </summary>
    Private WithEvents TimerKeysPressed As Timer

    Private WithEvents grpVideoPreview As GroupBox
    Private WithEvents grpChapterSummary As GroupBox
    Private WithEvents skipToHourTextBox As TextBox
    Private WithEvents skipToSecondTextBox As TextBox
    Private WithEvents skipToButton As Button
    Private WithEvents skipToMinuteTextBox As TextBox
    Private WithEvents Label1 As Label
    Private WithEvents Label2 As Label
    Private WithEvents Label10 As Label
    Private WithEvents Label4 As Label
    Private WithEvents Label11 As Label
    Private WithEvents Label12 As Label
    Private WithEvents Label14 As Label
    Private WithEvents currentHourLabel As Label
    Private WithEvents currentMinuteLabel As Label
    Private WithEvents currentSecondLabel As Label
    Private WithEvents totalHourLabel As Label
    Private WithEvents totalMinuteLabel As Label
    Private WithEvents totalSecondLabel As Label
    Private WithEvents updatePlayerPositionTimer As Timer
    Private WithEvents Label3 As Label
    Private WithEvents Label5 As Label
    Private WithEvents Label6 As Label
    ''' <summary>
    ''' A ColumnHeader has no effect until it is added to a ListView's Columns collection.
    ''' </summary>
    Private WithEvents startTimeColumnHeader As ColumnHeader

    Private WithEvents endTimeColumnHeader As ColumnHeader

    Private WithEvents txtTitle As TextBox

    Private WithEvents lblTitle As Label

    Private WithEvents btnCancel As Button
    Private WithEvents autoInsertMinutesTextBox As TextBox
    Private WithEvents autoInsertSecondsTextBox As TextBox
    Private WithEvents autoInsertSecondsLabel As Label
    Private WithEvents autoInsertMinutesLabel As Label
    Private WithEvents skipForward5Button As Button
    Private WithEvents skipBack5Button As Button
    Private WithEvents PlayerPanel As PreviewPanel

    Private WithEvents currentPosButton As Button
    Private WithEvents updateSliderPositionTimer As Timer

    Private WithEvents ChapterLabelFirstFrame As Label

    Private WithEvents ChapterLabelLastFrame As Label

    Private WithEvents LabelCurrentFrameFill As Label

    Private WithEvents ChapterLabelCurrentFrameFill As Label

    Private WithEvents chapterCurrentPosButton As Button

    Private WithEvents stateToggleButton As Button


    ''' <summary>
    ''' NumericUpDown holds a Decimal value. The control keeps that value between its Minimum and
    ''' Maximum.
    ''' </summary>
    Private WithEvents moveNumericUpDown As NumericUpDown
    Private WithEvents navigateIconImageList As ImageList
    Private WithEvents fadeInTimer As Timer
    Private WithEvents subtitlesColumnHeader As ColumnHeader
    ''' <summary>
    ''' A ContextMenu appears only once it is assigned to a control's ContextMenu property, or when
    ''' Show is called on it.
    ''' </summary>
    Private WithEvents SplitTimesContextMenu As ContextMenu

End Class
