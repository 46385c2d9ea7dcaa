' Event data that carries one ServiceState to handlers.
Imports ElvaRia.Upload.Components.IPC.ServiceIPC
Imports ElvaRiaPackageUtil

Namespace ServiceIPC
Friend Class ServiceStateReceivedEventArgs
    Inherits CvEventArgs

    Public Property ServiceState As ServiceState
End Class
End Namespace
