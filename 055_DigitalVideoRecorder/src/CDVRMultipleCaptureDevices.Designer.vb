Partial Class CDVRMultipleCaptureDevices
    Inherits System.Windows.Forms.Form

    Friend WithEvents optimisationStatusLabel As System.Windows.Forms.LinkLabel
    Friend WithEvents startEditButton As DigitalVideoRecorder.DVRButton
    Public WithEvents step2ListView As DigitalVideoRecorder.DVRListView
    Public WithEvents step3ListView As DigitalVideoRecorder.DVRListView
    Friend WithEvents startOptimiseButton As DigitalVideoRecorder.DVRButton
    Friend WithEvents optimiseProgressBar As System.Windows.Forms.ProgressBar
    Friend WithEvents lowHDSpaceDetectTimer As System.Windows.Forms.Timer
    Friend WithEvents editContextMenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents RebuildIndexToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
End Class
