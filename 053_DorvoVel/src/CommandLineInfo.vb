' Reads the process command line once and turns its flags into the chapter ID, source, subtitle,
' library and CLK paths, seek position and parent handle, which the rest of the application reads
' through read-only properties. GetCommandLineInfo creates the single instance on first call; the
' protected constructor resets the path fields and runs LoadCommandLineInfo, which scans the
' arguments in order. The chapter, CLK, video and handle flags, once matched with a value after
' them, end the scan, so flags written after them are never read. The chapter, CLK and video flags
' first hand off to a helper that fills the shared path fields. Failures are logged and leave
' fields at their empty or zero defaults instead of throwing.
Imports System.IO
Imports ElvaRia.Components.CommonFolder

Friend Class CommandLineInfo

#Region " Constant variables "
    ''' <summary>
    ''' Flags are matched case-insensitively, so -C and -c are the same; each flag except -v reads
    ''' only the argument after it as its value, while -clk and -v read the next two.
    ''' </summary>
    Private Const COMMAND_ARGS_CHAPTER_ID As String = "-c"
    Private Const COMMAND_ARGS_FILE_PATH As String = "-f"
    Private Const COMMAND_ARGS_SUBTITLE_FILE_PATH As String = "-s"
    Private Const COMMAND_ARGS_CLK_FILE_PATH As String = "-clk"
    Private Const COMMAND_ARGS_FILE_SEEK As String = "-n"
    Private Const COMMAND_ARGS_PARENT_HANDLE As String = "-h"
    Private Const COMMAND_ARGS_VIDEO_FILE_PATH As String = "-v"
#End Region

#Region "Variables"
    ''' <summary>
    ''' Cached instance returned by GetCommandLineInfo; it is set once, on the first successful
    ''' construction.
    ''' </summary>
    Private Shared hdlCmdInfo As CommandLineInfo

    ''' <summary>
    ''' Assigning Nothing to an Integer gives 0; the field later holds the chapter from -c or -v.
    ''' </summary>
    Private _chapterId As Integer = Nothing
    Private strSrcFilePath As String
    Private strSrcSubtitleFilePath As String
    Private strSrcLibSubtitleFilePath As String
    Private strLibBiDirPath As String
    Private strLibDbFilePath As String

    Private m_SourceClk As CLK = Nothing
    Private m_ClkChapterChecksum As String = Nothing

    ''' <summary>
    ''' Seek position from -n; it stays 0 when the flag is absent.
    ''' </summary>
    Private m_startSekingPosition As Long = Nothing

    Private m_local247Location As String = String.Empty

    Private m_parentFormHandle As Long

    ''' <summary>
    ''' Starts True and becomes False only when the -v flag is seen.
    ''' </summary>
    Private _binaryDataAvailable As Object = True
#End Region

#Region " Properties "
    Friend ReadOnly Property ChapterID() As Integer
        Get
            Return _chapterId
        End Get
    End Property

    Friend ReadOnly Property SourceFilePath() As String
        Get
            Return strSrcFilePath
        End Get
    End Property

    Friend ReadOnly Property SubtitleFilePath() As String
        Get
            Return strSrcSubtitleFilePath
        End Get
    End Property

    Friend ReadOnly Property LibrarySubtitleFilePath() As String
        Get
            Return strSrcLibSubtitleFilePath
        End Get
    End Property

    Friend ReadOnly Property LibraryBinaryDataPath() As String
        Get
            Return strLibBiDirPath
        End Get
    End Property

    Friend ReadOnly Property LibraryDatabaseFilePath() As String
        Get
            Return strLibDbFilePath
        End Get
    End Property

    Friend ReadOnly Property SourceCLK() As CLK
        Get
            Return m_SourceClk
        End Get
    End Property

    Friend ReadOnly Property CLKChapterChecksum() As String
        Get
            Return m_ClkChapterChecksum
        End Get
    End Property

    Friend ReadOnly Property StartSeekingPosition() As Long
        Get
            Return m_startSekingPosition
        End Get
    End Property

    Friend ReadOnly Property Local247Location() As String
        Get
            Return m_local247Location
        End Get
    End Property

    Friend ReadOnly Property ParentFormHandle() As Long
        Get
            Return m_parentFormHandle
        End Get
    End Property

    ''' <summary>
    ''' Gets from the application whether the binary data is available for the edited chapter
    ''' </summary>
    Friend ReadOnly Property BinaryDataAvailable() As String
        Get
            Return _binaryDataAvailable
        End Get
    End Property
#End Region

#Region " Methods "

    ''' <summary>
    ''' Protected so instances come from GetCommandLineInfo; the fields are reset before parsing
    ''' because LoadCommandLineInfo only overwrites those whose flags appear.
    ''' </summary>
    Protected Sub New()
        _chapterId = 0
        strSrcFilePath = String.Empty
        strSrcSubtitleFilePath = String.Empty
        strSrcLibSubtitleFilePath = String.Empty
        strLibBiDirPath = String.Empty
        strLibDbFilePath = String.Empty
        LoadCommandLineInfo()
    End Sub

    ''' <summary>
    ''' Builds the instance lazily on the first call and returns the same one afterwards; if
    ''' construction throws, the error is logged and Nothing is returned, and the next call tries
    ''' again because the cache is still empty.
    ''' </summary>
    Friend Shared Function GetCommandLineInfo() As CommandLineInfo
        Try
            If hdlCmdInfo Is Nothing Then
                hdlCmdInfo = New CommandLineInfo
            End If

            Return hdlCmdInfo
        Catch ex As System.Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while getting command line info.", "{14393214-D0E6-4be5-B666-A4376D0FC552}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Walks the arguments from index 0, which GetCommandLineArgs fills with the program path. Each
    ''' argument is handled in its own Try, so a bad value such as -n abc is logged and the scan
    ''' goes on; since the index is then not advanced, abc is read next as a flag and matches
    ''' nothing.
    ''' </summary>
    Protected Sub LoadCommandLineInfo()
        Dim strArgs() As String = Nothing
        Try
            strArgs = System.Environment.GetCommandLineArgs
            For intIndex As Integer = 0 To strArgs.Length - 1
                Dim strTempValue As String = Nothing
                Try
                    strTempValue = strArgs(intIndex)
                    If strTempValue.Length > 0 Then
                        ' For -c 42 the ID is parsed into _chapterId and library paths are
                        ' resolved; a non-numeric value is skipped and the scan continues with
                        ' _chapterId at 0, since TryParse writes 0 on failure.
                        If String.Compare(strTempValue, COMMAND_ARGS_CHAPTER_ID, True) = 0 Then
                            If strArgs.Length > intIndex + 1 Then
                                strTempValue = strArgs(intIndex + 1)
                                If Integer.TryParse(strTempValue, _chapterId) Then
                                    SetLibraryRelatedPaths(_chapterId)
                                    ' Ends the scan, so in -c 42 -f x.mp4 the -f flag is never
                                    ' read; -f, -n and -s must come before this flag to take
                                    ' effect.
                                    Exit For
                                Else
                                    ' Changing the For variable makes the next pass skip the
                                    ' rejected value.
                                    intIndex += 1
                                End If
                            End If
                        ElseIf String.Compare(strTempValue, COMMAND_ARGS_FILE_PATH, True) = 0 Then
                            If strArgs.Length > intIndex + 1 Then
                                strTempValue = strArgs(intIndex + 1)
                                ' A relative path is resolved against the current working
                                ' directory at this point.
                                strSrcFilePath = System.IO.Path.GetFullPath(strTempValue)
                                intIndex += 1
                            End If
                        ElseIf String.Compare(strTempValue, COMMAND_ARGS_FILE_SEEK, True) = 0 Then
                            If strArgs.Length > intIndex + 1 Then
                                strTempValue = strArgs(intIndex + 1)
                                m_startSekingPosition = Convert.ToInt64(strTempValue)
                                intIndex += 1
                            End If
                        ElseIf String.Compare(strTempValue, COMMAND_ARGS_SUBTITLE_FILE_PATH, True) = 0 Then
                            If strArgs.Length > intIndex + 1 Then
                                strTempValue = strArgs(intIndex + 1)
                                strSrcSubtitleFilePath = System.IO.Path.GetFullPath(strTempValue)
                                intIndex += 1
                            End If

                        ElseIf String.Compare(strTempValue, COMMAND_ARGS_CLK_FILE_PATH, True) = 0 Then
                            If strArgs.Length > intIndex + 1 Then
                                ' The first value is the CLK file path and the second is the
                                ' chapter checksum to look for in it.
                                SetCLKRelatedPaths(strArgs(intIndex + 1), strArgs(intIndex + 2))
                                Exit For
                            End If

                        ElseIf String.Compare(strTempValue, COMMAND_ARGS_VIDEO_FILE_PATH, True) = 0 Then
                            ' Set before the length check, so a trailing -v with no value still
                            ' marks binary data as unavailable.
                            _binaryDataAvailable = False
                            If strArgs.Length > intIndex + 1 Then
                                ' The value is converted implicitly to Integer here and also
                                ' passed on as text together with the video path that follows it.
                                _chapterId = strArgs(intIndex + 1)
                                SetLibraryVideoRelatedPaths(strArgs(intIndex + 1), strArgs(intIndex + 2))
                                Exit For
                            End If
                        ElseIf String.Compare(strTempValue, COMMAND_ARGS_PARENT_HANDLE, True) = 0 Then
                            If strArgs.Length > intIndex + 1 Then
                                strTempValue = strArgs(intIndex + 1)
                                ' The value is converted implicitly to Long, and the scan then
                                ' ends as it does for -c.
                                m_parentFormHandle = strTempValue
                                Exit For
                            End If
                        End If
                    End If
                Catch ex As System.Threading.ThreadAbortException
                    Throw ex
                Catch ex As Exception
                    CvLog.RecordMessage(ex, Nothing, "{A899990D-48EC-4735-B33B-24692FF43B6D}")
                End Try
            Next
        Catch ex As System.Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while loading command line info.", "{EB5F9BCA-CD35-4535-A395-D90E3E88D82C}")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the library source path from the server data folder, the Files subfolder, the chapter
    ''' ID and the FileExtension column stored for that ID. When the database file is missing or the
    ''' query returns Nothing, only the two library paths are set.
    ''' </summary>
    Private Sub SetLibraryRelatedPaths(ByVal chapterId As String)
        Dim objQueryResult As Object = Nothing
        Dim strSqlQuery As String = Nothing

        Dim CvUtilsApp As ElvaRiaPackageUtil.CvNetEx = Nothing
        Dim CvDatabase As ElvaRiaPackageUtil.Database = Nothing
        Try
            CvUtilsApp = New ElvaRiaPackageUtil.CvNetEx

            strLibBiDirPath = CvUtilsApp.GetLibraryServerDataPath
            strLibDbFilePath = CvUtilsApp.GetLibraryServerDatabasePath
            If File.Exists(strLibDbFilePath) Then
                CvDatabase = New ElvaRiaPackageUtil.Database(strLibDbFilePath)
                ' The ID in the query comes from the _chapterId field, which the only caller also
                ' passes in as chapterId.
                strSqlQuery = String.Format("SELECT FileExtension FROM CV_VideoChapters WHERE ID = {0}", _chapterId)
                objQueryResult = CvDatabase.ExecuteScalar(strSqlQuery)
                If objQueryResult IsNot Nothing Then
                    ' Plain concatenation, so the data path must end with a separator: data path
                    ' D:\Lib\, ID 42 and an extension value of .mp4 give D:\Lib\Files\42.mp4.
                    strSrcFilePath = String.Format("{0}{1}{2}{3}", strLibBiDirPath, "Files\", chapterId, objQueryResult.ToString)
                    If Not File.Exists(strSrcFilePath) Then
                        ' A missing file clears the source path and leaves the subtitle path as it
                        ' was.
                        strSrcFilePath = String.Empty
                    Else
                        ' Only the name is built; whether the .srt file exists is not checked
                        ' here.
                        strSrcLibSubtitleFilePath = String.Format("{0}{1}{2}{3}", strLibBiDirPath, "Subtitles\", chapterId, ".srt")
                    End If
                End If

            End If
        Catch ex As System.Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, Nothing, "{0B03258E-4876-4689-A742-D27BD2E1BCD3}")
        Finally
            ' Both helpers are disposed on every path, including after a logged error.
            If CvDatabase IsNot Nothing Then
                CvDatabase.Dispose()
            End If
            If CvUtilsApp IsNot Nothing Then
                CvUtilsApp.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Loads the CLK file, takes the first chapter whose checksum matches case-insensitively and
    ''' resolves its Path against the folder holding the CLK file. Library paths are cleared first,
    ''' so they are always empty in this mode. The loaded CLK and the checksum are kept even when no
    ''' chapter matches.
    ''' </summary>
    Private Sub SetCLKRelatedPaths(ByVal clkBaseUrl As String, ByVal clkChapterChecksum As String)
        Dim clkChapterPath As String = Nothing

        Try
            strLibBiDirPath = String.Empty
            strLibDbFilePath = String.Empty

            If File.Exists(clkBaseUrl) Then
                m_SourceClk = CLK.LoadXml(clkBaseUrl)
                m_SourceClk.BaseUrl = clkBaseUrl
                m_ClkChapterChecksum = clkChapterChecksum

                If m_SourceClk IsNot Nothing Then
                    For Each chapter As CLKChapter In m_SourceClk.Chapters
                        If String.Compare(chapter.Checksum, clkChapterChecksum, True) = 0 Then
                            clkChapterPath = chapter.Path
                            Exit For
                        End If
                    Next

                    If clkChapterPath IsNot Nothing Then
                        Dim strBaseDirectory As String = System.IO.Path.GetDirectoryName(clkBaseUrl)
                        ' Example: a CLK file at C:\Pack\course.clk with chapter path ch1\a.mp4
                        ' gives C:\Pack\ch1\a.mp4.
                        strSrcFilePath = IO.Path.Combine(strBaseDirectory, clkChapterPath)
                        If Not File.Exists(strSrcFilePath) Then
                            strSrcFilePath = String.Empty
                        Else
                            ' The subtitle sits beside the video with the same name, so
                            ' C:\Pack\ch1\a.mp4 gives C:\Pack\ch1\a.srt.
                            strSrcLibSubtitleFilePath = Path.ChangeExtension(strSrcFilePath, ".srt")
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            CvLog.RecordMessage(ex, Nothing, "{7E57B9B5-B60D-4DE6-93B8-427F8EAB5DD3}")
        End Try

    End Sub

    ''' <summary>
    ''' This method sets the library related paths if the application user working directly with the video library.
    ''' </summary>
    ''' <param name="chapterId">ID of the chapter</param>
    ''' <param name="videoFilePath">Absolute path of the video file</param>
    Private Sub SetLibraryVideoRelatedPaths(ByVal chapterId As String, ByVal videoFilePath As String)
        ' The video path is taken as given, with no database lookup, while the subtitle path still
        ' comes from the library Subtitles folder and the chapter ID.
        Dim CvUtilsApp As ElvaRiaPackageUtil.CvNetEx = Nothing
        Try
            CvUtilsApp = New ElvaRiaPackageUtil.CvNetEx

            strLibBiDirPath = CvUtilsApp.GetLibraryServerDataPath
            strLibDbFilePath = CvUtilsApp.GetLibraryServerDatabasePath

            strSrcFilePath = videoFilePath
            If Not File.Exists(strSrcFilePath) Then
                strSrcFilePath = String.Empty
            Else
                strSrcLibSubtitleFilePath = String.Format("{0}{1}{2}{3}", strLibBiDirPath, "Subtitles\", chapterId, ".srt")
            End If

        Catch ex As System.Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, Nothing, "{D2D33729-7815-4152-8D18-86613EAF2A46}")
        Finally
            If CvUtilsApp IsNot Nothing Then
                CvUtilsApp.Dispose()
            End If
        End Try
    End Sub

#End Region

End Class
