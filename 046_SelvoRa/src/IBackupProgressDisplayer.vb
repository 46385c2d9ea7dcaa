''' <summary>
''' Provides functions to set the number of files involved in creating, validating and/or restoring a backup.
''' </summary>
Public Interface IBackupProgressDisplayer
    ''' <summary>
    ''' Status text and the integer progress value are the only members not tied to a content
    ''' category, and nothing here limits the range of either value.
    ''' </summary>
    Sub SetStatusText(ByVal status As String)
    Sub SetProgress(ByVal number As Integer)
    ''' <summary>
    ''' Unlike every other setter this one takes a Long, so the figure passed can exceed the Integer
    ''' range used by the counts.
    ''' </summary>
    Sub SetSpaceRequiredInGB(ByVal number As Long)
    ''' <summary>
    ''' The eight setters from here give one total per content category, and the same eight
    ''' categories repeat in this order in the next two groups.
    ''' </summary>
    Sub SetTotalNumberOfVideoChapters(ByVal number As Integer)
    Sub SetTotalNumberOfAudioChapters(ByVal number As Integer)
    Sub SetTotalNumberOfImageCollectionFiles(ByVal number As Integer)
    Sub SetTotalNumberOfLearningObjects(ByVal number As Integer)
    Sub SetTotalNumberOfResourceFiles(ByVal number As Integer)
    Sub SetTotalNumberOfCoverImages(ByVal number As Integer)
    Sub SetTotalNumberOfSubtitleFiles(ByVal number As Integer)
    Sub SetTotalNumberOfLocalCacheFiles(ByVal number As Integer)
    ''' <summary>
    ''' Second group of eight, in the same category order as the totals above.
    ''' </summary>
    Sub SetNumberOfVideoChaptersToBackup(ByVal number As Integer)
    Sub SetNumberOfAudioChaptersToBackup(ByVal number As Integer)
    Sub SetNumberOfImageCollectionFilesToBackup(ByVal number As Integer)
    Sub SetNumberOfLearningObjectsToBackup(ByVal number As Integer)
    Sub SetNumberOfResourceFilesToBackup(ByVal number As Integer)
    Sub SetNumberOfCoverImagesToBackup(ByVal number As Integer)
    Sub SetNumberOfSubtitleFilesToBackup(ByVal number As Integer)
    Sub SetNumberOfLocalCacheChaptersToBackup(ByVal number As Integer)
    ''' <summary>
    ''' Third group of eight, again in the same category order, for the counts processed.
    ''' </summary>
    Sub SetNumberOfVideoChaptersProcessed(ByVal number As Integer)
    Sub SetNumberOfAudioChaptersProcessed(ByVal number As Integer)
    Sub SetNumberOfImageCollectionFilesProcessed(ByVal number As Integer)
    Sub SetNumberOfLearningObjectsProcessed(ByVal number As Integer)
    Sub SetNumberOfResourceFilesProcessed(ByVal number As Integer)
    Sub SetNumberOfCoverImagesProcessed(ByVal number As Integer)
    Sub SetNumberOfSubtitleFilesProcessed(ByVal number As Integer)
    Sub SetNumberOfLocalCacheFilesProcessed(ByVal number As Integer)
End Interface
