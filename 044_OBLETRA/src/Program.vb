''' <summary>
''' Console start of the DVR recording service: runs the services until standard input closes.
''' </summary>
Module Program
    Sub Main()
        ServicesManager.Default.Initialize()
        ServicesManager.Default.OnStart()
        Console.In.ReadToEnd()
        ServicesManager.Default.OnEnd()
        ServicesManager.Default.Uninitialize()
    End Sub
End Module
