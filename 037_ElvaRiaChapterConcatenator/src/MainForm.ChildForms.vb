' Finds or creates child forms owned by the main form, shows them, and centers them over it.
' GetLibraryChildForm reuses an owned form of the requested type and tag, or creates and registers
' a new one. ShowChildForm reactivates a visible form or shows a hidden one. A form shown as a
' dialog is disposed after it closes, so the next lookup discards it and builds a fresh one.
' ThreadAbortException is rethrown, and other exceptions are logged.
Imports System
Imports System.Threading
Imports ElvaRiaPackageUtil
Partial Public Class MainForm
    Inherits System.Windows.Forms.Form
    Implements IServiceProvider, Components.MediaEditor.IProgressMonitor

#Region " Fields "
#End Region

#Region " Local Sub Forms "
    ''' <summary>
    ''' Passing Nothing as the ParamArray leaves ctrPara as Nothing, which selects the parameterless
    ''' constructor below.
    ''' </summary>
    Private Function GetLibraryChildForm(Of T As {New, Form})() As T
        Return GetLibraryChildForm(Of T)(Nothing, Nothing)
    End Function
    Private Function GetLibraryChildForm(Of T As {New, Form})(ByVal lpObjFrmTag As Object) As T
        Return GetLibraryChildForm(Of T)(lpObjFrmTag, Nothing)
    End Function

    ''' <summary>
    ''' A form of type T matches when both tags are set and equal. If either tag is Nothing, the
    ''' first form of that type matches. The search stops at the first match.
    ''' </summary>
    Private Function GetLibraryChildForm(Of T As {New, Form})(ByVal lpObjFrmTag As Object, ByVal ParamArray ctrPara() As Object) As T
        Dim frm As T = Nothing

        Try
            ' look up the trunk form that is the instance of the specified class
            If Not OwnedForms Is Nothing Then
                For Each frmInstance As Form In OwnedForms
                    Try
                        If TypeOf frmInstance Is T Then
                            If Not lpObjFrmTag Is Nothing AndAlso Not frmInstance.Tag Is Nothing Then
                                ' the tag value must be compared if it is a non-null value
                                If frmInstance.Tag.Equals(lpObjFrmTag) Then
                                    frm = CType(frmInstance, T)
                                End If
                            Else
                                ' returns the first instance of the form when tag is null
                                frm = CType(frmInstance, T)
                            End If

                            ' forces to create the new instance of child form in the following codes when the instance is disposed or closed
                            If Not frm Is Nothing Then
                                ' A disposed match is removed from the owned forms and dropped, so
                                ' a new instance is created below.
                                If frm.IsDisposed Then
                                    RemoveOwnedForm(frm)

                                    frm = Nothing
                                End If

                                Exit For
                            End If
                        End If
                    Catch exTI As ThreadAbortException
                        Throw exTI
                    Catch ex As Exception
                        ElvaRiaPackageUtil.Log.LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{45296E7F-A5AB-4df2-89F7-D78C37435B66}")
                    End Try
                Next
            End If

            ' creates the new instance of form when it's not found
            If frm Is Nothing Then
                If ctrPara Is Nothing Then
                    frm = New T()
                Else
                    ' Activator chooses the constructor of T whose parameters fit the supplied
                    ' argument values.
                    frm = CType(Activator.CreateInstance(GetType(T), ctrPara, Nothing), T)
                End If

                If Not lpObjFrmTag Is Nothing Then
                    frm.Tag = lpObjFrmTag
                End If

                frm.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent

                ' Registering the new form as owned is what lets later calls find and reuse it.
                AddOwnedForm(frm)
            End If

            Return frm
        Catch exTI As ThreadAbortException
            Throw exTI
        Catch ex As Exception
            ElvaRiaPackageUtil.Log.LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{9CEDEBBD-CACF-4986-AEAB-3598789D876D}")

            ' Returns Nothing on failure; ShowChildForm ignores a Nothing form.
            Return Nothing
        End Try
    End Function

    Private Sub ShowChildForm(ByVal lpHdlFrmChild As Form, ByVal blShowAsDialog As Boolean)
        Try
            If lpHdlFrmChild Is Nothing Then Exit Sub

            ' An already visible form is restored from minimized, recentered and brought to the
            ' front instead of being shown again.
            If lpHdlFrmChild.Visible Then
                lpHdlFrmChild.WindowState = FormWindowState.Normal
                CenterControl(Me, lpHdlFrmChild)

                lpHdlFrmChild.Activate()
            Else
                If blShowAsDialog Then
                    ' ShowDialog blocks until the form closes, and the following Dispose makes the
                    ' next lookup treat the form as stale.
                    lpHdlFrmChild.ShowDialog(Me)
                    Try
                        lpHdlFrmChild.Dispose()
                    Catch ex As Exception
                        Console.WriteLine(ex.ToString)
                    End Try
                Else
                    lpHdlFrmChild.Show()
                    CenterControl(Me, lpHdlFrmChild)
                End If
            End If
        Catch exTI As ThreadAbortException
            Throw exTI
        Catch ex As Exception
            ElvaRiaPackageUtil.Log.LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{587E6F3F-630C-4ae7-8DAC-54BF05501318}")
        End Try
    End Sub

    Private Sub CenterControl(ByVal lpCtrlParent As Control, ByVal lpCtrlChild As Control)
        If Not lpCtrlParent Is Nothing Then
            ' The offset starts from Me.Left and Me.Top while the sizes come from lpCtrlParent.
            ' The "/" division is floating point and CType rounds to even, so a width of 801 with
            ' a 400 child gives 200.5, which rounds to 200.
            Dim pLeft As Integer = CType(Me.Left + ((lpCtrlParent.Width - lpCtrlChild.Width) / 2), Integer)
            Dim pTop As Integer = CType(Me.Top + ((lpCtrlParent.Height - lpCtrlChild.Height) / 2), Integer)
            lpCtrlChild.Location = New Point(pLeft, pTop)
        End If
    End Sub
#End Region

End Class
