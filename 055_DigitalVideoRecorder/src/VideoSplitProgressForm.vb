' Progress window for video splitting that serves as an IProgressMonitor, showing progress as a
' bar and a percentage in the caption. The Value setter records the number in conversionProgress,
' pushes it to the bar and pumps messages. The UpdateProgress overloads write the bar and the
' texts directly instead. After the form loads, a timer keeps repainting it while work runs.
Imports ElvaRia.Components.MediaEditor

Partial Public Class VideoSplitProgressForm
    Implements IProgressMonitor

    Private conversionProgress As Integer = 0

    Public Property Maximum() As Integer Implements IProgressMonitor.Maximum
        Get
            Return prgProgress.Maximum
        End Get
        Set(ByVal newValue As Integer)
            prgProgress.Maximum = newValue
        End Set
    End Property

    Public Property Minimum() As Integer Implements IProgressMonitor.Minimum
        Get
            Return prgProgress.Minimum
        End Get
        Set(ByVal newValue As Integer)
            prgProgress.Minimum = newValue
        End Set
    End Property

    Public Property Value() As Integer Implements IProgressMonitor.Value
        Get
            ' Value reads the stored field rather than the bar, so bar writes made through
            ' UpdateProgress are not reflected here.
            Return conversionProgress
        End Get
        Set(ByVal newValue As Integer)
            ' Minimum and Maximum set the bar's range, 0 to 100 by default, and the bar
            ' throws for a value outside it.
            conversionProgress = newValue

            Me.Text = String.Format("ElvaRia Video Splitter - {0}%", conversionProgress)
            prgProgress.Value = conversionProgress
            ' DoEvents lets the form repaint and handle input while the caller's work holds the UI
            ' thread.
            Application.DoEvents()
        End Set
    End Property

    Protected Property Message As String

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Minimum = 0
        Me.Maximum = 100
    End Sub

    Public Sub New(ByVal textValue As String)
        InitializeComponent()
        ' This constructor leaves Minimum and Maximum at the bar's designer values, because it
        ' does not set them as the parameterless one does.
        Message = textValue
        Me.Text = "ElvaRia " & textValue
        lblMessage.Text = textValue
    End Sub

    Private Sub refreshTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles refreshTimer.Tick
        Refresh()
    End Sub

    Private Sub VideoSplitProgressForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.refreshTimer.Start()
    End Sub

    Public Sub UpdateProgress(ByVal val As Double)
        ' CInt uses banker's rounding: 49.5 becomes 50 and 50.5 becomes 50. The bar still throws
        ' if the rounded value falls outside Minimum to Maximum.
        Dim i As Integer = CInt(val)

        Me.prgProgress.Value = CInt(val)
        Text = String.Format("ElvaRia Video Splitter - {0}%", i)
        Me.Refresh()
    End Sub

    Public Sub UpdateProgress(ByVal val As Double, ByVal title As String, ByVal textValue As String)
        Me.prgProgress.Value = CInt(val)
        ' The caption uses the stored Message, while the label uses textValue. The title argument
        ' is not used.
        Me.Text = Message & " - " & CInt(val) & "%"
        Me.lblMessage.Text = textValue & " - " & CInt(val) & "%"
        Me.Refresh()
    End Sub

    Public Sub UpdateMessage(ByVal msg As String)
        Message = msg
        lblMessage.Text = msg
        Application.DoEvents()
    End Sub
End Class
