''' <summary>
''' Shows progress for a batch of video transcoding and import jobs, with a per-video title, a
''' running log and a count of finished files. WriteToLog, SetTitle and IncrementProgress can be
''' called from any thread, because each one wraps its UI update in an action and runs it on the
''' form's thread. The progress bar's Value and Maximum record how far the batch has got, and that
''' decides whether the batch counts as complete. Cancelling with the button or by closing the form
''' goes through CancelAllImports, which raises TranscodingCancelled at most once.
''' </summary>
Public Class frmDVRMultipleVideoTranscodingProgressAndLog
    Public Event TranscodingCancelled As EventHandler

    Public Property HasCancelledAllImports As Boolean = False

    Dim _totalFiles As Integer
    Dim _detailsExpanded As Boolean = False

    Public Sub New(ByVal totalFiles As Integer)
        _totalFiles = totalFiles


        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        lblVideoTitle.Text = String.Empty
        ' With totalFiles = 3 this reads "0 of 3 files". The bar runs from 0 to 3, so each
        ' IncrementProgress call counts one file.
        lblImportProgress.Text = "0 of " & totalFiles.ToString & " files"
        prgProgress.Maximum = totalFiles
        prgProgress.Minimum = 0
        prgProgress.Value = 0
        btnClose.Visible = False
        btnCancel.Visible = True
    End Sub


    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        btnCancel.Visible = False
        btnClose.Visible = True
        CancelAllImports()
    End Sub

    Public Sub WriteToLog(ByVal [text] As String)
        Dim action As Action = Sub()
                                   txtLog.Text &= [text] & Environment.NewLine
                               End Sub
        If Me.InvokeRequired Then
            ' Me.Invoke is synchronous, so the calling thread waits until the text has been
            ' appended on the UI thread.
            Me.Invoke(action)
        Else
            action.Invoke()
        End If
    End Sub

    Public Sub SetTitle(ByVal [text] As String)
        Dim action As Action = Sub()
                                   lblVideoTitle.Text = [text]
                                   tooltipVideoTitle.SetToolTip(lblVideoTitle, [text])
                               End Sub
        If Me.InvokeRequired Then
            Me.Invoke(action)
        Else
            action.Invoke()
        End If
    End Sub

    ''' <summary>
    ''' Increment the progress and adjust the progress label.
    ''' </summary>
    Public Sub IncrementProgress()
        Dim action As Action = Sub()
                                   ' Math.Min keeps extra calls from pushing Value past Maximum,
                                   ' which the ProgressBar would reject. With Maximum 3 and Value
                                   ' 3, Value stays 3.
                                   prgProgress.Value = Math.Min(prgProgress.Value + 1, prgProgress.Maximum)
                                   lblImportProgress.Text = Convert.ToInt32(prgProgress.Value).ToString & " of " & Convert.ToInt32(prgProgress.Maximum).ToString & " files"
                                   ' Once the last file is counted there is nothing left to
                                   ' cancel, so the Cancel button is swapped for Close.
                                   If prgProgress.Value >= prgProgress.Maximum Then
                                       btnCancel.Visible = False
                                       btnClose.Visible = True
                                   End If
                                   Application.DoEvents()
                               End Sub
        If Me.InvokeRequired Then
            Me.Invoke(action)
        Else
            action.Invoke()
        End If

    End Sub

    Private Sub CancelAllImports()
        ' Nothing happens after a cancel has already been made or once the bar is full, so the
        ' event fires no more than once.
        If HasCancelledAllImports = False AndAlso prgProgress.Value < prgProgress.Maximum Then
            prgProgress.Enabled = False
            HasCancelledAllImports = True
            RaiseEvent TranscodingCancelled(Me, Nothing)
        End If
    End Sub

    Public Function HasAllImportsCompletedOrCancelled() As Boolean
        Return HasCancelledAllImports Or prgProgress.Value = prgProgress.Maximum
    End Function

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub frmDVRMultipleVideoTranscodingProgressAndLog_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        ' And binds tighter than AndAlso, so the question is asked only when the user closes the
        ' form while work remains. Answering No keeps the form open.
        If e.CloseReason = CloseReason.UserClosing And Not HasAllImportsCompletedOrCancelled() AndAlso
           MessageBox.Show("There are videos being transcoded and imported. Are you sure you want to cancel?",
                           "Transcoding and Importing Cancellation",
                           MessageBoxButtons.YesNo,
                           MessageBoxIcon.Warning) = DialogResult.No Then
            e.Cancel = True
        Else
            ' Every other close, or a Yes answer, cancels the batch. CancelAllImports ignores this
            ' if the batch is already finished or cancelled.
            CancelAllImports()
        End If
    End Sub

    Private Sub picShowHideDetails_Click(sender As Object, e As EventArgs) Handles picShowHideDetails.Click, lblShowHideDetails.Click
        ' If expanded, then collapse
        ' if collapsed, then expand
        _detailsExpanded = Not _detailsExpanded

        If _detailsExpanded Then
            Me.Height = 534
            lblShowHideDetails.Text = "Hide Details"
            picShowHideDetails.Image = My.Resources.up_button
        Else
            Me.Height = 188
            lblShowHideDetails.Text = "Show Details"
            picShowHideDetails.Image = My.Resources.down_button
        End If


    End Sub
End Class
