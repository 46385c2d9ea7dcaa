' Message box service for a CDVRMultipleCaptureDevices owner that sends WriteLine text to the
' owner's Log method.
Imports ElvaRia.Components.MediaEditor

Public Class MessageService
    Inherits MessageBoxService

    Private _owner As CDVRMultipleCaptureDevices

    Public Sub New(owner As CDVRMultipleCaptureDevices)
        MyBase.New(owner)
        Me._owner = owner
    End Sub

    Public Overrides Sub WriteLine(ByVal text As String)
        _owner.Log(text)
    End Sub
End Class
