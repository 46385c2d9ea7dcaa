' Event data that carries a QueueState snapshot to handlers.
Imports ElvaRia.Upload.Components.IPC.ServiceIPC
Imports ElvaRiaPackageUtil

Friend Class ProcessingQueueStateReceivedEventArgs
    Inherits CvEventArgs

    Public Property QueueInfo As QueueState

End Class
