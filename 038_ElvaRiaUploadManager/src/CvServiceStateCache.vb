' Holds one process-wide dictionary of ProcessState values keyed by integer; every caller shares
' it, and ResetStates empties it in place.
Option Strict On
Option Explicit On

Imports ElvaRia.Upload.Components.IPC.ServiceIPC

Friend Class CvServiceStateCache

    Public Shared ReadOnly Property FileStates() As Dictionary(Of Integer, ProcessState)
        Get
            Return filestateList
        End Get
    End Property

    Public Shared Sub ResetStates()
        filestateList.Clear()
    End Sub

    Shared filestateList As New Dictionary(Of Integer, ProcessState)
End Class
