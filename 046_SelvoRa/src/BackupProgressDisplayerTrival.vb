''' <summary>
''' The default displayer of CVBackup: shows nothing, so CVBackup needs no Nothing checks.
''' </summary>
Public Class BackupProgressDisplayerTrival
    Implements IBackupProgressDisplayer

    Public Sub SetStatusText(ByVal status As String) Implements IBackupProgressDisplayer.SetStatusText
    End Sub
    Public Sub SetProgress(ByVal number As Integer) Implements IBackupProgressDisplayer.SetProgress
    End Sub
    Public Sub SetSpaceRequiredInGB(ByVal number As Long) Implements IBackupProgressDisplayer.SetSpaceRequiredInGB
    End Sub
    Public Sub SetTotalNumberOfVideoChapters(ByVal number As Integer) Implements IBackupProgressDisplayer.SetTotalNumberOfVideoChapters
    End Sub
    Public Sub SetTotalNumberOfAudioChapters(ByVal number As Integer) Implements IBackupProgressDisplayer.SetTotalNumberOfAudioChapters
    End Sub
    Public Sub SetTotalNumberOfImageCollectionFiles(ByVal number As Integer) Implements IBackupProgressDisplayer.SetTotalNumberOfImageCollectionFiles
    End Sub
    Public Sub SetTotalNumberOfLearningObjects(ByVal number As Integer) Implements IBackupProgressDisplayer.SetTotalNumberOfLearningObjects
    End Sub
    Public Sub SetTotalNumberOfResourceFiles(ByVal number As Integer) Implements IBackupProgressDisplayer.SetTotalNumberOfResourceFiles
    End Sub
    Public Sub SetTotalNumberOfCoverImages(ByVal number As Integer) Implements IBackupProgressDisplayer.SetTotalNumberOfCoverImages
    End Sub
    Public Sub SetTotalNumberOfSubtitleFiles(ByVal number As Integer) Implements IBackupProgressDisplayer.SetTotalNumberOfSubtitleFiles
    End Sub
    Public Sub SetTotalNumberOfLocalCacheFiles(ByVal number As Integer) Implements IBackupProgressDisplayer.SetTotalNumberOfLocalCacheFiles
    End Sub
    Public Sub SetNumberOfVideoChaptersToBackup(ByVal number As Integer) Implements IBackupProgressDisplayer.SetNumberOfVideoChaptersToBackup
    End Sub
    Public Sub SetNumberOfAudioChaptersToBackup(ByVal number As Integer) Implements IBackupProgressDisplayer.SetNumberOfAudioChaptersToBackup
    End Sub
    Public Sub SetNumberOfImageCollectionFilesToBackup(ByVal number As Integer) Implements IBackupProgressDisplayer.SetNumberOfImageCollectionFilesToBackup
    End Sub
    Public Sub SetNumberOfLearningObjectsToBackup(ByVal number As Integer) Implements IBackupProgressDisplayer.SetNumberOfLearningObjectsToBackup
    End Sub
    Public Sub SetNumberOfResourceFilesToBackup(ByVal number As Integer) Implements IBackupProgressDisplayer.SetNumberOfResourceFilesToBackup
    End Sub
    Public Sub SetNumberOfCoverImagesToBackup(ByVal number As Integer) Implements IBackupProgressDisplayer.SetNumberOfCoverImagesToBackup
    End Sub
    Public Sub SetNumberOfSubtitleFilesToBackup(ByVal number As Integer) Implements IBackupProgressDisplayer.SetNumberOfSubtitleFilesToBackup
    End Sub
    Public Sub SetNumberOfLocalCacheChaptersToBackup(ByVal number As Integer) Implements IBackupProgressDisplayer.SetNumberOfLocalCacheChaptersToBackup
    End Sub
    Public Sub SetNumberOfVideoChaptersProcessed(ByVal number As Integer) Implements IBackupProgressDisplayer.SetNumberOfVideoChaptersProcessed
    End Sub
    Public Sub SetNumberOfAudioChaptersProcessed(ByVal number As Integer) Implements IBackupProgressDisplayer.SetNumberOfAudioChaptersProcessed
    End Sub
    Public Sub SetNumberOfImageCollectionFilesProcessed(ByVal number As Integer) Implements IBackupProgressDisplayer.SetNumberOfImageCollectionFilesProcessed
    End Sub
    Public Sub SetNumberOfLearningObjectsProcessed(ByVal number As Integer) Implements IBackupProgressDisplayer.SetNumberOfLearningObjectsProcessed
    End Sub
    Public Sub SetNumberOfResourceFilesProcessed(ByVal number As Integer) Implements IBackupProgressDisplayer.SetNumberOfResourceFilesProcessed
    End Sub
    Public Sub SetNumberOfCoverImagesProcessed(ByVal number As Integer) Implements IBackupProgressDisplayer.SetNumberOfCoverImagesProcessed
    End Sub
    Public Sub SetNumberOfSubtitleFilesProcessed(ByVal number As Integer) Implements IBackupProgressDisplayer.SetNumberOfSubtitleFilesProcessed
    End Sub
    Public Sub SetNumberOfLocalCacheFilesProcessed(ByVal number As Integer) Implements IBackupProgressDisplayer.SetNumberOfLocalCacheFilesProcessed
    End Sub
End Class
