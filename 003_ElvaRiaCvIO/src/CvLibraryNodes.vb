' Builds a tree of library categories holding video records, totals the videos, selected videos
' and estimated selected bytes over each subtree, and mirrors the tree as folders on disk. A
' record's folder path comes from its category's path, which is built by recursing up through the
' parents, so folders are created from the top down. Each node creates its folder once, picks a
' unique name, and remembers it so later calls reuse the same path.
Imports System.IO
Imports ElvaRiaPackageUtil
Friend Class LibraryCategory
    Inherits CvCategory
    Private dirName As String = String.Empty
    Property Selected As Boolean = False
    Property Videos As New List(Of CvRecord)

    ''' <summary>
    ''' Counts this category's videos plus, recursively, those of every descendant; each child must
    ''' be a LibraryCategory or the loop's cast fails.
    ''' </summary>
    Public Function GetNumberOfVideos() As Integer
        Dim intNumVideos As Integer = 0

        intNumVideos = Videos.Count

        For Each child As LibraryCategory In Children
            intNumVideos += child.GetNumberOfVideos
        Next

        Return intNumVideos
    End Function

    Public Function GetNumberOfSelectedVideos() As Integer
        Dim intNumVideos As Integer = 0

        For Each record As CvRecord In Videos
            If record.Selected Then
                intNumVideos += 1
            End If
        Next

        For Each child As LibraryCategory In Children
            intNumVideos += child.GetNumberOfSelectedVideos
        Next

        Return intNumVideos
    End Function

    ''' <summary>
    ''' Sums the TotalSize of selected records across the whole subtree, giving a byte estimate for
    ''' the selection.
    ''' </summary>
    Public Function GetSelectedRecordSize() As Long
        Dim size As Long = 0

        For Each record As CvRecord In Videos
            If record.Selected Then
                size += record.TotalSize
            End If
        Next

        For Each child As LibraryCategory In Children
            size += child.GetSelectedRecordSize
        Next

        Return size
    End Function

    ''' <summary>
    ''' Returns this category's folder path relative to lpRootPath, ending in a separator.
    ''' lpRootPath is joined without adding a separator, so it must already end in one.
    ''' </summary>
    Public Function CreateDirectoryIfNotExists(ByVal lpRootPath As String) As String
        Dim ret, parentDir As String
        Dim counter As Integer = 0
        Dim dirToCreate, dirToCreateNoTrim, testDirName As String
        dirToCreate = String.Empty
        ret = String.Empty
        Dim parentCat As LibraryCategory = Nothing

        'Determine the parent directory path
        If Parent Is Nothing Then
            ' The root category maps to lpRootPath itself and gets no folder of its own.
            ret = String.Empty
        ElseIf (Not String.IsNullOrEmpty(dirName)) Then
            parentCat = CType(Parent, LibraryCategory)
            ' The folder name is already known from an earlier call, so the path is rebuilt
            ' without touching the disk.
            ret = parentCat.CreateDirectoryIfNotExists(lpRootPath) & dirName & Path.DirectorySeparatorChar
        Else
            'Create Directory from title
            parentCat = CType(Parent, LibraryCategory)
            parentDir = parentCat.CreateDirectoryIfNotExists(lpRootPath)
            testDirName = CvExtractor.FilterIllegalCharacters(Title)
            dirToCreateNoTrim = testDirName
            dirToCreate = dirToCreateNoTrim
            ret = parentDir & dirToCreate

            ' Adds a counter suffix until the name is free. For example, if "Intro" exists the
            ' name becomes "Intro (0)", and if that exists too it becomes "Intro (1)".
            While (Directory.Exists(lpRootPath & ret))
                dirToCreateNoTrim = testDirName & " (" & counter & ")"
                dirToCreate = dirToCreateNoTrim
                ret = parentDir & dirToCreate
                counter += 1
            End While
            ' Caching the chosen name keeps later calls, such as one for each record in this
            ' category, from creating more suffixed folders.
            dirName = dirToCreateNoTrim
            ' Guarantees exactly one trailing separator, so child names can be appended directly.
            ret = ret.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            Directory.CreateDirectory(lpRootPath & ret)
        End If

        Return ret
    End Function

End Class

Friend Class CvRecord
    Inherits CvdbRecord

    Protected cntDirName As String = String.Empty
    Protected ttlSize As Long
    Property Selected As Boolean
    ''' <summary>
    ''' Category is the parent folder for this record's folder. When it is Nothing, the folder goes
    ''' straight under lpRootPath.
    ''' </summary>
    Property Category As LibraryCategory

    'Properties
    '---------------------------------------------------
    Public ReadOnly Property TotalSize As Long
        Get
            Return ttlSize
        End Get
    End Property

    'Constructors
    '---------------------------------------------------
    Protected Sub New()

    End Sub

    Public Sub New(ByVal intRecordID As Integer, ByVal datasource As CvLibraryDataSource)
        Me.New()
        LoadRecordInfo(intRecordID, datasource)
    End Sub

    'Methods
    '---------------------------------------------------
    Public Function CreateDirectoryIfNotExists(ByVal lpRootPath As String) As String
        Dim ret, parentDir As String
        Dim counter As Integer = 0
        Dim dirToCreate, dirToCreateNoTrim, testDirName As String
        dirToCreate = String.Empty
        parentDir = String.Empty
        ret = String.Empty

        'Determine the parent directory path
        If Category Is Nothing Then
            parentDir = String.Empty
        Else
            ' Creates the category folders first, so this record's folder has an existing parent.
            parentDir = Category.CreateDirectoryIfNotExists(lpRootPath)
        End If

        'Add the current directory name to the return string
        If (cntDirName.Length > 0) Then
            ret = parentDir & cntDirName & Path.DirectorySeparatorChar
        Else
            'Create Directory from title
            testDirName = CvExtractor.FilterIllegalCharacters(Title)
            dirToCreateNoTrim = testDirName
            dirToCreate = dirToCreateNoTrim
            ret = parentDir & dirToCreate

            ' The existence check also avoids names already used by sibling category folders,
            ' because they share the same parent path.
            While (Directory.Exists(lpRootPath & ret))
                dirToCreateNoTrim = testDirName & " (" & counter & ")"
                dirToCreate = dirToCreateNoTrim
                ret = parentDir & dirToCreate
                counter += 1
            End While
            cntDirName = dirToCreateNoTrim
            ret = ret.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            Directory.CreateDirectory(lpRootPath & ret)
        End If

        Return ret
    End Function

    Private Sub LoadRecordInfo(ByVal intRecordID As Integer, ByVal datasource As CvLibraryDataSource)
        Using cntPkg As ClkPackage = New ClkPackage
            cntPkg.ReadLibraryRecord(intRecordID, datasource)
            Me.ID = cntPkg.ID
            Me.Title = cntPkg.Title
            ' ID, Title and size are copied out before the package is disposed at the end of the
            ' Using block.
            Me.ttlSize = GetClkPackageSize(cntPkg)
        End Using
    End Sub

    ' Data Size
    '----------------------------------------------------------------------------------------------
    Private Function GetClkPackageSize(ByVal clkPkg As ClkPackage) As Long
        Dim intTotalSize As Long = 0
        ' A fixed 1 MB (1,048,576 bytes) is reserved for the thumbnail whether or not one exists.
        intTotalSize += 1 * 1024 ^ 2 'Thumbnail 1MB

        If clkPkg.CoverImage IsNot Nothing Then
            intTotalSize += clkPkg.CoverImage.Size
        End If

        ' Chapter and subtitle sizes count only for recordings. Resources are counted for every
        ' package type. For example, a recording with a 200,000-byte cover and two 5,000,000-byte
        ' chapters without subtitles totals 11,248,576.
        If clkPkg.Package_Type = ClkPackage.ObjectType.cvRecording Then
            For Each chapter As ClkPackage.Chapter In clkPkg.Chapters
                intTotalSize += chapter.Size
                If chapter.SubtitleFile IsNot Nothing Then
                    intTotalSize += chapter.SubtitleFile.Size
                End If
            Next
        End If

        For Each res As ClkPackage.Resource In clkPkg.Resources
            intTotalSize += res.Size
        Next

        Return intTotalSize
    End Function

End Class
