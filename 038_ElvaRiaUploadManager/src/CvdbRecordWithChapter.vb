''' <summary>
''' It is the parent class of the record in the Cvdb, and has a collection of chapter.
''' </summary>
Friend Class CvdbRecordWithChapter
    Inherits ElvaRiaPackageUtil.CvdbRecord
    Implements ICvdbRecordWithChapter

    ''' <summary>
    ''' Created with each instance and keyed by chapter number, so calling Add twice with one
    ''' number throws.
    ''' </summary>
    Public Property Chapters As New Dictionary(Of Integer, ElvaRiaPackageUtil.ICvdbChapter) Implements ICvdbRecordWithChapter.Chapters
End Class
