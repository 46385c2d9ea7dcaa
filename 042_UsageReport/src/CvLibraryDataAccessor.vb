' Filters and sorts the collections that CvLibraryData exposes as shared members, and returns the
' results as new lists or dictionaries. The items in those results are the same objects that the
' source collections hold. Category and record queries match on parent or category ID and object
' type, and order ties by title, then ID. Chapter lookups go from a per-type chapter table to the
' owning record. The discovery queries narrow a caller-supplied record set to one source URL, then
' to its HTML resources.
Imports ElvaRia.Data.Local
Imports System.Data.SqlClient
Imports ElvaRiaPackageUtil

Friend Class CvLibraryDataAccessor

    Public Shared Function GetChildCategories(ByVal categoryId As Integer) As List(Of ElvaRiaPackageUtil.CvCategory)
        Dim result As IEnumerable(Of ElvaRiaPackageUtil.CvCategory) = Nothing

        ' Root categories, whose Parent is Nothing, never match, so this returns only the direct
        ' children of categoryId. Sorting by ID after Title keeps categories with the same title
        ' in a fixed order.
        result = (From category In CvLibraryData.CategoryList.Values
                  Where category.Parent IsNot Nothing AndAlso category.Parent.ID = categoryId
                  Order By category.Title, category.ID
                  Select category)

        If result Is Nothing Then
            Return New List(Of CvCategory)()
        Else
            Return result.ToList()
        End If
    End Function


    Public Shared Function GetRecordList(ByVal categoryId As Integer, ByVal objectType As ElvaRiaPackageUtil.ClkPackage.ObjectType) As List(Of ElvaRiaPackageUtil.CvdbRecord)
        Dim result As IEnumerable(Of ElvaRiaPackageUtil.CvdbRecord) = Nothing

        ' A record matches only when both its type and its own CategoryID are equal to the
        ' arguments. Records in subcategories of categoryId are not included.
        result = (From record In CvLibraryData.RecordList.Values
                  Where record.Package_Type = objectType AndAlso _
                    record.CategoryID = categoryId
                  Order By record.Title, record.ID
                  Select record)

        If result Is Nothing Then
            Return New List(Of ElvaRiaPackageUtil.CvdbRecord)()
        Else
            Return result.ToList()
        End If

    End Function

    Public Shared Function GetRecordByChapterID(ByVal objectType As ElvaRiaPackageUtil.ClkPackage.ObjectType, ByVal chapterId As Integer) As ElvaRiaPackageUtil.CvdbRecord
        Dim recordId As Integer = 0

        ' Each branch reads the chapter table for its type and keeps the RecordID only if
        ' RecordList also holds that record. A type with no branch, a missing chapter or a missing
        ' record leaves recordId at 0. For example, Image with chapter 7, whose RecordID is 12 and
        ' present in RecordList, gives 12.
        If objectType = ElvaRiaPackageUtil.ClkPackage.ObjectType.Audio AndAlso CvLibraryData.AudioChapterList.ContainsKey(chapterId) Then
            Dim audio As ElvaRiaPackageUtil.ClkPackage.Audio = CvLibraryData.AudioChapterList(chapterId)
            If CvLibraryData.RecordList.ContainsKey(audio.RecordID) Then
                recordId = audio.RecordID
            End If
        ElseIf objectType = ElvaRiaPackageUtil.ClkPackage.ObjectType.Image AndAlso CvLibraryData.ImageFileList.ContainsKey(chapterId) Then
            Dim image As ElvaRiaPackageUtil.ClkPackage.Image = CvLibraryData.ImageFileList(chapterId)
            If CvLibraryData.RecordList.ContainsKey(image.RecordID) Then
                recordId = image.RecordID
            End If
        ElseIf objectType = ElvaRiaPackageUtil.ClkPackage.ObjectType.LearningObject AndAlso CvLibraryData.LearningObjectList.ContainsKey(chapterId) Then
            Dim learningObject As ElvaRiaPackageUtil.ClkPackage.LearningObject = CvLibraryData.LearningObjectList(chapterId)
            If CvLibraryData.RecordList.ContainsKey(learningObject.RecordID) Then
                recordId = learningObject.RecordID
            End If
        ElseIf objectType = ElvaRiaPackageUtil.ClkPackage.ObjectType.Video AndAlso CvLibraryData.VideoChapterList.ContainsKey(chapterId) Then
            Dim chapter As ElvaRiaPackageUtil.ClkPackage.Chapter = CvLibraryData.VideoChapterList(chapterId)
            If CvLibraryData.RecordList.ContainsKey(chapter.RecordID) Then
                recordId = chapter.RecordID
            End If
        End If

        ' Anything not positive returns Nothing, including a stored RecordID of 0 or below.
        If recordId > 0 Then
            Return CvLibraryData.RecordList(recordId)
        Else
            Return Nothing
        End If

    End Function


    Public Shared Function GetDiscoveryRecordList(ByVal recordList As Dictionary(Of Integer, CvdbRecord)) As Dictionary(Of Integer, CvdbRecord)
        Dim result As IEnumerable(Of CvdbRecord) = Nothing
        ' The records kept come from recordList, not from CvLibraryData. A record is kept only
        ' when SourceUrl matches the literal exactly, so any difference in case or trailing slash
        ' fails.
        result = (From record In recordList.Values
                  Where (record.SourceUrl = "http://home.mediahub.example/")
                  Order By record.Title, record.ID
                  Select record)

        If result Is Nothing Then
            Return New Dictionary(Of Integer, CvdbRecord)()
        Else
            ' ToDictionary throws if two kept records share an ID.
            Return result.ToDictionary(Function(r) r.ID)
        End If

    End Function

    Public Shared Function GetDiscoveryChapterList(ByVal recordList As Dictionary(Of Integer, CvdbRecord)) As Dictionary(Of Integer, ElvaRiaPackageUtil.ClkPackage.Resource)
        Dim result As IEnumerable(Of ElvaRiaPackageUtil.ClkPackage.Resource) = Nothing
        ' The join keeps only resources whose RecordID matches a record in recordList. The
        ' ordering then runs by record, resource Number and resource ID.
        result = (From clkResource In CvLibraryData.ResourceList.Values
                  Join record In recordList.Values
                      On clkResource.RecordID Equals record.ID
                  Select clkResource, record) _
                  .Where(Function(b) b.clkResource.Extension = ".html") _
                  .OrderBy(Function(b) b.clkResource.RecordID) _
                  .ThenBy(Function(b) b.clkResource.Number) _
                  .ThenBy(Function(b) b.clkResource.ID) _
                  .Select(Function(b) b.clkResource)

        If result Is Nothing Then
            Return New Dictionary(Of Integer, ElvaRiaPackageUtil.ClkPackage.Resource)
        Else
            ' ToDictionary throws if a resource ID appears more than once, for example when two
            ' joined records share an ID.
            Return result.ToDictionary(Function(r) r.ID)
        End If

    End Function

End Class
