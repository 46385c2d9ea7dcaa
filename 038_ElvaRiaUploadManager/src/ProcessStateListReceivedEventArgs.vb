' Event data that carries a ProcessStates list to handlers.
Imports ElvaRiaPackageUtil
Imports ElvaRia.Upload.Components.IPC
Imports ElvaRia.Upload.Components.IPC.ServiceIPC

Friend Class ProcessStateListReceivedEventArgs
    Inherits CvEventArgs

    Public Property ProcessStateList As ProcessStates

End Class
