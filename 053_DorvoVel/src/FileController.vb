' Holds the source video path, the subtitle file path and the in-memory subtitle set for one
' editing session, all resolved from CommandLineInfo when the object is built. The constructor
' calls Initialize, which picks the video (decrypting a temporary copy for library or CLK records
' that carry binary data), the subtitle path and a fixed auto-save path. Subtitles are parsed from
' and written back to SRT text by GetSubtitleFileData and SaveSubtitleData, and an MD5 stamp taken
' after each load or explicit save lets SubtitleDataChanged detect edits. Auto-save uses a
' thread-pool registered wait whose timeouts send a save back to the thread that started it,
' guarded by the same lock and disposed flag that Dispose uses. Dispose stops the wait, deletes
' the auto-save file and releases the temp-file controller.
Imports ElvaRia
Imports ElvaRiaPackageUtil
Imports System.Threading
Imports System.IO
Imports ElvaRia.Components.CommonFolder

''' <summary>
''' Implements IDisposable because it owns the auto-save wait handle and the temp-file controller
''' through which any decrypted video copy is created; callers must Dispose it to stop auto-saving
''' and remove the auto-save file.
''' </summary>
Friend Class FileController
    Implements IDisposable

#Region "Global Variables and Constants"

    ''' <summary>
    ''' Written only inside SyncLock cntAutoSaveState, and read there by the auto-save callback, so
    ''' a save that fires after Dispose has run does nothing.
    ''' </summary>
    Private blDisposed As Boolean

    'files and object
    Dim cntSrcVideoFilePath As String
    Dim cntSrcSubtitleFilePath As String
    ''' <summary>
    ''' MD5 stamp of the subtitle set as it was last loaded or explicitly saved; an empty string
    ''' stands for a missing or empty set. SubtitleDataChanged compares a fresh stamp against it.
    ''' </summary>
    Dim cntSrcSubtitleDataStamp As String

    ''' <summary>
    ''' Set once in Initialize to a fixed file name in the current directory; it stays empty if that
    ''' step fails, and the auto-save callback then skips saving.
    ''' </summary>
    Dim cntAutoSavedFilePath As String

    ''' <summary>
    ''' Lock object shared by Dispose and the auto-save callback so disposal and a save never
    ''' overlap; it is also handed to the registered wait as its state argument.
    ''' </summary>
    Dim cntAutoSaveState As Object
    ''' <summary>
    ''' Created unsignaled; the registered wait watches it, and the callback saves only when the
    ''' wait times out, so each interval expiry is what triggers a save.
    ''' </summary>
    Dim cntAutoSaveSignalHandle As AutoResetEvent
    ''' <summary>
    ''' Nothing until StartAutoSaveProcess registers the wait; StopAutoSaveProcess unregisters
    ''' through it to stop further callbacks.
    ''' </summary>
    Dim cntAutoSaveRegWaitHandle As RegisteredWaitHandle
    ''' <summary>
    ''' Captured in StartAutoSaveProcess from the calling thread; when that thread has no context a
    ''' plain SynchronizationContext is used, whose Send runs the delegate directly on the pool
    ''' thread.
    ''' </summary>
    Dim cntAutoSaveContext As SynchronizationContext


    ''' <summary>
    ''' Supplied by the caller through SubtitleData; loading clears and refills this same object
    ''' rather than replacing it, so the caller's reference keeps seeing the loaded rows.
    ''' </summary>
    Dim cntDsSubtitleData As CvSubtitleSet
    'release this component.
    Dim ctrlTempFile As CvTempFileController

#End Region

#Region "Public Properties"

    'file path
    Friend Property SourceVideoPath() As String
        Get
            ' Normalising Nothing to empty here lets callers test Length without a null check,
            ' since LoadVidoeFile writes the field directly and may store Nothing.
            If cntSrcVideoFilePath Is Nothing Then
                cntSrcVideoFilePath = String.Empty
            End If
            Return cntSrcVideoFilePath
        End Get
        Set(ByVal Value As String)
            ' Nothing and whitespace-only values both become empty; anything else goes through
            ' Path.GetFullPath, so a relative name such as clip.avi with current directory C:\work
            ' is stored as C:\work\clip.avi.
            If Value Is Nothing Then
                cntSrcVideoFilePath = String.Empty
            Else
                If Value.Trim.Length = 0 Then
                    cntSrcVideoFilePath = String.Empty
                Else
                    cntSrcVideoFilePath = Path.GetFullPath(Value)
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Filled only in the plain branch of LoadVidoeFile; for library and CLK records it stays 0, as
    ''' does the parent handle below.
    ''' </summary>
    Private cntSrcVideoSeekingPosition As Long = 0
    Public ReadOnly Property SourceVideoStartSeekingPostion() As Long
        Get
            Return cntSrcVideoSeekingPosition
        End Get
    End Property
    Private cntParentFormHandle As Long = 0
    Public ReadOnly Property ParentFormHandle() As Long
        Get
            Return cntParentFormHandle
        End Get
    End Property


    'Subtitle data
    Friend Property SubtitleData() As CvSubtitleSet
        Get
            Return cntDsSubtitleData
        End Get
        Set(ByVal Value As CvSubtitleSet)
            cntDsSubtitleData = Value
        End Set
    End Property

#End Region

#Region "Friend Properties"

    ''' <summary>
    ''' Same normalisation as SourceVideoPath: Nothing or blank becomes empty, other values are made
    ''' absolute against the current directory.
    ''' </summary>
    Friend Property SourceSubtitleFilePath() As String
        Get
            If cntSrcSubtitleFilePath Is Nothing Then
                cntSrcSubtitleFilePath = String.Empty
            End If
            Return cntSrcSubtitleFilePath
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then
                cntSrcSubtitleFilePath = String.Empty
            Else
                If Value.Trim.Length = 0 Then
                    cntSrcSubtitleFilePath = String.Empty
                Else
                    cntSrcSubtitleFilePath = Path.GetFullPath(Value)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Empty when SetAutoSavedFilePath failed during construction.
    ''' </summary>
    Friend ReadOnly Property AutoSavedFilePath() As String
        Get
            Return cntAutoSavedFilePath
        End Get
    End Property

    ''' <summary>
    ''' Re-reads the command line on every access. Only records with a positive ChapterID yield a
    ''' path; CLK-only and plain records give an empty string, which SaveSubtitleData and the export
    ''' and backup methods treat as "not the library file".
    ''' </summary>
    Friend ReadOnly Property RecordSubtitleDataLibraryPath() As String
        Get
            Dim pathResult As String = String.Empty
            Dim cmdInfo As CommandLineInfo = Nothing

            Try
                cmdInfo = CommandLineInfo.GetCommandLineInfo()
                If cmdInfo.ChapterID > 0 Then 'this is for the record from library
                    pathResult = cmdInfo.LibrarySubtitleFilePath
                End If

                Return pathResult
            Catch expThreadAbort As ThreadAbortException
                ' Caught before the general handler so a thread abort is passed on without being
                ' logged as an error; every method in this class follows the same pattern.
                Throw expThreadAbort
            Catch exp As Exception
                CvLog.RecordMessage(exp, "Error occurred while getting record subtitle data path in library.", "{C8132E1D-C226-4f99-9875-EE8136E7BCC5}")
                ' A failure reads as "no library path", so callers skip library-only work instead
                ' of stopping.
                Return String.Empty
            End Try
        End Get
    End Property

#End Region

#Region "Construtors and Destructors"

    ''' <summary>
    ''' Fields get their defaults before Initialize runs, so any step that fails inside Initialize
    ''' leaves its field at these values rather than Nothing.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        blDisposed = False

        cntSrcVideoFilePath = String.Empty
        cntSrcSubtitleFilePath = String.Empty
        cntSrcSubtitleDataStamp = String.Empty
        cntAutoSavedFilePath = String.Empty

        ' The lock object and the unsignaled event must exist before StartAutoSaveProcess or
        ' Dispose can use them.
        cntAutoSaveState = New Object()
        cntAutoSaveSignalHandle = New AutoResetEvent(False)
        cntAutoSaveRegWaitHandle = Nothing

        cntDsSubtitleData = Nothing

        ' Created before Initialize because LoadVidoeFile may ask it for a temporary file to hold
        ' the decrypted video.
        ctrlTempFile = New CvTempFileController

        Initialize()
    End Sub

    ''' <summary>
    ''' The wait is unregistered first so no new callback starts; a callback already running still
    ''' takes the lock and sees blDisposed, so it skips its save once this block has run. The
    ''' auto-save file is deleted only on the first disposal and only when disposing is True, yet
    ''' blDisposed is set in both cases. The event and temp-file controller are released outside the
    ''' lock on every call.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        StopAutoSaveProcess()
        SyncLock cntAutoSaveState
            If Not blDisposed Then
                If disposing Then
                    DeleteAutoSaveFile()
                End If
            End If
            blDisposed = True
        End SyncLock

        'dispose unmanaged resources
        If cntAutoSaveSignalHandle IsNot Nothing Then
            cntAutoSaveSignalHandle.Close()
        End If
        If ctrlTempFile IsNot Nothing Then
            ctrlTempFile.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Public entry point; passes True so the auto-save file is deleted as well, then suppresses
    ''' finalization.
    ''' </summary>
    Public Overloads Sub Dispose() Implements System.IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Order follows the fields each step fills: video path, subtitle path, then auto-save path.
    ''' Each step catches and logs its own errors, so one failing leaves its field at the
    ''' constructor default and the next step still runs.
    ''' </summary>
    Private Sub Initialize()

        Try
            LoadVidoeFile()
            LoadSubtitleFilePath()
            SetAutoSavedFilePath()

        Catch expThreadAbort As ThreadAbortException
            Throw expThreadAbort
        Catch exp As Exception
            CvLog.RecordMessage(exp, "Error occurred while initializing file controller.", "{149215E9-FFF6-4f92-ABAE-066FEEA19D43}")
        End Try

    End Sub

    ''' <summary>
    ''' Three cases: a library or CLK record with binary data gets a temporary copy of the source,
    ''' decrypted and used as the video path; such a record without binary data uses the source path
    ''' as is; any other launch uses the source path plus the start seek position and parent form
    ''' handle. A missing source in the first case throws FileNotFoundException, which is logged,
    ''' leaving the path empty.
    ''' </summary>
    Private Sub LoadVidoeFile()
        Dim lpTempFilePath As String = String.Empty
        Dim ctlFileCopier As CvFileCopier = Nothing
        Dim ctlCvCrypto As CvCrypto = Nothing

        Dim cmdInfo As CommandLineInfo = Nothing

        Try
            cmdInfo = CommandLineInfo.GetCommandLineInfo()
            ' A positive ChapterID or a present SourceCLK marks a library or CLK record;
            ' LoadSubtitleFilePath uses the same test so video and subtitle choices stay
            ' consistent.
            If cmdInfo.ChapterID > 0 Or cmdInfo.SourceCLK IsNot Nothing Then

                If cmdInfo.BinaryDataAvailable Then
                    ctlFileCopier = New CvFileCopier()
                    ctlCvCrypto = New CvCrypto()
                    ' The temp file keeps the source's extension, so a source ending in .wmv
                    ' yields a temp file ending in .wmv.
                    lpTempFilePath = ctrlTempFile.GetTempFile(Path.GetExtension(cmdInfo.SourceFilePath), True)
                    If File.Exists(cmdInfo.SourceFilePath) Then
                        ctlFileCopier.CopyFile(cmdInfo.SourceFilePath, lpTempFilePath, True)
                        ' Decryption is applied to the copy only; the source file is passed to
                        ' nothing but the copier, so it is left as it was.
                        ctlCvCrypto.DecryptFile(lpTempFilePath)
                        cntSrcVideoFilePath = lpTempFilePath
                    Else
                        Throw New FileNotFoundException(cmdInfo.SourceFilePath)
                    End If
                Else
                    cntSrcVideoFilePath = cmdInfo.SourceFilePath
                End If
            Else
                cntSrcVideoFilePath = cmdInfo.SourceFilePath
                cntSrcVideoSeekingPosition = cmdInfo.StartSeekingPosition
                cntParentFormHandle = cmdInfo.ParentFormHandle
            End If

        Catch expThreadAbort As ThreadAbortException
            Throw expThreadAbort
        Catch exp As Exception
            CvLog.RecordMessage(exp, "Error occurred while loading the source video file.", "{6AFDB326-8FB5-47a2-AC9E-C7C7E8CF8D59}")
        Finally
            ' Released in Finally so the crypto and copier objects are disposed on success, on the
            ' thrown FileNotFoundException and on any other failure.
            If ctlCvCrypto IsNot Nothing Then
                ctlCvCrypto.Dispose()
            End If

            If ctlFileCopier IsNot Nothing Then
                ctlFileCopier.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Library and CLK records take their subtitle path from LibrarySubtitleFilePath, other
    ''' launches from SubtitleFilePath. The field is assigned directly, bypassing the property
    ''' setter, so the path is not made absolute here and may be Nothing.
    ''' </summary>
    Private Sub LoadSubtitleFilePath()
        Dim lpResultPath As String = String.Empty
        Dim lpSubstitlteFolder As String = String.Empty
        Dim cmdInfo As CommandLineInfo = Nothing

        Try

            cmdInfo = CommandLineInfo.GetCommandLineInfo()
            If cmdInfo.ChapterID > 0 Or cmdInfo.SourceCLK IsNot Nothing Then
                'for other CV library record
                cntSrcSubtitleFilePath = cmdInfo.LibrarySubtitleFilePath
            Else
                'for non-CV library
                cntSrcSubtitleFilePath = cmdInfo.SubtitleFilePath
            End If


        Catch expThreadAbort As ThreadAbortException
            Throw expThreadAbort
        Catch exp As Exception
            CvLog.RecordMessage(exp, "Error occurred while loading subtitle file path.", "{FF1299A5-DDDF-4593-ADBC-A513747733FC}")
        End Try

    End Sub

#End Region

#Region "Friend Methods"

    ''' <summary>
    ''' Does nothing, and leaves the stamp alone, unless a subtitle path is set, the caller has
    ''' assigned SubtitleData and the file exists. After loading, the stamp is taken from the
    ''' refilled set, so SubtitleDataChanged reports False until the rows are edited.
    ''' </summary>
    Friend Sub LoadCurrentSubtitleData()

        Try
            If Not cntSrcSubtitleFilePath Is Nothing AndAlso cntSrcSubtitleFilePath.Length <> 0 Then
                If Not cntDsSubtitleData Is Nothing Then
                    If System.IO.File.Exists(cntSrcSubtitleFilePath) Then
                        LoadSubtitleData(cntDsSubtitleData, cntSrcSubtitleFilePath)
                        cntSrcSubtitleDataStamp = GetSubtitleDataStamp(cntDsSubtitleData)
                    End If
                End If
            End If

        Catch expThreadAbort As ThreadAbortException
            Throw expThreadAbort
        Catch exp As Exception
            CvLog.RecordMessage(exp, "Error occurred while loading current subtitle data." & vbNewLine & "File: " & cntSrcSubtitleFilePath, "{186A4B99-238C-45ac-A3D0-52755F758DFE}")
        End Try

    End Sub

    ''' <summary>
    ''' Saves back to the source subtitle path; when that path is empty, for instance after
    ''' ClearSubtitleData, the overload below does nothing.
    ''' </summary>
    Friend Sub SaveCurrentSubtitleData()
        Try
            SaveCurrentSubtitleData(cntSrcSubtitleFilePath)
        Catch expThreadAbort As ThreadAbortException
            Throw expThreadAbort
        Catch exp As Exception
            CvLog.RecordMessage(exp, "Error occurred while saving current subtitle data.", "{00F4C2DB-F2DB-46aa-8431-86AFDBC51AE1}")
        End Try
    End Sub

    Friend Sub SaveCurrentSubtitleData(ByVal lpDesFilePath As String)

        Try
            ' A Nothing or empty destination is skipped silently, with no save and no stamp
            ' change.
            If Not lpDesFilePath Is Nothing AndAlso lpDesFilePath.Length <> 0 Then
                SaveSubtitleData(cntDsSubtitleData, lpDesFilePath)
                ' SaveSubtitleData logs its errors and then throws, so this line runs only
                ' after a successful save. The stamp then matches the data in memory.
                cntSrcSubtitleDataStamp = GetSubtitleDataStamp(cntDsSubtitleData)
            End If

        Catch expThreadAbort As ThreadAbortException
            Throw expThreadAbort
        Catch exp As Exception
            CvLog.RecordMessage(exp, "Error occurred while saving current subtitle data." & vbNewLine & "Destination Path: " & lpDesFilePath, "{B5BA99B7-5C43-46f1-B531-4B7AA01396D4}")
        End Try

    End Sub

    ''' <summary>
    ''' Validates the path, parses the file into a separate set and merges it into the current one.
    ''' Any failure, including the NullReferenceException raised for a missing path, is logged here
    ''' and never reaches the caller. The stamp is not updated, so after a merge that changes the
    ''' set SubtitleDataChanged reports True. SubtitleData must already be assigned.
    ''' </summary>
    Friend Sub AppendSubtitleData(ByVal lpNewSubtitleFilePath As String)
        Dim ctlNewSubtitleData As CvSubtitleSet = Nothing

        Try

            'check the current input
            If lpNewSubtitleFilePath Is Nothing Then
                Throw New NullReferenceException("Subtitle data file is not provided.")
            Else
                If lpNewSubtitleFilePath.Length = 0 Then
                    Throw New NullReferenceException("Subtitle data path is not provided.")
                Else
                    If Not System.IO.File.Exists(lpNewSubtitleFilePath) Then
                        Throw New System.IO.FileNotFoundException("Cannot find subtitle data file." & lpNewSubtitleFilePath)
                    End If
                End If

            End If

            'get new subtitle info from file path 
            ctlNewSubtitleData = GetSubtitleFileData(lpNewSubtitleFilePath)

            'merge new data to old dataset
            cntDsSubtitleData.Merge(ctlNewSubtitleData)

        Catch expThreadAbort As ThreadAbortException
            Throw expThreadAbort
        Catch exp As Exception
            CvLog.RecordMessage(exp, "Error occurred while appending new subtitle data.", "{BD4822D5-57B8-4f0a-B7C1-3335179BC66E}")
        End Try

    End Sub

    ''' <summary>
    ''' Empties the rows in place and blanks both the stamp and the source path. Because an empty
    ''' set stamps as an empty string, SubtitleDataChanged reports False right after, and
    ''' SaveCurrentSubtitleData becomes a no-op until a path is set again.
    ''' </summary>
    Friend Sub ClearSubtitleData()

        Try

            If cntDsSubtitleData IsNot Nothing Then
                cntDsSubtitleData.Clear()
            End If
            cntSrcSubtitleDataStamp = String.Empty
            cntSrcSubtitleFilePath = String.Empty

        Catch expThreadAbort As ThreadAbortException
            Throw expThreadAbort
        Catch exp As Exception
            CvLog.RecordMessage(exp, "Error occurred while clearing subtitle data.", "{9BAB75BB-5E03-4f66-9F26-453D3DF20E76}")
        End Try

    End Sub


    ''' <summary>
    ''' Writes the in-memory set to the record's library subtitle file; non-library records give an
    ''' empty path and nothing happens. Going through SaveSubtitleData means an empty set deletes
    ''' the library file and the chapter's subtitle flag is updated. The stamp is left unchanged.
    ''' </summary>
    Friend Sub ExportCurrentSubtitleDataToLibrary()
        Dim lpLibraryPath As String = String.Empty

        Try

            'get the library path
            lpLibraryPath = RecordSubtitleDataLibraryPath

            If lpLibraryPath.Length > 0 Then
                SaveSubtitleData(cntDsSubtitleData, lpLibraryPath)
            End If

        Catch expThreadAbort As ThreadAbortException
            Throw expThreadAbort
        Catch exp As Exception
            CvLog.RecordMessage(exp, "Error occurred while saving current subtitle data to library." & vbNewLine & "Subtitle File Path in Library: " & lpLibraryPath, "{2284245E-021F-41ee-A6CD-38ED240895A5}")
        End Try

    End Sub
    ''' <summary>
    ''' Copies the library subtitle file as it currently is on disk, not the in-memory set, to the
    ''' given location, overwriting an existing file. An empty backup path or a missing library path
    ''' is logged and nothing is copied.
    ''' </summary>
    Friend Sub BackupCurrentRecordLibrarySubtitleData(ByVal lpFileBackupPath As String)
        Dim lpLibraryPath As String = String.Empty
        Dim ctlfileCopier As CvFileCopier = Nothing

        Try

            'get the library path
            lpLibraryPath = RecordSubtitleDataLibraryPath

            If lpFileBackupPath.Length = 0 Then
                CvLog.RecordMessage(Nothing, "File backup path is not provided.", "{CE0E861F-9797-462b-8329-94497FF74E4D}")
            ElseIf lpLibraryPath.Length = 0 Then
                CvLog.RecordMessage(Nothing, "Cannot find record's library subtitle data path.", "{4CEF2DC7-5E3F-439c-9775-B1A976C1D8D0}")
            Else
                ctlfileCopier = New CvFileCopier
                ctlfileCopier.CopyFile(lpLibraryPath, lpFileBackupPath, True)
            End If


        Catch expThreadAbort As ThreadAbortException
            Throw expThreadAbort
        Catch exp As Exception
            CvLog.RecordMessage(exp, "Error occurred while saving current record library subtitle data to another location." & vbNewLine & "New Location: " & lpFileBackupPath & vbNewLine & "Library Subtitle Data Path: " & lpLibraryPath, "{46835C76-9746-4d84-AEA5-C43DD28E5CA6}")
        Finally

            If ctlfileCopier IsNot Nothing Then
                ctlfileCopier.Dispose()
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Recomputes the stamp from the current rows and compares it case-sensitively with the stored
    ''' one. For example, after loading a one-row set stamped S, editing that row's content gives a
    ''' new stamp that differs from S, so the result is True. On any failure it returns True, so the
    ''' data is treated as changed.
    ''' </summary>
    Friend Function SubtitleDataChanged() As Boolean
        Dim blReturn As Boolean = False
        Dim lpCurrentSubtitleDataStamp As String = String.Empty

        Try
            lpCurrentSubtitleDataStamp = GetSubtitleDataStamp(cntDsSubtitleData)

            If String.Compare(cntSrcSubtitleDataStamp, lpCurrentSubtitleDataStamp, False) = 0 Then
                blReturn = False
            Else
                blReturn = True
            End If

            Return blReturn
        Catch expThreadAbort As ThreadAbortException
            Throw expThreadAbort
        Catch exp As Exception
            CvLog.RecordMessage(exp, "Error occurred while the subtitle data is changed or not.", "{16BFEA2C-FC3F-4545-8D6E-0649DF8F2A00}")
            Return True
        End Try

    End Function


#End Region

#Region "Record Related Methods"

    ''' <summary>
    ''' This function will help you to check whether the current record is from the library or not.
    ''' </summary>
    ''' <returns>Boolean</returns>
    Friend Function RecordFromLibrary() As Boolean
        ' Only a positive ChapterID counts; a record opened through SourceCLK alone returns False
        ' here, and IsRecordFromCLK covers that case.
        Dim blReturn As Boolean = False

        'default the status
        blReturn = False
        Try
            If CommandLineInfo.GetCommandLineInfo().ChapterID > 0 Then
                blReturn = True
            End If
            Return blReturn
        Catch expThreadAbort As ThreadAbortException
            Throw expThreadAbort
        Catch exp As Exception
            CvLog.RecordMessage(exp, "Error occurred while checking whether or not the record is from library.", "{59BC5361-02F3-458d-867F-CC5C69ECEB36}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns False when the command line info is missing or reading it fails.
    ''' </summary>
    Friend Function IsRecordFromCLK() As Boolean
        Dim blReturn As Boolean = False
        Dim cmdInfo As CommandLineInfo = Nothing

        Try
            cmdInfo = CommandLineInfo.GetCommandLineInfo()

            If cmdInfo IsNot Nothing AndAlso cmdInfo.SourceCLK IsNot Nothing Then
                blReturn = True
            End If

        Catch expThreadAbort As ThreadAbortException
            Throw expThreadAbort
        Catch exp As Exception
            CvLog.RecordMessage(exp, "Error occurred while checking whether or not the record is from working folder.", "{3C355E33-25E6-4817-B9DC-286D5985F48C}")
        End Try

        Return blReturn
    End Function

    ''' <summary>
    ''' This function is used to get the categoriy title, video title and chapter title of the current working folder record.
    ''' </summary>
    ''' <returns>A list holding the category title, video title and chapter title.</returns>
    Friend Function GetRecordTitle() As List(Of String)
        ' For CLK records the list is the category name parsed from the base URL, the CLK title
        ' and the chapter title found by checksum. For library records it walks chapter to video
        ' to category through the library database, returning an empty list as soon as an ID is
        ' not positive. When neither applies the list is empty, and on failure it holds whatever
        ' was added before the error.
        Dim iCategoryID As Integer = 0
        Dim iVideoID As Integer = 0
        Dim lpSQLStatement As String = String.Empty
        Dim cmdInfo As CommandLineInfo = Nothing
        Dim libVideo As ElvaRiaVideo = Nothing
        Dim libChapter As ElvaRiaVideo.CV_VideoChaptersRow = Nothing
        Dim dbDriver As Database = Nothing
        Dim lstResult As List(Of String) = Nothing

        Try

            lstResult = New List(Of String)
            cmdInfo = CommandLineInfo.GetCommandLineInfo()

            If cmdInfo.SourceCLK IsNot Nothing Then
                lstResult.Add(ParseCategoryName(cmdInfo.SourceCLK.BaseUrl))
                lstResult.Add(cmdInfo.SourceCLK.Title)
                lstResult.Add(GetCLKChapterTitle(cmdInfo.SourceCLK, cmdInfo.CLKChapterChecksum))

                Return lstResult
            End If

            If cmdInfo.ChapterID > 0 Then
                libVideo = New ElvaRiaVideo
                ' Constraints are off so each table can be filled with just the single row it
                ' needs without related rows failing validation.
                libVideo.EnforceConstraints = False
                dbDriver = New Database(cmdInfo.LibraryDatabaseFilePath)

                'get the video id
                lpSQLStatement = "SELECT VideoID From {0} WHERE ID = {1}"
                lpSQLStatement = String.Format(lpSQLStatement, libVideo.CV_VideoChapters.TableName, cmdInfo.ChapterID)
                ' CInt of Nothing is 0 in Visual Basic, so a chapter with no matching row gives 0
                ' and the method returns the empty list just below.
                iVideoID = CInt(dbDriver.ExecuteScalar(lpSQLStatement))
                If iVideoID <= 0 Then
                    Return lstResult
                End If

                'get the category id
                lpSQLStatement = "SELECT CategoryID From {0} WHERE ID = {1}"
                lpSQLStatement = String.Format(lpSQLStatement, libVideo.CV_Videos.TableName, iVideoID)
                iCategoryID = CInt(dbDriver.ExecuteScalar(lpSQLStatement))
                If iCategoryID <= 0 Then
                    Return lstResult
                End If

                'get the category title
                lpSQLStatement = "SELECT * FROM {0} WHERE ID = " & iCategoryID
                lpSQLStatement = String.Format(lpSQLStatement, libVideo.CV_Categories.TableName, iCategoryID)
                ' Category, video and chapter rows are all filled into the same dataset so the
                ' typed parent relations used below can find each chapter's video and that video's
                ' category.
                dbDriver.Fill(libVideo, libVideo.CV_Categories.TableName, lpSQLStatement)


                'get the video title
                lpSQLStatement = "SELECT * FROM {0} WHERE ID = " & iVideoID
                lpSQLStatement = String.Format(lpSQLStatement, libVideo.CV_Videos.TableName, lpSQLStatement)
                dbDriver.Fill(libVideo, libVideo.CV_Videos.TableName, lpSQLStatement)

                'get the chapter title
                lpSQLStatement = "SELECT * FROM {0} WHERE ID = " & cmdInfo.ChapterID
                lpSQLStatement = String.Format(lpSQLStatement, libVideo.CV_VideoChapters.TableName, lpSQLStatement)
                dbDriver.Fill(libVideo, libVideo.CV_VideoChapters.TableName, lpSQLStatement)

                ' Only the first chapter row is used; with no row the list stays empty.
                If libVideo.CV_VideoChapters.Rows.Count > 0 Then
                    libChapter = CType(libVideo.CV_VideoChapters.Rows(0), ElvaRiaVideo.CV_VideoChaptersRow)
                    lstResult.Add(libChapter.CV_VideosRow.CV_CategoriesRow.CategoryTitle)
                    lstResult.Add(libChapter.CV_VideosRow.VideoTitle)
                    lstResult.Add(libChapter.ChapterTitle)
                End If
            End If


            Return lstResult
        Catch expThreadAbort As ThreadAbortException
            Throw expThreadAbort
        Catch exp As Exception
            CvLog.RecordMessage(exp, "Error occurred while getting record title.", "{0D31FFC2-1105-45aa-918D-CDA69C693292}")
            Return lstResult
        Finally
            If dbDriver IsNot Nothing Then
                dbDriver.Dispose()
            End If

            If libVideo IsNot Nothing Then
                libVideo.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Takes the directory of the base URL and keeps its last segment, then maps known folder names
    ''' case-insensitively. For instance a base URL under a folder named DVR gives "dvr" and so
    ''' "Digital Video Recorder". Any other name, or a failure such as a root path with no
    ''' directory, leaves the result "Unknown".
    ''' </summary>
    Private Function ParseCategoryName(ByVal clkBaseUrl As String) As String
        Dim lpResult As String = "Unknown"
        Dim lpFolderName As String = String.Empty
        Dim lpParsing As String = Nothing

        Try

            lpParsing = Path.GetDirectoryName(clkBaseUrl)
            Dim iIndex As Integer = lpParsing.LastIndexOf(Path.DirectorySeparatorChar)
            If iIndex >= 0 Then
                lpFolderName = lpParsing.Substring(iIndex + 1)
            End If

            'parse the working folder type.
            Select Case lpFolderName.ToLower
                Case "247"
                    lpResult = "ElvaRia 24-7"

                Case "dvr"
                    lpResult = "Digital Video Recorder"

                Case "mediastore"
                    lpResult = "Curriculum Library Updates"

                Case "exchange"
                    lpResult = "ElvaRia Exchange"

                Case "workspace"
                    lpResult = "ElvaRia Workspaces"
            End Select

        Catch exp As Exception
            CvLog.RecordMessage(exp, "Error occurred while parsing working folder name.", "{C7AF9D41-FC29-4723-A492-B4E065A0517D}")
        End Try

        Return lpResult
    End Function

    ''' <summary>
    ''' Linear search over the CLK's chapters comparing checksums case-insensitively; the first
    ''' match wins and "Unknown" is returned when nothing matches or the loop fails.
    ''' </summary>
    Private Function GetCLKChapterTitle(ByRef clk As CLK, ByVal clkChapterChecksum As String) As String
        Dim lpResult As String = "Unknown"

        Try
            For Each cntClkChapter As CLKChapter In clk.Chapters
                If String.Compare(cntClkChapter.Checksum, clkChapterChecksum, True) = 0 Then
                    lpResult = cntClkChapter.Title
                    Exit For
                End If
            Next

        Catch exp As Exception
            CvLog.RecordMessage(exp, "Error occurred while parsing chapter title.", "{7257678F-502F-41DF-AF99-AAEEFDA2539E}")
        End Try

        Return lpResult
    End Function

#End Region

#Region "Private Methods for Subtitle File Processing"

    ''' <summary>
    ''' Parses the file into a fresh set, then clears the destination and merges only its
    ''' CvSubtitleItem table, bracketed by BeginInit and EndInit. AcceptChanges marks the loaded
    ''' rows as unchanged. If parsing returns Nothing, the destination is left untouched.
    ''' </summary>
    Private Sub LoadSubtitleData(ByVal lpDsDesSubtile As CvSubtitleSet, ByVal lpSrcFilePath As String)
        Dim cntDataSet As CvSubtitleSet = Nothing

        Try
            cntDataSet = GetSubtitleFileData(lpSrcFilePath)
            If cntDataSet IsNot Nothing Then
                If lpDsDesSubtile Is Nothing Then
                    lpDsDesSubtile = New CvSubtitleSet
                Else
                    lpDsDesSubtile.BeginInit()
                    lpDsDesSubtile.Clear()

                    lpDsDesSubtile.CvSubtitleItem.Merge(cntDataSet.CvSubtitleItem)
                    lpDsDesSubtile.AcceptChanges()
                    lpDsDesSubtile.EndInit()
                End If
            End If

        Catch expThreadAbort As ThreadAbortException
            Throw expThreadAbort
        Catch exp As Exception
            CvLog.RecordMessage(exp, "Error occurred while loading subtitle file data.", "{EA58B463-FF95-488b-9BEF-9A7D648FFAF7}")
        End Try

    End Sub

    ''' <summary>
    ''' Clears row states with AcceptChanges, writes every row as an SRT entry into a temp file,
    ''' then either copies that file over the destination or, for an empty set, deletes the
    ''' destination when it is the library file. Saving to the library path also refreshes the
    ''' chapter's subtitle flag. Errors are logged and rethrown, which is what keeps callers from
    ''' updating the stamp after a failed save.
    ''' </summary>
    Private Sub SaveSubtitleData(ByVal lpDsSrcSubtitle As CvSubtitleSet, ByVal lpDesFilePath As String)
        Dim lpTempFilePath As String = String.Empty
        Dim ctlTempFileStream As FileStream = Nothing
        Dim ctlTempFileWriter As StreamWriter = Nothing
        Dim ctlFileCopier As CvFileCopier = Nothing

        Try
            If lpDsSrcSubtitle Is Nothing Then
                Throw New NullReferenceException("Source data is empty")
            Else
                lpDsSrcSubtitle.AcceptChanges()
            End If

            If lpDesFilePath.Length = 0 Then
                Throw New NullReferenceException("Destination subtitle file path is not provided.")
            End If

            'save to local temp file
            Try
                ' Each save gets a fresh temp file from the controller and FileMode.Create
                ' overwrites it, so nothing from an earlier save is carried over.
                lpTempFilePath = ctrlTempFile.GetTempFile()
                ctlTempFileStream = New FileStream(lpTempFilePath, FileMode.Create)
                ctlTempFileWriter = New StreamWriter(ctlTempFileStream)

                ' Entries are numbered from 1 in row order. A row with StartTimeString
                ' 00:00:01.500 is written with a comma as 00:00:01,500, followed by the arrow, the
                ' end time, the content lines and one blank line.
                For iIndexSubtitle As Integer = 0 To lpDsSrcSubtitle.CvSubtitleItem.Rows.Count - 1
                    Dim drCurSubtitleItem As CvSubtitleSet.CvSubtitleItemRow = Nothing
                    Dim lpSubtitleContentLine() As String = Nothing

                    drCurSubtitleItem = CType(lpDsSrcSubtitle.CvSubtitleItem.Rows(iIndexSubtitle), CvSubtitleSet.CvSubtitleItemRow)

                    'write the index of subtitle data
                    ctlTempFileWriter.WriteLine(iIndexSubtitle + 1)
                    'write the start time and end time of subtitle data
                    ctlTempFileWriter.WriteLine(drCurSubtitleItem.StartTimeString.Replace(".", ",") & " --> " & drCurSubtitleItem.EndTimeString.Replace(".", ","))
                    'write the subtitle content line by line
                    lpSubtitleContentLine = drCurSubtitleItem.Content.Split(vbNewLine)
                    For iIndexContent As Integer = 0 To lpSubtitleContentLine.Length - 1
                        Dim lpLineContent As String = String.Empty

                        ' Trimming removes any line-break character the split leaves behind, and
                        ' blank lines are dropped because GetSubtitleFileData treats a blank line
                        ' as the end of an entry; keeping one would cut the content short on
                        ' reload.
                        lpLineContent = lpSubtitleContentLine(iIndexContent).Trim
                        If lpLineContent.Length > 0 Then
                            ctlTempFileWriter.WriteLine(lpLineContent)
                        End If
                    Next
                    'write a empty line
                    ctlTempFileWriter.WriteLine(String.Empty)

                Next

            Catch expThreadAbort As ThreadAbortException
                Throw expThreadAbort
            Catch exp As Exception
                CvLog.RecordMessage(exp, "Error occurred while saving subtitle info to a tmp file", "{5D34B48D-E2F0-4b39-8306-58D5E8538BB9}")
                ' Rethrown after logging so the outer handler skips the copy and also rethrows to
                ' the caller.
                Throw
            Finally
                ' Closing here flushes the writer so the temp file is complete before it is copied
                ' below; the outer Finally closes them again, which is harmless for closed
                ' streams.
                If ctlTempFileWriter IsNot Nothing Then
                    ctlTempFileWriter.Close()
                End If

                If ctlTempFileStream IsNot Nothing Then
                    ctlTempFileStream.Close()
                End If
            End Try

            If lpDsSrcSubtitle IsNot Nothing Then

                ' With an empty set the temp file is never copied. The destination is deleted only
                ' when it is the library file and exists, so any other destination, such as the
                ' auto-save file, keeps its previous content.
                If lpDsSrcSubtitle.CvSubtitleItem.Rows.Count = 0 Then
                    If String.Compare(RecordSubtitleDataLibraryPath, lpDesFilePath, True) = 0 And File.Exists(lpDesFilePath) Then
                        ' Attributes are reset first because File.Delete refuses a read-only file.
                        File.SetAttributes(lpDesFilePath, System.IO.FileAttributes.Normal)
                        File.Delete(lpDesFilePath)
                    End If
                Else
                    If File.Exists(lpTempFilePath) Then
                        ctlFileCopier = New CvFileCopier
                        ctlFileCopier.CopyFile(lpTempFilePath, lpDesFilePath, True)
                    End If
                End If

            End If

            'update the libray record info if needed
            If String.Compare(RecordSubtitleDataLibraryPath, lpDesFilePath, True) = 0 Then
                UpdateLibraryDataInfo()
            End If


        Catch expThreadAbort As ThreadAbortException
            Throw expThreadAbort
        Catch exp As Exception
            CvLog.RecordMessage(exp, "Error occurred while saving subtitle file.", "{614358E9-AAC0-402e-90C9-26DFBAF8CF1B}")
            Throw
        Finally
            If ctlFileCopier IsNot Nothing Then
                ctlFileCopier.Dispose()
            End If

            If ctlTempFileWriter IsNot Nothing Then
                ctlTempFileWriter.Close()
            End If

            If ctlTempFileStream IsNot Nothing Then
                ctlTempFileStream.Close()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' A line-by-line state machine over trimmed lines. The first non-empty line of an entry (its
    ''' number) only starts a new row; the next is the time line; following non-empty lines join the
    ''' content with vbNewLine, and a blank line after the time line adds the row and resets the
    ''' flags. Returns Nothing only when the path is Nothing, empty or missing; a parse failure
    ''' after that returns whatever rows were read.
    ''' </summary>
    Private Function GetSubtitleFileData(ByVal lpSubtitleFilePath As String) As CvSubtitleSet
        Dim ctlDsSubtileInfo As CvSubtitleSet = Nothing
        Dim ctlFileStream As FileStream = Nothing
        Dim ctlFileReader As StreamReader = Nothing
        Dim blBeginSubtile As Boolean = False
        Dim blReadSubtitleTime As Boolean = False
        Dim blReadSubtitleContent As Boolean = False
        Dim drCurSubtileInfo As CvSubtitleSet.CvSubtitleItemRow = Nothing

        Try
            ctlDsSubtileInfo = New CvSubtitleSet

            'check the input sources 
            If lpSubtitleFilePath Is Nothing Then
                Throw New NullReferenceException("Subtitle file path is empty.")
            Else
                If lpSubtitleFilePath.Length = 0 Then
                    Throw New NullReferenceException("Subtitle file path is not provided.")
                End If

                If Not System.IO.File.Exists(lpSubtitleFilePath) Then
                    Throw New System.IO.FileNotFoundException(lpSubtitleFilePath)
                End If
            End If


            'process the file
            Try
                ctlDsSubtileInfo = New CvSubtitleSet
                ' Constraints are off so rows can be added while parsing without column rules
                ' stopping them.
                ctlDsSubtileInfo.EnforceConstraints = False


                ctlFileStream = New FileStream(lpSubtitleFilePath, FileMode.Open, FileAccess.Read)
                ctlFileReader = New StreamReader(ctlFileStream)
                While (Not ctlFileReader.EndOfStream)
                    Dim lpFileLine As String = String.Empty
                    Dim lpTimeInfo() As String = Nothing
                    Dim ctsTime As TimeSpan = Nothing
                    ' Each line has its own handler, so a malformed line is logged and parsing
                    ' goes on with the next line, flags unchanged.
                    Try
                        lpFileLine = ctlFileReader.ReadLine()
                        If lpFileLine IsNot Nothing Then
                            lpFileLine = lpFileLine.Trim()

                            If lpFileLine.Length = 0 Then
                                If blBeginSubtile And blReadSubtitleTime And Not blReadSubtitleContent Then
                                    blReadSubtitleContent = True
                                    ctlDsSubtileInfo.CvSubtitleItem.AddCvSubtitleItemRow(drCurSubtileInfo)
                                    blBeginSubtile = False
                                    blReadSubtitleTime = False
                                    blReadSubtitleContent = False
                                End If
                            Else
                                If blBeginSubtile = False Then
                                    blBeginSubtile = True
                                    drCurSubtileInfo = ctlDsSubtileInfo.CvSubtitleItem.NewCvSubtitleItemRow
                                Else
                                    If blReadSubtitleTime = False Then
                                        blReadSubtitleTime = True
                                        lpFileLine = lpFileLine.Replace("-->", " ")
                                        lpFileLine = lpFileLine.Replace(",", ".")
                                        lpTimeInfo = lpFileLine.Split(" ")
                                        For iIndex As Integer = 0 To lpTimeInfo.Length - 1
                                            Dim lpTempTime As String = String.Empty
                                            lpTempTime = lpTimeInfo(iIndex).Trim
                                            If lpTempTime.Length <> 0 Then
                                                ' The first non-empty token becomes StartTime while
                                                ' StartTimeString is still empty, the next becomes
                                                ' EndTime; any further tokens are ignored. Both are
                                                ' stored as TimeSpan ticks from CvConverter.
                                                If drCurSubtileInfo.StartTimeString.Length = 0 Then
                                                    ctsTime = CvConverter.ConvertToTimeSpan(lpTempTime)
                                                    drCurSubtileInfo.StartTime = ctsTime.Ticks
                                                Else
                                                    If drCurSubtileInfo.EndTimeString.Length = 0 Then
                                                        ctsTime = CvConverter.ConvertToTimeSpan(lpTempTime)
                                                        drCurSubtileInfo.EndTime = ctsTime.Ticks
                                                    End If
                                                End If
                                            End If
                                        Next
                                    Else
                                        If blReadSubtitleContent = False Then
                                            ' Multi-line content keeps its line breaks, so a Hello
                                            ' line followed by a world line becomes Hello,
                                            ' vbNewLine, world in a single row.
                                            If drCurSubtileInfo.Content.Length > 0 Then
                                                drCurSubtileInfo.Content += vbNewLine & lpFileLine
                                            Else
                                                drCurSubtileInfo.Content = lpFileLine
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If

                    Catch expThreadAbort As ThreadAbortException
                        Throw expThreadAbort
                    Catch exp As Exception
                        CvLog.RecordMessage(exp, "Error occurred while parsing the srt file.", "{316C3FDF-8E13-4eec-BA06-B5544D98A678}")
                    End Try
                End While

                'add the last subtitle when the file does not end with an empty line
                If blBeginSubtile And blReadSubtitleTime And Not blReadSubtitleContent Then
                    ctlDsSubtileInfo.CvSubtitleItem.AddCvSubtitleItemRow(drCurSubtileInfo)
                End If

                ' Marks all parsed rows unchanged before the set is returned to the caller.
                ctlDsSubtileInfo.AcceptChanges()

            Catch expThreadAbort As ThreadAbortException
                Throw expThreadAbort
            Catch exp As Exception
                ' Logged without rethrowing, so the rows parsed before the error are still
                ' returned below.
                CvLog.RecordMessage(exp, "Error occurred while parsing SRT file." & vbNewLine & "File: " & lpSubtitleFilePath, "{F4BACA88-CA96-41ad-934A-C92827195C07}")
            Finally
                If ctlFileReader IsNot Nothing Then
                    ctlFileReader.Close()
                End If

                If ctlFileStream IsNot Nothing Then
                    ctlFileStream.Close()
                End If
            End Try

            Return ctlDsSubtileInfo
        Catch expThreadAbort As ThreadAbortException
            Throw expThreadAbort
        Catch exp As Exception
            CvLog.RecordMessage(exp, "Error occurred while getting subtitle file data." & vbNewLine & "Path: " & lpSubtitleFilePath, "{8EE01DDB-3803-4c4c-822E-87CB6A59C435}")
            Return Nothing
        Finally

            If ctlFileReader IsNot Nothing Then
                ctlFileReader.Close()
            End If

            If ctlFileStream IsNot Nothing Then
                ctlFileStream.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Builds a seed by concatenating, in row order, each row's start ticks, end ticks and content,
    ''' then hashes it with Md5CalcStr. Two rows (10, 20, "a") and (30, 40, "b") give the seed
    ''' 1020a3040b, so reordering rows changes the stamp. A Nothing or empty set stamps as an empty
    ''' string.
    ''' </summary>
    Private Function GetSubtitleDataStamp(ByVal lpDsSubtitle As CvSubtitleSet) As String
        Dim lpResult As String = String.Empty
        Dim lpStampSeed As String = String.Empty
        Dim ctlMd5 As CvCalculator = Nothing

        Try
            If lpDsSubtitle Is Nothing Then
                lpResult = String.Empty
            Else
                If lpDsSubtitle.CvSubtitleItem.Rows.Count = 0 Then
                    lpResult = String.Empty
                Else
                    ctlMd5 = New CvCalculator
                    For Each drSubtitleItem As CvSubtitleSet.CvSubtitleItemRow In lpDsSubtitle.CvSubtitleItem.Rows
                        ' A row whose fields cannot be read, such as a deleted row not yet
                        ' accepted, is logged and left out of the seed rather than stopping the
                        ' stamp.
                        Try
                            lpStampSeed += CStr(drSubtitleItem.StartTime)
                            lpStampSeed += CStr(drSubtitleItem.EndTime)
                            lpStampSeed += drSubtitleItem.Content
                        Catch expThreadAbort As ThreadAbortException
                            Throw expThreadAbort
                        Catch exp As Exception
                            CvLog.RecordMessage(exp, "Error occurred while getting subtitle stamp seed.", "{2B341166-C192-4ec4-940B-78175F5D7718}")
                        End Try
                    Next


                    If lpStampSeed.Length > 0 Then
                        lpResult = ctlMd5.Md5CalcStr(lpStampSeed)
                    End If
                End If
            End If

            Return lpResult

        Catch expThreadAbort As ThreadAbortException
            Throw expThreadAbort
        Catch exp As Exception
            CvLog.RecordMessage(exp, "Error occurred while setting subtitle file stamp.", "{24359099-C26D-4177-9812-B598D98BF42A}")
            ' A failure also gives an empty stamp, which matches the stamp of an empty set.
            Return String.Empty
        Finally
            If ctlMd5 IsNot Nothing Then
                ctlMd5.Dispose()
            End If
        End Try

    End Function
    ''' <summary>
    ''' Loads the current chapter row by ChapterID and sets SubtitleAvailable to 1 when the set has
    ''' rows and 0 when it is empty, then writes the row back. Called from SaveSubtitleData only
    ''' after saving to the library path, so the flag follows what was just written. With no set
    ''' assigned the flag is left as read, though the update still runs.
    ''' </summary>
    Private Sub UpdateLibraryDataInfo()
        Dim lpSQLStatement As String = String.Empty
        Dim cmdInfo As CommandLineInfo = Nothing
        Dim libContent As ElvaRiaVideo = Nothing
        Dim drContent As ElvaRiaVideo.CV_VideoChaptersRow = Nothing
        Dim dbDriver As Database = Nothing

        Try
            cmdInfo = CommandLineInfo.GetCommandLineInfo()
            libContent = New ElvaRiaVideo
            libContent.EnforceConstraints = False
            dbDriver = New Database(cmdInfo.LibraryDatabaseFilePath)

            lpSQLStatement = "SELECT * FROM {0} WHERE ID = {1} "
            lpSQLStatement = String.Format(lpSQLStatement, libContent.CV_VideoChapters.TableName, cmdInfo.ChapterID)
            dbDriver.Fill(libContent, libContent.CV_VideoChapters.TableName, lpSQLStatement)

            If libContent.CV_VideoChapters.Rows.Count > 0 Then
                drContent = CType(libContent.CV_VideoChapters.Rows(0), ElvaRiaVideo.CV_VideoChaptersRow)

                If cntDsSubtitleData IsNot Nothing Then

                    If cntDsSubtitleData.CvSubtitleItem.Rows.Count = 0 Then
                        drContent.SubtitleAvailable = 0
                    Else
                        drContent.SubtitleAvailable = 1
                    End If
                End If

                dbDriver.Update(libContent, libContent.CV_VideoChapters.TableName)
            End If

        Catch expThreadAbort As ThreadAbortException
            Throw expThreadAbort
        Catch exp As Exception
            CvLog.RecordMessage(exp, "Error occurred while updating the library record info." & vbNewLine & "Subtitle File Path: " & cntSrcSubtitleFilePath, "{640112A7-E537-4a52-819F-5E0960670145}")
        Finally
            If dbDriver IsNot Nothing Then
                dbDriver.Dispose()
            End If

            If libContent IsNot Nothing Then
                libContent.Dispose()
            End If

        End Try

    End Sub

#End Region

#Region "Private Auto Save Methods"
    ''' <summary>
    ''' Stopping first means repeated calls never leave two registrations running. The wait is
    ''' registered to repeat, not run once, so a save is attempted after every
    ''' DEFAULT_AUTO_SAVE_INTERVAL until it is stopped. Must be called on the thread that edits the
    ''' subtitle set, since that thread's context is captured here.
    ''' </summary>
    Friend Sub StartAutoSaveProcess()
        Try

            StopAutoSaveProcess()
            ' The form edits the subtitle set on this thread, so each save is sent back to it.
            cntAutoSaveContext = If(SynchronizationContext.Current, New SynchronizationContext())
            cntAutoSaveRegWaitHandle = ThreadPool.RegisterWaitForSingleObject(cntAutoSaveSignalHandle, AddressOf WaitForAutoSaveSignalOrTimeout, cntAutoSaveState, CvConstants.DEFAULT_AUTO_SAVE_INTERVAL, False)

        Catch expThreadAbort As ThreadAbortException
            Throw expThreadAbort
        Catch exp As Exception
            CvLog.RecordMessage(exp, "Error occurred while starting auto save process.", "{217FAEA5-88B4-422c-A9E8-FAE91AE539FE}")
        End Try
    End Sub

    ''' <summary>
    ''' Unregistering with Nothing does not wait for a callback already in progress; Dispose covers
    ''' that case through blDisposed under the lock. The handle field keeps its old value after
    ''' this.
    ''' </summary>
    Friend Sub StopAutoSaveProcess()
        Try
            'Stop auto saving  process
            If cntAutoSaveRegWaitHandle IsNot Nothing Then
                cntAutoSaveRegWaitHandle.Unregister(Nothing)
            End If

        Catch expThreadAbort As ThreadAbortException
            Throw expThreadAbort
        Catch exp As Exception
            CvLog.RecordMessage(exp, "Error occurred while stopping auto save process.", "{5F9116A9-00E9-4c0e-86BE-6BFF203D072F}")
        End Try
    End Sub

    ''' <summary>
    ''' Only called from Dispose; the read-only attribute is cleared first because File.Delete
    ''' refuses read-only files. A missing file is not an error.
    ''' </summary>
    Private Sub DeleteAutoSaveFile()

        Try

            If System.IO.File.Exists(cntAutoSavedFilePath) Then
                System.IO.File.SetAttributes(cntAutoSavedFilePath, System.IO.FileAttributes.Normal)
                System.IO.File.Delete(cntAutoSavedFilePath)
            End If

        Catch expThreadAbort As ThreadAbortException
            Throw expThreadAbort
        Catch exp As Exception
            CvLog.RecordMessage(exp, "Error occurred while deleting auto save file.", "{F2CD423F-D190-446d-8B9B-CDE714E4418B}")
        End Try

    End Sub


    ''' <summary>
    ''' The current directory is read once at construction, with any trailing separator trimmed
    ''' before exactly one is added, so both C:\data and C:\data\ produce C:\data\ followed by the
    ''' fixed file name. A later change of current directory does not move the file.
    ''' </summary>
    Private Sub SetAutoSavedFilePath()
        Try

            cntAutoSavedFilePath = Environment.CurrentDirectory.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar & "~Auto Saved ElvaRia Subtitle Editor Data.srt"

        Catch expThreadAbort As ThreadAbortException
            Throw expThreadAbort
        Catch exp As Exception
            CvLog.RecordMessage(exp, "Error occurred while getting auto saved file path.", "{6415022D-52D9-4d16-AF8A-490320064A97}")
        End Try

    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread, and saves on the thread that started the auto-save (the form's),
    ''' so it never reads cntDsSubtitleData while the form is editing it. It leaves
    ''' cntSrcSubtitleDataStamp alone, so an auto-save never makes SubtitleDataChanged report False.
    ''' SaveSubtitleData calls AcceptChanges on the shared set, which clears the row states.
    ''' </summary>
    Private Sub WaitForAutoSaveSignalOrTimeout(ByVal lpState As Object, ByVal blTimeout As Boolean)
        Try

            ' Only timeouts trigger a save; the call reached by the handle being signaled does
            ' nothing.
            If blTimeout Then
                ' Send blocks this pool thread until the save has run on the captured context, so
                ' two auto-saves never overlap.
                cntAutoSaveContext.Send(Sub(state)
                                            SyncLock cntAutoSaveState
                                                ' Skips the save when the object has been disposed,
                                                ' no subtitle set is assigned or the auto-save path
                                                ' is empty.
                                                If Not blDisposed AndAlso cntDsSubtitleData IsNot Nothing And cntAutoSavedFilePath.Length > 0 Then
                                                    SaveSubtitleData(cntDsSubtitleData, cntAutoSavedFilePath)
                                                End If
                                            End SyncLock
                                        End Sub, Nothing)
            End If

        Catch expThreadAbort As ThreadAbortException
            Throw expThreadAbort
        Catch exp As Exception
            CvLog.RecordMessage(exp, "Error occurred while handling WaitForAutoSaveSignalOrTimeout.", "{3C9D954C-8AB3-4bd1-BADA-6E243C59A3AE}")
        End Try

    End Sub
#End Region

End Class
