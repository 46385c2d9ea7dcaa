Imports System.IO
Imports ElvaRia.Data.Local
Imports ElvaRiaPackageUtil
Imports UsageReport
Imports Xunit

Namespace UsageReportTests

    <CollectionDefinition("042 UsageReport", DisableParallelization:=True)>
    Public Class UsageReportCollection
    End Class

    ''' <summary>
    ''' A request log in a temp folder named as the report's log, and an in-memory library given to the
    ''' report's lists (Jet does not run here): Science (1) > Physics (2) holds the video Atoms (5, chapters
    ''' 50 and 51, Part 1/2), Science holds the audio Songs (6, file 60), the top holds the video Old news
    ''' (7, chapter 70), and the lesson Lesson A (3).
    ''' </summary>
    Public NotInheritable Class UsageScope
        Implements IDisposable

        Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "usage_" & Guid.NewGuid().ToString("N"))
        Public ReadOnly LogFile As String = Path.Combine(Root, "RequestLog.txt")
        Public ReadOnly Data As New ElvaRiaVideo() With {.EnforceConstraints = False}

        Public Sub New(ParamArray logLines As String())
            Directory.CreateDirectory(Root)
            File.WriteAllLines(LogFile, logLines)
            CvLibraryServerInfo.RequestLogFilePath = LogFile
            CvLibraryServerInfo.BinaryDataPath = Root & Path.DirectorySeparatorChar
            CvRequestData.LastWriteTime = 0

            Category(1, 0, "Science")
            Category(2, 1, "Physics")
            Record(5, 2, ClkPackage.ObjectType.Video, "Atoms", "")
            Record(6, 1, ClkPackage.ObjectType.Audio, "Songs", "")
            Record(7, 0, ClkPackage.ObjectType.Video, "Old news", "")
            For Each c In {(50, 5, 1), (51, 5, 2), (70, 7, 1)}
                Dim chapter = Data.CV_VideoChapters.NewCV_VideoChaptersRow()
                chapter.ID = c.Item1 : chapter.VideoID = c.Item2 : chapter.ChapterNumber = c.Item3 : chapter.ChapterTitle = "Part " & c.Item3 : chapter.FileExtension = ".mp4"
                Data.CV_VideoChapters.AddCV_VideoChaptersRow(chapter)
            Next
            Dim audio = Data.CV_AudioChapters.NewCV_AudioChaptersRow()
            audio.ID = 60 : audio.AudioID = 6 : audio.ChapterNumber = 1 : audio.ChapterTitle = "Song 1" : audio.FileExtension = ".mp3"
            Data.CV_AudioChapters.AddCV_AudioChaptersRow(audio)
            Data.CV_Lessons.Rows.Add(3, "Lesson A")
        End Sub

        Public Sub Category(id As Integer, parent As Integer, title As String)
            Dim row = Data.CV_Categories.NewCV_CategoriesRow()
            row.ID = id : row.ParentID = parent : row.CategoryTitle = title
            Data.CV_Categories.AddCV_CategoriesRow(row)
        End Sub

        Public Sub Record(id As Integer, category As Integer, type As ClkPackage.ObjectType, title As String, sourceUrl As String)
            Dim row = Data.CV_Videos.NewCV_VideosRow()
            row.ID = id : row.CategoryID = category : row.ObjectTypeID = CInt(type) : row.VideoTitle = title : row.SourceURL = sourceUrl
            Data.CV_Videos.AddCV_VideosRow(row)
        End Sub

        ''' <summary>Gives the library to the report's lists, as CvLibraryData.Refresh does after its Jet load.</summary>
        Public Sub LoadLibrary()
            Using source As New LibraryDataSource() With {.BinaryDirPath = CvLibraryServerInfo.BinaryDataPath}
                source.LoadLibraryContent(Data)
                CvLibraryData.Refresh(source)
            End Using
        End Sub

        ''' <summary>A log date n days before today, as yyyy-MM-dd.</summary>
        Public Shared Function Day(daysAgo As Integer) As String
            Return Date.Today.AddDays(-daysAgo).ToString("yyyy-MM-dd")
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            CvRequestData.LastWriteTime = 0
            Try
                Directory.Delete(Root, True)
            Catch ex As IOException
            End Try
        End Sub
    End Class

End Namespace
