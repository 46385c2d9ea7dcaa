' Lets the user view and edit a text controller's input delay through a track bar and a numeric
' box, with a sentence explaining the effect. Assigning TextController unhooks any previous
' controller and listens to the new one's InputDelayChanged event. User edits in either control
' are written to the controller's InputDelay, and the change event redraws both controls and the
' description. During that redraw, blSuspendUiUpdate makes the control handlers ignore the values
' being set programmatically. Load sets the control ranges and then draws; Disposed unhooks the
' controller.
Imports ElvaRiaPackageUtil
Friend Class pnlInputDelay
    Inherits UserControl
    Implements ICvTextController

#Region "Declarations"

    Friend Const PREFERENCE_OPTION_ID As String = "{8E798F49-5A70-4f63-9BEC-9D01DFD861B2}"

    ''' <summary>
    ''' Used to re-queue the parameterless UpdateInputDelayDisplay onto the UI thread.
    ''' </summary>
    Private Delegate Sub ProcedureDelegate()

    ' Variables
    Private blSuspendUiUpdate As Boolean

    ' Controls
    Private ctrlText As DorvoVel.TextControl.CvTextControl

#End Region

#Region "Properties"

    Friend Property TextController() As DorvoVel.TextControl.CvTextControl Implements DorvoVel.ICvTextController.TextController
        Set(ByVal value As DorvoVel.TextControl.CvTextControl)
            ' Assigning Nothing is ignored, so the current controller stays connected.
            ConnectToTextController(value)
        End Set
        Get
            Return ctrlText
        End Get
    End Property

#End Region

#Region "Constructor"

    Friend Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        blSuspendUiUpdate = False

        ctrlText = Nothing
    End Sub

#End Region

#Region "General Methods"

    Private Sub ConnectToTextController(ByVal lpNewCtrl As DorvoVel.TextControl.CvTextControl)
        Try
            If lpNewCtrl IsNot Nothing Then
                ' Disconnecting first means the old controller no longer calls into this panel.
                ' Reassigning the same controller removes and re-adds the handler, so it is never
                ' subscribed twice.
                DisconnectFromTextController()
                ctrlText = lpNewCtrl

                AddHandler ctrlText.InputDelayChanged, AddressOf OnInputDelayChanged
            End If
        Catch exThreadAbort As Threading.ThreadAbortException
            Throw exThreadAbort
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while connecting to text controller.", "{DCF00957-AEA5-4c19-9FD0-A5C5D1326AD8}")
        End Try
    End Sub

    Private Sub DisconnectFromTextController()
        Try
            If ctrlText IsNot Nothing Then
                RemoveHandler ctrlText.InputDelayChanged, AddressOf OnInputDelayChanged
                ctrlText = Nothing
            End If
        Catch exThreadAbort As Threading.ThreadAbortException
            Throw exThreadAbort
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while disconnecting from text controller.", "{023889C5-FD03-4844-9480-DAA6DDA7E004}")
        End Try
    End Sub

    Private Sub InitializeInputDelayControls()
        Try
            ' Both controls share one range, so a delay that fits one also fits the other.
            trkInputDelay.Minimum = CvConstants.MIN_INPUT_DELAY
            trkInputDelay.Maximum = CvConstants.MAX_INPUT_DELAY
            numInputDelay.Minimum = CvConstants.MIN_INPUT_DELAY
            numInputDelay.Maximum = CvConstants.MAX_INPUT_DELAY
        Catch exThreadAbort As Threading.ThreadAbortException
            Throw exThreadAbort
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while initializing input delay controls.", "{E5504BC5-A3B6-4663-A147-90D418BF3BEC}")
        End Try
    End Sub

    Private Sub UpdateInputDelayDisplay()
        Try
            If Me.InvokeRequired = True Then
                ' InputDelayChanged may be raised on another thread, so the redraw is posted
                ' asynchronously to this control's thread.
                Me.BeginInvoke(New ProcedureDelegate(AddressOf UpdateInputDelayDisplay))
            Else
                ' The previous flag is restored rather than reset to False, so an outer suspension
                ' survives a nested call.
                Dim blOrgState As Boolean = blSuspendUiUpdate
                Dim intSecond As Integer = 10
                Dim strUnit As String = String.Empty
                Dim strSecondUnit As String = String.Empty

                Try
                    ' While set, the Scroll and ValueChanged handlers ignore the Value assignments
                    ' below. Without it, they would write the value straight back to the
                    ' controller.
                    blSuspendUiUpdate = True

                    ' A delay outside a control's range leaves that control unchanged instead of
                    ' throwing.
                    If ctrlText.InputDelay >= trkInputDelay.Minimum And ctrlText.InputDelay <= trkInputDelay.Maximum Then trkInputDelay.Value = CInt(ctrlText.InputDelay)
                    If ctrlText.InputDelay >= numInputDelay.Minimum And ctrlText.InputDelay <= numInputDelay.Maximum Then numInputDelay.Value = ctrlText.InputDelay

                    ' Only values from -1 to 1 use the singular: 1 gives "millisecond", 250 gives
                    ' "milliseconds".
                    If Math.Abs(ctrlText.InputDelay) > 1 Then
                        strUnit = "milliseconds"
                    Else
                        strUnit = "millisecond"
                    End If

                    ' Division gives a fraction: 500 becomes 0.5 and 1000 becomes 1, both
                    ' "second"; 1500 becomes 1.5, "seconds".
                    If Math.Abs(ctrlText.InputDelay / 1000) > 1 Then
                        strSecondUnit = "seconds"
                    Else
                        strSecondUnit = "second"
                    End If

                    ' Update Description Text
                    lblInputDelayMeasurement.Text = strUnit
                    ' With a delay of 1500 and intSecond 10, the text reads "delayed by 1500
                    ' milliseconds (1.5 seconds)", and an entry at 0:10 is saved as 0:11.5.
                    txtInputDelayDescription.Text = String.Format("While adding a subtitle entry, your time of input will be delayed by {0} {1} ({2} {3})." & vbNewLine & vbNewLine & _
                                                                  "That means, for example, if you create a new subtitle entry at 0:{4}, editor will save it as 0:{5}.", _
                                                                  ctrlText.InputDelay, strUnit, ctrlText.InputDelay / 1000, strSecondUnit, intSecond, intSecond + (ctrlText.InputDelay / 1000))
                Catch exThreadAbort As Threading.ThreadAbortException
                    Throw exThreadAbort
                Catch ex As Exception
                    CvLog.RecordMessage(ex, "Error occurred while updating input delay display.", "{D9D759C2-037D-4fbd-BAC0-AF589FE8A656}")
                Finally
                    ' Runs even after a logged failure, so the control handlers never stay
                    ' suspended.
                    blSuspendUiUpdate = blOrgState
                End Try
            End If
        Catch exThreadAbort As Threading.ThreadAbortException
            Throw exThreadAbort
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while updating input delay display.", "{DE793A2F-A68B-4499-A373-3F933D0FA4EE}")
        End Try
    End Sub

#End Region

#Region "GUI Event Handler"

    ''' <summary>
    ''' Ranges must be set before the first draw; otherwise the range checks in
    ''' UpdateInputDelayDisplay would test the controls' default ranges and skip larger delays.
    ''' </summary>
    Private Sub pnlTextEdit_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Initialize controls
            InitializeInputDelayControls()
            ' Draw controls
            UpdateInputDelayDisplay()
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while loading text edit control.", "{C4C7F22E-7E8C-43c2-8915-FABED257BDBA}")
        End Try
    End Sub

    Private Sub pnlTextEdit_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Disposed
        ' Unhooks so the controller no longer raises events into a disposed panel.
        DisconnectFromTextController()
    End Sub

    Private Sub trkInputDelay_Scroll(ByVal sender As Object, ByVal e As System.EventArgs) Handles trkInputDelay.Scroll
        Try
            If blSuspendUiUpdate = False Then
                If ctrlText IsNot Nothing Then
                    ' Scroll fires for user moves of the bar, so this pushes only user edits to
                    ' the controller.
                    ctrlText.InputDelay = trkInputDelay.Value
                End If
            End If
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while track bar value changed.", "{A74BA91C-6B8F-4de9-BE3B-5D7DC266EB47}")
        End Try
    End Sub

    Private Sub numInputDelay_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles numInputDelay.ValueChanged
        Try
            If blSuspendUiUpdate = False Then
                If ctrlText IsNot Nothing Then
                    ' Unlike the track bar's Scroll, ValueChanged also fires when code sets Value,
                    ' which is why the suspend flag guards this write.
                    ctrlText.InputDelay = numInputDelay.Value
                End If
            End If
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while numeric up down value changed.", "{2565C306-9226-4f9e-8FA1-305778B77042}")
        End Try
    End Sub

    Private Sub OnInputDelayChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            UpdateInputDelayDisplay()
        Catch exThreadAbort As Threading.ThreadAbortException
            Throw exThreadAbort
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while handling input delay changed event.", "{66D77828-00E3-4475-AFDD-A7FA1010BEE8}")
        End Try
    End Sub

#End Region

End Class
