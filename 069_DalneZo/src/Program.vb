''' <summary>
''' Start of the Podcast Manager: the download manager window and the channel manager, which keeps
''' the program running until it is closed.
''' </summary>
Module Program
    <STAThread()>
    Sub Main()
        Application.EnableVisualStyles()
        Dim downloadManager As New PodCastForm()
        downloadManager.Show()
        Application.Run(New PodcastChannelManager())
    End Sub
End Module
