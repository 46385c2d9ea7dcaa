' Progress window for a video transcode and import, serving as an IProgressMonitor: setting Value
' updates the title and bar and pumps pending messages. The Cancel and OK buttons raise
' TranscodingCancelled and ImportCompleted. Callers set HasImportStarted, HasImportCompleted and
' TranscodeErrored, and these flags decide whether the form may close, which event fires on close,
' and whether it minimizes when it loses focus.
Imports ElvaRia.Components.MediaEditor
Imports System.ComponentModel

Public Class frmDVRVideoTranscodingProgress
    Implements IProgressMonitor

    ''' <summary>
    ''' Backing value for Value, kept apart from prgProgress.Value so the getter returns the last
    ''' value set through the property.
    ''' </summary>
    Private conversionProgress As Integer = 0

    ''' <summary>
    ''' Minimum and Maximum set prgProgress's range, 0 to 100 by default, so Value must stay within
    ''' it.
    ''' </summary>
    Public Property Maximum() As Integer Implements IProgressMonitor.Maximum
        Get
            Return prgProgress.Maximum
        End Get
        Set(ByVal value As Integer)
            prgProgress.Maximum = value
        End Set
    End Property

    Public Property Minimum() As Integer Implements IProgressMonitor.Minimum
        Get
            Return prgProgress.Minimum
        End Get
        Set(ByVal value As Integer)
            prgProgress.Minimum = value
        End Set
    End Property

    Public Property Value() As Integer Implements IProgressMonitor.Value
        Get
            Return conversionProgress
        End Get

        Set(ByVal value As Integer)
            conversionProgress = value
            ' Shows the raw value as a percent; for example, 42 gives "ElvaRia Publisher - 42%".
            Me.Text = String.Format("ElvaRia Publisher - {0}%", conversionProgress)
            prgProgress.Value = conversionProgress
            ' Processes pending window messages so the form repaints and button clicks run while
            ' the caller works on the UI thread; Cancel can therefore be handled during this
            ' setter.
            Application.DoEvents()
        End Set
    End Property

    Public Event TranscodingCancelled As EventHandler
    Public Event ImportCompleted As EventHandler

#Region "Constructors"
    ''' <summary>
    ''' Leaves _enableAutoMinimize at its initializer, True, so this form minimizes and restores
    ''' itself with focus changes.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        DirectCast(Me, IProgressMonitor).Minimum = 0
        DirectCast(Me, IProgressMonitor).Maximum = 100
    End Sub

    Public Sub New(ByVal videoTitle As String, ByVal enableAutoMinimize As Boolean)
        MyBase.New()
        ' Passing False turns off both the restore on activation and the minimize on deactivation.
        _enableAutoMinimize = enableAutoMinimize
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        DirectCast(Me, IProgressMonitor).Minimum = 0
        DirectCast(Me, IProgressMonitor).Maximum = 100
        Me.Text = "ElvaRia Publisher"
        lblVideoTitle.Text = videoTitle
        tlpVideoTitle.SetToolTip(lblVideoTitle, videoTitle)

    End Sub
#End Region


    Public Sub UpdateMessage(ByVal msg As String)
        lblMessage.Text = msg

        ' Lets the label repaint right away even though the caller keeps the UI thread busy.
        Application.DoEvents()
    End Sub

    Public Sub UpdateVideoTitle(ByVal title As String)
        lblVideoTitle.Text = title
        tlpVideoTitle.SetToolTip(lblVideoTitle, title)

        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Re-enables the OK button that ResetUIControls leaves disabled.
    ''' </summary>
    Public Sub UpdateUIControls()
        btnOk.Enabled = True

    End Sub

    Public Sub ResetUIControls(Optional ByVal requireUserInteraction As Boolean = True)
        Me.Text = "ElvaRia Publisher"
        ' Sets the bar directly, so conversionProgress and the Value getter keep the old number
        ' until Value is set again.
        prgProgress.Value = 0
        If requireUserInteraction Then
            btnOk.Visible = True
            btnOk.Enabled = False

            btnCancel.Visible = False
            btnCancel.Enabled = False
        Else
            ' Without user interaction, only Cancel is disabled and both buttons keep their
            ' current visibility.
            btnCancel.Enabled = False
        End If


    End Sub

    Public Sub SetCancellationUIControl(ByVal requireCancellationEnabled As Boolean)
        If requireCancellationEnabled Then
            btnCancel.Enabled = True
        Else
            btnCancel.Enabled = False
        End If


    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click

        ' Disabling the button first means later clicks, which DoEvents could still deliver,
        ' cannot raise the event again.
        btnCancel.Enabled = False

        RaiseEvent TranscodingCancelled(Me, EventArgs.Empty)
    End Sub

    Private Sub btnOk_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOk.Click
        ' Same guard as Cancel: OK raises ImportCompleted once per enable.
        btnOk.Enabled = False

        RaiseEvent ImportCompleted(Me, EventArgs.Empty)
    End Sub

#Region "Fields"
    ''' <summary>
    ''' These flags are only read by this form; outside code must set them for the close and
    ''' minimize logic to work.
    ''' </summary>
    Public Property HasImportCompleted() As Boolean = False

    Public Property HasImportStarted() As Boolean = False

    Public Property TranscodeErrored() As Boolean = False

    Private _enableAutoMinimize As Boolean = True
#End Region

    Private Sub frmDVRVideoTranscodingProgress_Activated(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Activated

        ' Undoes the minimize done on deactivation whenever the form gets focus back.
        If _enableAutoMinimize Then Me.WindowState = FormWindowState.Normal

    End Sub

    Private Sub frmDVRVideoTranscodingProgress_Deactivate(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Deactivate

        ' Minimizes only while work is still pending, so an error or a finished import stays
        ' visible.
        If _enableAutoMinimize AndAlso (Not TranscodeErrored) AndAlso (Not HasImportCompleted) Then Me.WindowState = FormWindowState.Minimized

    End Sub

    Private Sub frmDVRVideoTranscodingProgress_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

        ' Checks run in order: an error raises nothing, a close before the import started counts
        ' as a cancel, and a close after completion counts as OK; a started but unfinished import
        ' raises neither event here.
        If TranscodeErrored Then
            btnCancel.Enabled = False
        ElseIf Not HasImportStarted Then
            btnCancel.Enabled = False
            RaiseEvent TranscodingCancelled(Me, EventArgs.Empty)
        ElseIf HasImportCompleted Then
            btnOk.Enabled = False
            RaiseEvent ImportCompleted(Me, EventArgs.Empty)
        End If

    End Sub

    Private Sub frmDVRVideoTranscodingProgress_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        ' Blocks closing while the import is running, so the form cannot be closed between start
        ' and completion.
        If HasImportStarted = True And HasImportCompleted = False Then
            e.Cancel = True
        End If

    End Sub
End Class
