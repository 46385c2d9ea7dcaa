' Converts database rows into category, lesson, library object, chapter, resource and
' lesson-category node objects. Each transform reads its columns through TryToGetIntValue and
' TryToGetStringValue. These replace a missing column, DBNull or an unparseable number with 0 or
' an empty string instead of throwing, so a partial row still yields a node. For chapter rows, the
' columns read for title and owning object ID depend on the object type passed in.
Imports ElvaRiaPackageUtil.ClkPackage
Imports System.Data

Friend Class CvTransformer
    ''' <summary>
    ''' Reads ID, CategoryTitle and PermissionValue; a row lacking any of them produces a node with
    ''' 0 or an empty string in that slot.
    ''' </summary>
    Public Shared Function TransformToCategoryNode(ByVal categoryDataRow As DataRow) As CategoryNode
        Dim id As Integer = 0
        TryToGetIntValue(categoryDataRow, "ID", id)

        Dim title As String = String.Empty
        TryToGetStringValue(categoryDataRow, "CategoryTitle", title)

        Dim permValue As Integer = 0
        TryToGetIntValue(categoryDataRow, "PermissionValue", permValue)

        Return New CategoryNode(id, title, permValue)
    End Function

    ''' <summary>
    ''' Reads name, owner, IP address, message, category, lesson ID and permission; the ID comes
    ''' from the LessonID column, not ID as in the other transforms.
    ''' </summary>
    Public Shared Function TransformToLessonNode(ByVal lessonDataRow As DataRow) As LessonNode
        Dim name As String = String.Empty
        TryToGetStringValue(lessonDataRow, "Name", name)

        Dim owner As String = String.Empty
        TryToGetStringValue(lessonDataRow, "Owner", owner)

        Dim ip As String = String.Empty
        TryToGetStringValue(lessonDataRow, "IPAddress", ip)

        Dim msg As String = String.Empty
        TryToGetStringValue(lessonDataRow, "Message", msg)

        Dim categoryId As Integer = 0
        TryToGetIntValue(lessonDataRow, "CategoryID", categoryId)

        Dim id As Integer = 0
        TryToGetIntValue(lessonDataRow, "LessonID", id)

        Dim permValue As Integer = 0
        TryToGetIntValue(lessonDataRow, "PermissionValue", permValue)

        Return New LessonNode(name, owner, ip, msg, categoryId, id, permValue)
    End Function

    ''' <summary>
    ''' The object's name is taken from the VideoTitle column whatever ObjectTypeID holds.
    ''' </summary>
    Public Shared Function TransformToLibraryObjectNode(ByVal recordDataRow As DataRow) As LibraryObjectNode
        Dim categoryId As Integer = 0
        TryToGetIntValue(recordDataRow, "CategoryID", categoryId)

        Dim id As Integer = 0
        TryToGetIntValue(recordDataRow, "ID", id)

        Dim name As String = String.Empty
        TryToGetStringValue(recordDataRow, "VideoTitle", name)

        Dim objectTypeId As Integer = 0
        TryToGetIntValue(recordDataRow, "ObjectTypeID", objectTypeId)

        Dim permValue As Integer = 0
        TryToGetIntValue(recordDataRow, "PermissionValue", permValue)

        Return New LibraryObjectNode(id, name, objectTypeId, categoryId, permValue)
    End Function

    Public Shared Function TransformToLibraryObjectChapterNode(ByVal chapterDataRow As DataRow, ByVal objectTypeId As ObjectType) As LibraryObjectChapterNode
        Dim chapterId As Integer = 0
        TryToGetIntValue(chapterDataRow, "ID", chapterId)

        ' The title column depends on the type: Image reads ImageTitle, Interactivity reads Title
        ' and every other type reads ChapterTitle, while LearningObject uses a fixed label and
        ' reads no column.
        Dim chapterTitle As String = String.Empty
        If (objectTypeId = ObjectType.MTObject_Image) Then
            TryToGetStringValue(chapterDataRow, "ImageTitle", chapterTitle)
        ElseIf (objectTypeId = ObjectType.MTObject_LearningObject) Then
            'tracing of quiz does not report which quiz question has been cued
            chapterTitle = "Learning Object"
        ElseIf (objectTypeId = ObjectType.MTObject_Interactivity) Then
            TryToGetStringValue(chapterDataRow, "Title", chapterTitle)
        Else
            TryToGetStringValue(chapterDataRow, "ChapterTitle", chapterTitle)
        End If

        ' The ID column depends on the type: Audio reads AudioID, Image reads ImageID and
        ' LearningObject reads LearningObjectID, while all others, Interactivity included, read
        ' VideoID. An Audio row therefore takes its title from ChapterTitle and its ID from
        ' AudioID.
        Dim objectId As Integer = 0
        If (objectTypeId = ObjectType.MTObject_Audio) Then
            TryToGetIntValue(chapterDataRow, "AudioID", objectId)
        ElseIf (objectTypeId = ObjectType.MTObject_Image) Then
            TryToGetIntValue(chapterDataRow, "ImageID", objectId)
        ElseIf (objectTypeId = ObjectType.MTObject_LearningObject) Then
            TryToGetIntValue(chapterDataRow, "LearningObjectID", objectId)
        Else
            TryToGetIntValue(chapterDataRow, "VideoID", objectId)
        End If

        Dim permValue As Integer = 0
        TryToGetIntValue(chapterDataRow, "PermissionValue", permValue)

        Return New LibraryObjectChapterNode(chapterId, chapterTitle, objectId, permValue, objectTypeId)
    End Function


    ''' <summary>
    ''' The owning object is identified by the VideoID column.
    ''' </summary>
    Public Shared Function TransformToResourceNode(ByVal resourceDataRow As DataRow) As LibraryObjectResourceNode
        Dim resourceId As Integer = 0
        TryToGetIntValue(resourceDataRow, "ID", resourceId)

        Dim resourceTitle As String = String.Empty
        TryToGetStringValue(resourceDataRow, "ResourceTitle", resourceTitle)

        Dim videoId As Integer = 0
        TryToGetIntValue(resourceDataRow, "VideoID", videoId)

        Dim permValue As Integer = 0
        TryToGetIntValue(resourceDataRow, "PermissionValue", permValue)

        Return New LibraryObjectResourceNode(resourceId, resourceTitle, videoId, permValue)
    End Function

    ''' <summary>
    ''' ParentID defaults to 0 when absent or null, which cannot be told apart from a stored 0.
    ''' </summary>
    Public Shared Function TransformToLessonCategoryNode(ByVal lessonCategoryDataRow As DataRow) As LessonCategoryNode
        Dim lessonCategoryId As Integer = 0
        TryToGetIntValue(lessonCategoryDataRow, "ID", lessonCategoryId)

        Dim lessonCategoryParentId As Integer = 0
        TryToGetIntValue(lessonCategoryDataRow, "ParentID", lessonCategoryParentId)

        Dim lessonCategoryTitle As String = String.Empty
        TryToGetStringValue(lessonCategoryDataRow, "CategoryTitle", lessonCategoryTitle)

        Dim permValue As Integer = 0
        TryToGetIntValue(lessonCategoryDataRow, "PermissionValue", permValue)

        Return New LessonCategoryNode(lessonCategoryId, lessonCategoryParentId, lessonCategoryTitle, permValue)
    End Function

    ''' <summary>
    ''' Returns True only when the column exists, holds neither DBNull nor Nothing, and its text
    ''' parses as an Integer. For example, 42 or "42" gives 42, while "4.5", "3000000000" or a
    ''' missing column throws inside the Try and returns False with intValue 0.
    ''' </summary>
    Public Shared Function TryToGetIntValue(ByVal sourceDataRow As DataRow, ByVal columnName As String, ByRef intValue As Integer) As Boolean
        Try
            ' Reset before any read so a failed lookup leaves 0 rather than the caller's previous
            ' value.
            intValue = 0
            If Not TypeOf sourceDataRow(columnName) Is DBNull AndAlso Not sourceDataRow(columnName) Is Nothing Then
                intValue = Integer.Parse(sourceDataRow(columnName).ToString())
                Return True
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns True for any non-null value converted with ToString, including an empty string;
    ''' DBNull, Nothing or a missing column give False and an empty string.
    ''' </summary>
    Public Shared Function TryToGetStringValue(ByVal sourceDataRow As DataRow, ByVal columnName As String, ByRef strValue As String) As Boolean
        Try
            ' Cleared first so that a failed read leaves an empty string, not a stale value.
            strValue = String.Empty
            If Not TypeOf sourceDataRow(columnName) Is DBNull AndAlso sourceDataRow(columnName) IsNot Nothing Then
                strValue = sourceDataRow(columnName).ToString()
                Return True
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function
End Class
