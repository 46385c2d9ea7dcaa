' Keeps one shared form and runs callbacks synchronously on that form's thread.
Imports System.Windows.Forms

Friend Module UiInvokeExtension

#Region "   Base form."
    Dim base As Form
#End Region

#Region "    To set base form."
    Public Sub SetBaseForm(ByVal baseForm As Form)
        base = baseForm
    End Sub
#End Region

    ''' <summary>
    ''' If SetBaseForm was never called, the callback is silently skipped.
    ''' </summary>
    Public Sub Dispatch(ByVal callback As Action)
        If (Not base Is Nothing) Then
            base.Invoke(callback)
        End If
    End Sub

End Module
