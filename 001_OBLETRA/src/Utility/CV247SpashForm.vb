Namespace Utility
''' <summary>
''' The borderless splash shown over a program's main form while it starts: ShowSplash shows a message (for a
''' while when given milliseconds), HideSplash hides it. Safe to call from any thread.
''' </summary>
Public Class CV247SpashForm
    Inherits Form

    Private Shared _instance As CV247SpashForm = Nothing
    Private Shared ReadOnly _syncLockObj As New Object
    Private ReadOnly _messageLabel As New Label
    Private ReadOnly _hideTimer As New Timer

    Public Shared Function Instance() As CV247SpashForm
        SyncLock _syncLockObj
            If IsNothing(_instance) OrElse _instance.IsDisposed Then _instance = New CV247SpashForm()
            Return _instance
        End SyncLock
    End Function

    Protected Sub New()
        FormBorderStyle = FormBorderStyle.None
        ShowInTaskbar = False
        StartPosition = FormStartPosition.Manual
        Size = New Size(360, 80)
        BackColor = Color.FromArgb(64, 64, 64)
        _messageLabel.Dock = DockStyle.Fill
        _messageLabel.ForeColor = Color.White
        _messageLabel.TextAlign = ContentAlignment.MiddleCenter
        Controls.Add(_messageLabel)
        AddHandler _hideTimer.Tick, Sub()
                                        _hideTimer.Stop()
                                        Hide()
                                    End Sub
    End Sub

    ''' <summary>
    ''' The form the splash is centred over and closed with.
    ''' </summary>
    Public Shadows Property ParentForm As Form

    ''' <summary>
    ''' Keeps the splash centred over its parent form and closes it with that form.
    ''' </summary>
    Public Sub RegisterEvent()
        If IsNothing(ParentForm) Then Exit Sub
        AddHandler ParentForm.Move, Sub() CentreOverParent()
        AddHandler ParentForm.Resize, Sub() CentreOverParent()
        AddHandler ParentForm.FormClosed, Sub() Close()
    End Sub

    ''' <summary>
    ''' Shows the message; with displayTime (ms) above 0 the splash hides itself after that time.
    ''' </summary>
    Public Sub ShowSplash(ByVal msg As String, Optional ByVal displayTime As Integer = 0)
        CV247Utility.Instance.UIThreadInvoke(Me, Sub()
                                                     _messageLabel.Text = msg
                                                     CentreOverParent()
                                                     If Not Visible Then
                                                         TopMost = True
                                                         Show()
                                                     End If
                                                     Refresh()
                                                     _hideTimer.Stop()
                                                     If displayTime > 0 Then
                                                         _hideTimer.Interval = displayTime
                                                         _hideTimer.Start()
                                                     End If
                                                 End Sub)
    End Sub

    Public Sub HideSplash()
        CV247Utility.Instance.UIThreadInvoke(Me, Sub()
                                                     _hideTimer.Stop()
                                                     Hide()
                                                 End Sub)
    End Sub

    Private Sub CentreOverParent()
        Dim area As Rectangle = If(IsNothing(ParentForm), Screen.PrimaryScreen.WorkingArea, ParentForm.Bounds)
        Location = New Point(area.Left + (area.Width - Width) \ 2, area.Top + (area.Height - Height) \ 2)
    End Sub
End Class
End Namespace
