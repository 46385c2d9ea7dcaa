Imports System.IO
Imports System.Threading
Imports ElvaRiaPackageUtil
Imports Microsoft.Win32

Namespace CvIoTests

    ''' <summary>
    ''' A library made for the tests: its DataSet in memory (the Jet database does not run here) and its data folder on
    ''' disk (cover images, chapter files, subtitles, resources), plus an empty destination folder. Categories: Science
    ''' (1) > Physics (2), and Empty (3) without records. Records: 10 and 11 "Lab: Forces?" in Physics (10 with a cover,
    ''' two chapters, the first subtitled, and a resource), 12 licensed by ElvaRia in Science, 13 in an unknown category.
    ''' The library's School Name is set in HKLM ElvaRia Library (CvNetEx's spelling of the key) and cleared again.
    ''' </summary>
    Public NotInheritable Class CvIoLibrary
        Implements IDisposable

        Public Const LibraryKey As String = "SOFTWARE\ElvaRia\ElvaRia Library"
        Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "cvio_" & Guid.NewGuid().ToString("N"))
        Public ReadOnly DataDir As String = Path.Combine(Root, "Library") & Path.DirectorySeparatorChar
        Public ReadOnly Destination As String = Path.Combine(Root, "Out") & Path.DirectorySeparatorChar
        Public ReadOnly Data As New ElvaRiaVideo() With {.EnforceConstraints = False}

        Public Sub New()
            For Each folder In {"CoverImages", "Files", "Subtitles", "Resources"}
                Directory.CreateDirectory(DataDir & folder)
            Next
            SetSchoolName("Test School")
            Category(1, 0, "Science")
            Category(2, 1, "Physics")
            Category(3, 0, "Empty")
            Record(10, 2, "Lab: Forces?").CoverImageFile = "cover10.jpg"
            WriteFile("CoverImages", "cover10.jpg", 1000)
            Chapter(100, 10, 1, True)
            Chapter(101, 10, 2, False)
            WriteFile("Subtitles", "100.srt", 30)
            Dim res = Data.CV_Resources.NewCV_ResourcesRow()
            res.ID = 500 : res.VideoID = 10 : res.ResourceOrder = 1 : res.ResourceTitle = "Worksheet" : res.Filename = ".pdf"
            Data.CV_Resources.AddCV_ResourcesRow(res)
            WriteFile("Resources", "500.pdf", 400)
            Record(11, 2, "Lab: Forces?")
            Record(12, 1, "Licensed").LocationRef = 12 * 9138
            Record(13, 99, "Uncategorised")
            Data.AcceptChanges()
        End Sub

        Public Shared Sub SetSchoolName(name As String)
            Using key = Registry.LocalMachine.CreateSubKey(LibraryKey)
                If name Is Nothing Then key.DeleteValue("School Name", False) Else key.SetValue("School Name", name)
            End Using
        End Sub

        Public Function Source() As CvLibraryDataSource
            Dim ds As New CvLibraryDataSource() With {.BinaryDirPath = DataDir}
            ds.LoadLibraryContent(Data)
            Return ds
        End Function

        Private Sub Category(id As Integer, parent As Integer, title As String)
            Dim row = Data.CV_Categories.NewCV_CategoriesRow()
            row.ID = id : row.ParentID = parent : row.CategoryTitle = title
            Data.CV_Categories.AddCV_CategoriesRow(row)
        End Sub

        Private Function Record(id As Integer, category As Integer, title As String) As ElvaRiaVideo.CV_VideosRow
            Dim row = Data.CV_Videos.NewCV_VideosRow()
            row.ID = id : row.CategoryID = category : row.ObjectTypeID = 1 : row.VideoTitle = title
            Data.CV_Videos.AddCV_VideosRow(row)
            Return row
        End Function

        Private Sub Chapter(id As Integer, video As Integer, number As Integer, subtitled As Boolean)
            Dim row = Data.CV_VideoChapters.NewCV_VideoChaptersRow()
            row.ID = id : row.VideoID = video : row.ChapterNumber = number : row.ChapterTitle = "Part " & number
            row.FileExtension = ".mp4" : row.SubtitleAvailable = If(subtitled, 1, 0)
            Data.CV_VideoChapters.AddCV_VideoChaptersRow(row)
            WriteFile("Files", id & ".mp4", 2000 + number)
        End Sub

        ''' <summary>A file of the given length whose bytes count up from its length.</summary>
        Public Sub WriteFile(folder As String, name As String, length As Integer)
            File.WriteAllBytes(Path.Combine(DataDir & folder, name), Enumerable.Range(length, length).Select(Function(i) CByte(i Mod 256)).ToArray())
        End Sub

        Public Function Bytes(folder As String, name As String) As Byte()
            Return File.ReadAllBytes(Path.Combine(DataDir & folder, name))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            SetSchoolName(Nothing)
            Directory.Delete(Root, True)
        End Sub
    End Class

    ''' <summary>The library data layer that waits at each record until it is let go (a slow library).</summary>
    Public Class WaitingLibrary
        Inherits CvLibraryDataSource

        Public ReadOnly Gate As New ManualResetEvent(False)
        Public ReadOnly Reached As New ManualResetEvent(False)

        Public Overrides Sub LoadRecordInfo(id As Integer, clkPkg As ClkPackage)
            Reached.Set()
            Gate.WaitOne()
            MyBase.LoadRecordInfo(id, clkPkg)
        End Sub
    End Class

End Namespace
