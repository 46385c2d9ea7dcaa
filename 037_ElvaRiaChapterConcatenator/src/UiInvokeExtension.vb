''' <summary>
''' Runs a callback on BaseForm's UI thread, skipping it silently when no form handle exists.
''' </summary>
Module UiInvokeExtension
    Public Property BaseForm As Form

    Public Sub Dispatch(ByVal callback As Action)
        If Not BaseForm Is Nothing AndAlso BaseForm.IsHandleCreated Then
            BaseForm.Invoke(callback)
        End If
    End Sub
End Module
