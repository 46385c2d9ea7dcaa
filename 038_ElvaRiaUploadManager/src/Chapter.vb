Imports ElvaRiaPackageUtil


''' <summary>
''' The purpose of this structure is to include the whole audio data information including
''' record information in Cvdb, and chapters if the parent record contains chapters.
''' </summary>
Public Class CvdbAudioChapter(Of T As ICvdbRecord)
    Inherits ElvaRiaPackageUtil.ClkPackage.Audio
    ''' <summary>
    ''' Nothing until set; the ICvdbRecord constraint on T fixes which record type each instance
    ''' links to.
    ''' </summary>
    Public Property CvdbRecordWithChapter As T
End Class
''' <summary>
''' The purpose of this structure is to include the whole chapter data information including
''' record information in Cvdb, and chapters if the parent record contains chapters.
''' </summary>
Friend Class CvdbVideoChapter(Of T As ICvdbRecord)
    Inherits ElvaRiaPackageUtil.ClkPackage.Chapter
    ''' <summary>
    ''' Like the audio chapter, this stays Nothing until assigned.
    ''' </summary>
    Public Property CvdbRecordWithChapter As T
End Class
