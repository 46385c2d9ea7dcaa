' Shows the main editor's current state text and process progress on a splash form while that
' editor works. BindMainFormEvents subscribes to the editor's StateChanged and
' ProcessProgressChanged events. Each handler reads State or ProcessProgress from the sending form
' and passes it to UpdateControlText or UpdateProgress. Those two methods may be called off the UI
' thread, so they re-post themselves to the control's thread before touching it. Events raised
' before BindMainFormEvents is called are not reflected.
Imports ElvaRiaPackageUtil
Friend Class frmSplash

#Region "Declarations"

    ''' <summary>
    ''' Its signature matches both UpdateControlText and UpdateProgress, so either method can queue
    ''' itself through BeginInvoke with the same two arguments.
    ''' </summary>
    Private Delegate Sub UpdateControlDelegate(ByVal sender As Control, ByVal e As Object)

#End Region

#Region "Init Method"

    ''' <summary>
    ''' A null form is ignored. Any other failure is logged instead of raised, so the splash form
    ''' keeps running without live updates.
    ''' </summary>
    Friend Sub BindMainFormEvents(ByVal lpFrmMain As ElvaRiaSubtitleEditForm)
        Try
            ' Bind to progress bar of current progress
            If lpFrmMain IsNot Nothing Then

                ' Control
                AddHandler lpFrmMain.StateChanged, AddressOf OnMainFormStateChanged
                AddHandler lpFrmMain.ProcessProgressChanged, AddressOf OnMainFormProgressChanged

            End If
        Catch exThreadAbort As Threading.ThreadAbortException
            ' Rethrown so a thread abort is not logged as an ordinary binding error.
            Throw exThreadAbort
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while binding data.", "{768C0065-5A33-4e76-84E0-7B42285B4372}")
        End Try
    End Sub

#End Region

#Region "General Method"

    Private Sub OnMainFormStateChanged(ByVal sender As Object, ByVal e As CvEventArgs)
        Dim frmMain As ElvaRiaSubtitleEditForm = Nothing

        Try
            If sender IsNot Nothing Then
                ' Only a sender of the editor form type is read; any other sender is ignored
                ' silently.
                If TypeOf sender Is ElvaRiaSubtitleEditForm Then
                    frmMain = CType(sender, ElvaRiaSubtitleEditForm)

                    ' State is passed as an Object, and UpdateControlText applies it only when it
                    ' is a String.
                    UpdateControlText(lblMessage, frmMain.State)
                End If
            End If
        Catch exThreadAbort As Threading.ThreadAbortException
            Throw exThreadAbort
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while handling main form StateChagned event.", "{8B43DED4-DDF0-4dbd-8422-EFC9DCAC2730}")
        End Try
    End Sub

    Private Sub OnMainFormProgressChanged(ByVal sender As Object, ByVal e As CvEventArgs)
        Dim frmMain As ElvaRiaSubtitleEditForm = Nothing

        Try
            If sender IsNot Nothing Then
                If TypeOf sender Is ElvaRiaSubtitleEditForm Then
                    frmMain = CType(sender, ElvaRiaSubtitleEditForm)

                    ' The value reaches the bar only if it is a boxed Integer that lies within the
                    ' bar's Minimum..Maximum.
                    UpdateProgress(prgProcess, frmMain.ProcessProgress)
                End If
            End If
        Catch exThreadAbort As Threading.ThreadAbortException
            Throw exThreadAbort
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while handling main form ProgressChanged event.", "{773CA390-0AB1-4192-91FC-B1CE5C0252EB}")
        End Try
    End Sub

    Private Sub UpdateControlText(ByVal lpCtrl As Control, ByVal e As Object)
        Dim objParam() As Object

        If lpCtrl Is Nothing Or e Is Nothing Then
            Exit Sub
        End If

        ' Off the UI thread, BeginInvoke queues this same method with the same arguments and
        ' returns before the text changes; the queued call then takes the Else branch on the
        ' control's thread.
        If lpCtrl.InvokeRequired = True Then
            objParam = New Object() {lpCtrl, e}
            lpCtrl.BeginInvoke(New UpdateControlDelegate(AddressOf UpdateControlText), objParam)
        Else
            Dim strTxt As String = String.Empty

            Try
                If TypeOf e Is String Then
                    strTxt = CStr(e)
                    ' Assigning only on a change avoids a redundant Text set and repaint for
                    ' repeated identical states.
                    If lpCtrl.Text <> strTxt Then
                        lpCtrl.Text = strTxt
                    End If
                End If
            Catch exThreadAbort As Threading.ThreadAbortException
                Throw exThreadAbort
            Catch ex As Exception
                CvLog.RecordMessage(ex, "Error occurred while updating control text." & vbNewLine & _
                                    "Control: " & lpCtrl.Name & vbNewLine & _
                                    "Text: " & CStr(e), _
                                    "{59EBB10F-4806-4095-80D0-614119DCC988}")
            End Try
        End If
    End Sub

    Private Sub UpdateProgress(ByVal lpCtrl As Control, ByVal e As Object)
        Dim objParam() As Object

        If lpCtrl Is Nothing Or e Is Nothing Then
            Exit Sub
        End If

        If lpCtrl.InvokeRequired = True Then
            objParam = New Object() {lpCtrl, e}
            lpCtrl.BeginInvoke(New UpdateControlDelegate(AddressOf UpdateProgress), objParam)
        Else
            Dim intValue As Integer = 0
            Dim prgCtrl As ProgressBar = Nothing

            Try
                ' A Long or Double progress value fails the Integer test and is dropped.
                If TypeOf lpCtrl Is ProgressBar And TypeOf e Is Integer Then
                    prgCtrl = CType(lpCtrl, ProgressBar)
                    intValue = CInt(e)
                    ' Out-of-range values are skipped rather than clamped, because
                    ' ProgressBar.Value throws outside its range; with 0..100, a value of 150
                    ' leaves the bar where it was.
                    If intValue >= prgCtrl.Minimum And intValue <= prgCtrl.Maximum Then
                        prgCtrl.Value = intValue
                    End If
                End If
            Catch exThreadAbort As Threading.ThreadAbortException
                Throw exThreadAbort
            Catch ex As Exception
                CvLog.RecordMessage(ex, "Error occurred while updating progress bar value." & vbNewLine & _
                                    "Value: " & CStr(CInt(e)), _
                                    "{F1A4BDF2-BABD-42e4-BE4B-00115043A09D}")
            End Try
        End If
    End Sub

#End Region

End Class
