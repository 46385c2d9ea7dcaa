Option Explicit On
Option Strict On
Option Infer Off

Friend Class SubtitleDataController
    Implements IDisposable

#Region "Variables"

    Private blDisposed As Boolean = (False)

#End Region

#Region "Construct & Destruct"

    Friend Sub New()
    End Sub

    ''' <summary>
    ''' This class holds no resources, so disposing only sets the flag, and repeated calls do
    ''' nothing more.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If (Me.blDisposed = (False)) Then
        End If
        Me.blDisposed = (True)
    End Sub

    Overloads Sub Dispose() Implements IDisposable.Dispose

        Me.Dispose(True)
        ' GC.SuppressFinalize is in spot to record the fact that the garbage collector does not have to call the 
        ' finalizers of any of those objects before the program ends.
        GC.SuppressFinalize(Me)

    End Sub 'Dispose

#End Region

End Class 'SubtitleDataController
