' Backs up a library: copies its database into a target directory with up to ten rotated older
' copies, then copies only the media, resource and local cache files that are absent from the
' target or differ in length. BeginBackup takes a machine-wide named mutex and runs
' BackupLibraryData, while DisplayBackupJobDetails builds the same lists against the live database
' without copying. Both reset shared state with InitializeAttributes and reload the configuration.
' The Prepare*BackupList methods then fill the lists, byte total and counters that CheckDiskSpace,
' CopyFiles and the progress displayer use. Errors gather in copyerr and ErrorMessage and reach
' the log and a registry value.
Imports System.Data.OleDb
Imports System.IO
Imports System.Management
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Threading
Imports ElvaRiaPackageUtil.Log
Imports Microsoft.Win32

Public Class CVBackup

  ''' <summary>
  ''' The "Global\" prefix puts the mutex in the machine-wide kernel namespace, so
  ''' IsBackupInOtherProcess and BeginBackup in any session on the machine contend for the same
  ''' object.
  ''' </summary>
  Private Const GLOBAL_MUTEX_ID As String = "Global\{F9A6DAC9-5AB1-447F-92C0-05C6CF54E910}"
  ''' <summary>
  ''' Milliseconds to wait for the global mutex. Both the probe and BeginBackup give up after this
  ''' long, so a second backup attempt stops after five seconds instead of blocking.
  ''' </summary>
  Private Const ACQUIRE_MUTEX_TIMEOUT As Integer = 5000

  ''' <summary>
  ''' Path of the live library database file, read from the library server settings in the
  ''' constructor. CopyDatabase copies it and DisplayBackupJobDetails lists against it directly.
  ''' </summary>
  Private databasePath As String
  ''' <summary>
  ''' Root holding the Files, Audio, Images, LearningObjects, Resources, CoverImages and Subtitles
  ''' folders. Each prepare method checks source files under it and CopyFiles reads from the same
  ''' subfolders.
  ''' </summary>
  Private dataPath As String
  ''' <summary>
  ''' Root whose Cache\Home subfolders are scanned and copied. The constructor always replaces this
  ''' Nothing, falling back to dataPath when the server reports no value.
  ''' </summary>
  Private _localCachePath As String = Nothing

  ''' <summary>
  ''' Running counts of cover images and resource files found in the source. As fields they keep
  ''' growing across the passes of one run that handle them, and InitializeAttributes zeroes them.
  ''' </summary>
  Private totalCoverFiles As Integer
  Private totalResourceFiles As Integer
  ''' <summary>
  ''' Sum of the row counts from GetTotalFiles. UpdateTotals divides by it, and while it is zero
  ''' UpdateTotals reports nothing.
  ''' </summary>
  Private totalFilesInLibrary As Integer
  ''' <summary>
  ''' Bytes needed for every queued file, summed from source FileInfo.Length values by the prepare
  ''' methods and compared with the target drive's free space in CheckDiskSpace.
  ''' </summary>
  Private totaldiskspace As Long

  ''' <summary>
  ''' Each list holds bare file names, not paths, and CopyFiles joins them with the matching source
  ''' and target subfolder. A name is added once per matching database row or directory entry, and
  ''' InitializeAttributes replaces every list with a new empty one.
  ''' </summary>
  Private chapterFilesForBackUp As List(Of String) = New List(Of String)
  Private audioFilesForBackUp As List(Of String) = New List(Of String)
  Private imageFilesForBackUp As List(Of String) = New List(Of String)
  Private loFilesForBackUp As List(Of String) = New List(Of String)
  Private resourceFilesForBackUp As List(Of String) = New List(Of String)
  Private coverImageFilesForBackUp As List(Of String) = New List(Of String)
  Private subtitleFilesForBackUp As List(Of String) = New List(Of String)
  ''' <summary>
  ''' The three cache lists hold names found by scanning folders under _localCachePath rather than
  ''' database rows.
  ''' </summary>
  Private cacheHomeCoverImageFilesForBackup As List(Of String) = New List(Of String)
  Private cacheHomeMediaFilesForBackup As List(Of String) = New List(Of String)
  Private cacheHomeThumbnailFilesForBackup As List(Of String) = New List(Of String)
  ''' <summary>
  ''' Exceptions from the database copy, the file lists and file copies. Emptied by
  ''' InitializeAttributes and after being written to the registry.
  ''' </summary>
  Private copyerr As List(Of Exception) = New List(Of Exception)

  ''' <summary>
  ''' Holds the target directory and last completion time. InitializeAttributes makes a fresh
  ''' instance, so LoadConfiguration has to run after it before TargetDirPath is read.
  ''' </summary>
  Private config As CvBackupConfiguration

  ''' <summary>
  ''' User-facing reason a run stopped, set by CopyDatabase and CheckDiskSpace. InitializeAttributes
  ''' leaves it alone; TryToLogErrorMessage empties it after writing it.
  ''' </summary>
  Public Property ErrorMessage As String

  ''' <summary>
  ''' Receives status text, progress percentages and counters from every prepare and copy step, so
  ''' each step depends on it being set.
  ''' </summary>
  Public Property ProgressDisplayer As IBackupProgressDisplayer

  ''' <summary>
  ''' Probes the global mutex and releases it at once. Returns True when it cannot be taken within
  ''' ACQUIRE_MUTEX_TIMEOUT, and also when anything else throws, because result then stays False. An
  ''' abandoned mutex is taken, so it counts as free.
  ''' </summary>
  Public Shared Function IsBackupInOtherProcess() As Boolean
    ' Becomes True only when this process owns the mutex, which is what decides the release in the
    ' Finally below.
    Dim result As Boolean = False

    Try
      Using hostMutex As Mutex = GetGlobalMutex()
        Try
          ' Acquire global mutex of CVBackup.
          Try
            ' A False return means another holder kept the mutex for the whole timeout. Ownership
            ' was not taken, so nothing is released.
            result = hostMutex.WaitOne(ACQUIRE_MUTEX_TIMEOUT, False)
          Catch ex As AbandonedMutexException
            ' The global mutex is abandoned by the terminated process that we host.
            ' But we still have chance to acquire it.
            LoggerManager(Of CvLogger).RecordMessage(ex, Nothing, "{CBFE79D1-7E97-43EA-8691-0CB640749784}")
            ' WaitOne grants ownership to the caller even when it throws this exception, so result
            ' is set and the Finally releases the mutex.
            result = True
          End Try

        Finally
          If result Then
            ' Release the global mutex if we have successfully acquired it.
            hostMutex.ReleaseMutex()
          End If
        End Try
      End Using
    Catch ex As Exception
      ' The exception is only logged; the caller receives nothing beyond the Boolean.
      LoggerManager(Of CvLogger).RecordMessage(ex, Nothing, "{AE0253F2-35E2-482A-A7B6-309FDFA44173}")
    End Try

    ' Inverts the probe, so True means the mutex could not be taken. Example: another process
    ' holding it for more than 5000 ms gives result False and a return of True.
    Return Not result
  End Function

  ''' <summary>
  ''' Opens or creates the named mutex without taking ownership and grants full control to the World
  ''' SID, so processes under other accounts can open and wait on the same object. Callers own the
  ''' returned Mutex and dispose it through Using.
  ''' </summary>
  Private Shared Function GetGlobalMutex() As Mutex
    Dim globalMutex As New Mutex(False, GLOBAL_MUTEX_ID)
    Dim rule As New MutexAccessRule(New SecurityIdentifier(WellKnownSidType.WorldSid, Nothing), MutexRights.FullControl, AccessControlType.Allow)
    Dim mutexSec As New MutexSecurity
    mutexSec.AddAccessRule(rule)
    ' Access control is applied only on NT-family platforms; elsewhere the mutex keeps its default
    ' security.
    If Environment.OSVersion.Platform = PlatformID.Win32NT Then globalMutex.SetAccessControl(mutexSec)
    Return globalMutex
  End Function

  Public Sub New()
    ' A default displayer is set first, so every ProgressDisplayer call has a target until the
    ' caller assigns its own.
    Me.ProgressDisplayer = New BackupProgressDisplayerTrival()

    ' CvNetEx is disposed as soon as the three paths are read. The paths are not refreshed later,
    ' so a server-side change needs a new instance of this class.
    Using cvNet As New ElvaRiaPackageUtil.CvNetEx
      Me.databasePath = cvNet.GetLibraryServerDatabasePath
      Me.dataPath = cvNet.GetLibraryServerDataPath
      ' Fallback to library server's data path if local cache root path is not set,
      '   presumably on an earlier version than 3.8 which had not introduced
      '   root path of local cache which is shared by multiple CVNet users.
      Me._localCachePath = cvNet.GetLibraryServerLocalCachePath
      If String.IsNullOrEmpty(Me._localCachePath) Then
        Me._localCachePath = Me.dataPath
      End If
    End Using

    ' Only constructed here; DisplayBackupJobDetails and BackupLibraryData both load it before
    ' using TargetDirPath.
    Me.config = New CvBackupConfiguration()
  End Sub

  ''' <summary>
  ''' Returns the instance to an empty state before a listing or backup run. It zeroes the counters
  ''' and byte total, replaces every file list, pushes zeros to the displayer, clears collected
  ''' exceptions and recreates the configuration. Because the new configuration is unloaded, both
  ''' callers call LoadConfiguration next.
  ''' </summary>
  Private Sub InitializeAttributes()
    ' With this at zero, UpdateTotals stays silent until GetTotalFiles sets a real denominator.
    Me.totalFilesInLibrary = 0

    Me.ProgressDisplayer.SetTotalNumberOfAudioChapters(0)
    Me.ProgressDisplayer.SetNumberOfAudioChaptersProcessed(0)
    Me.audioFilesForBackUp = New List(Of String)
    ' Each ToBackup setter receives the Count of a freshly created list, which is zero here.
    Me.ProgressDisplayer.SetNumberOfAudioChaptersToBackup(Me.audioFilesForBackUp.Count)

    Me.totalCoverFiles = 0
    Me.ProgressDisplayer.SetTotalNumberOfCoverImages(Me.totalCoverFiles)
    Me.ProgressDisplayer.SetNumberOfCoverImagesProcessed(0)
    Me.coverImageFilesForBackUp = New List(Of String)
    Me.ProgressDisplayer.SetNumberOfCoverImagesToBackup(Me.coverImageFilesForBackUp.Count)

    Me.ProgressDisplayer.SetTotalNumberOfImageCollectionFiles(0)
    Me.ProgressDisplayer.SetNumberOfImageCollectionFilesProcessed(0)
    Me.imageFilesForBackUp = New List(Of String)
    Me.ProgressDisplayer.SetNumberOfImageCollectionFilesToBackup(Me.imageFilesForBackUp.Count)

    Me.ProgressDisplayer.SetTotalNumberOfLearningObjects(0)
    Me.ProgressDisplayer.SetNumberOfLearningObjectsProcessed(0)
    Me.loFilesForBackUp = New List(Of String)
    Me.ProgressDisplayer.SetNumberOfLearningObjectsToBackup(Me.loFilesForBackUp.Count)

    Me.totalResourceFiles = 0
    Me.ProgressDisplayer.SetTotalNumberOfResourceFiles(Me.totalResourceFiles)
    Me.ProgressDisplayer.SetNumberOfResourceFilesProcessed(0)
    Me.resourceFilesForBackUp = New List(Of String)
    Me.ProgressDisplayer.SetNumberOfResourceFilesToBackup(Me.resourceFilesForBackUp.Count)

    Me.ProgressDisplayer.SetTotalNumberOfSubtitleFiles(0)
    Me.ProgressDisplayer.SetNumberOfSubtitleFilesProcessed(0)
    Me.subtitleFilesForBackUp = New List(Of String)
    Me.ProgressDisplayer.SetNumberOfSubtitleFilesToBackup(Me.subtitleFilesForBackUp.Count)

    Me.ProgressDisplayer.SetTotalNumberOfVideoChapters(0)
    Me.ProgressDisplayer.SetNumberOfVideoChaptersProcessed(0)
    Me.chapterFilesForBackUp = New List(Of String)
    Me.ProgressDisplayer.SetNumberOfVideoChaptersToBackup(Me.chapterFilesForBackUp.Count)

    ' The cache cover image and thumbnail lists have no displayer counters of their own; only the
    ' media list reports its size.
    Me.cacheHomeCoverImageFilesForBackup = New List(Of String)
    Me.ProgressDisplayer.SetTotalNumberOfLocalCacheFiles(0)
    Me.ProgressDisplayer.SetNumberOfLocalCacheFilesProcessed(0)
    Me.cacheHomeMediaFilesForBackup = New List(Of String)
    Me.ProgressDisplayer.SetNumberOfLocalCacheChaptersToBackup(Me.cacheHomeMediaFilesForBackup.Count)
    Me.cacheHomeThumbnailFilesForBackup = New List(Of String)

    Me.totaldiskspace = 0
    ' SetSpaceRequiredInGB is handed the raw byte total on every call, here zero.
    Me.ProgressDisplayer.SetSpaceRequiredInGB(Me.totaldiskspace)

    ' Exceptions from an earlier run are dropped, so TryToLogErrorMessage reports only this run's
    ' failures.
    Me.copyerr.Clear()

    ' A new, unloaded configuration replaces the existing one; both callers run LoadConfiguration
    ' straight after this method.
    Me.config = New CvBackupConfiguration()
  End Sub

  ''' <summary>
  ''' Builds the same file lists as a real backup but against the live database, so the displayer
  ''' can show counts and required space without copying anything or taking the global mutex.
  ''' Listing errors are logged and the run still finishes; errors outside that block raise
  ''' ProcedureAborted instead.
  ''' </summary>
  Public Sub DisplayBackupJobDetails()
    Try
      Me.OnProcedureStarted(EventArgs.Empty)

      Me.ProgressDisplayer.SetProgress(0)
      Me.InitializeAttributes()
      Me.config.LoadConfiguration()

      Me.ProgressDisplayer.SetStatusText("Verifying data ...")
      ' The denominator for UpdateTotals is read from CVDB.mdb in the target directory, not from
      ' the live database, so it reflects the most recently copied database.
      Me.totalFilesInLibrary = Me.GetTotalFiles()

      Me.ProgressDisplayer.SetStatusText("Verifying database ...")

      ' Lists here come from databasePath, the live database; BackupLibraryData builds them from
      ' the freshly copied file instead.
      Dim libraryDb As Database = New Database(Me.databasePath)

      Try
        ' One connection serves the four database-driven passes and is closed before the cache
        ' pass, which reads only directories.
        Using cn As OleDbConnection = libraryDb.GetConnection

          Me.ProgressDisplayer.SetStatusText("Verifying video file backup ...")
          Me.PrepareVideoBackupList(cn)

          Me.ProgressDisplayer.SetStatusText("Verifying audio file backup ...")
          Me.PrepareAudioBackupList(cn)

          Me.ProgressDisplayer.SetStatusText("Verifying image collection file backup ...")
          Me.PrepareImageBackupList(cn)

          Me.ProgressDisplayer.SetStatusText("Verifying learning object backup ...")
          Me.PrepareLOBackupList(cn)

          ' The bar is reset after the database passes because UpdateTotals has been moving it
          ' during listing.
          Me.ProgressDisplayer.SetProgress(0)
        End Using

        Me.ProgressDisplayer.SetStatusText("Verifying local cache backup ...")
        ' Needs no connection; it lists files straight from the local cache folders.
        Me.PrepareCacheBackupList()

      Catch ex As Exception
        ' A failure here cuts listing short but is only logged, so control still reaches
        ' ProcedureFinished below.
        LoggerManager(Of CvLogger).RecordMessage(ex, Nothing, "{59860562-ECAD-4E1B-90A9-CA912AABE4D9}")
      End Try

      Me.ProgressDisplayer.SetStatusText(String.Empty)
      Me.OnProcedureFinished(EventArgs.Empty)

    Catch myEx As Exception
      LoggerManager(Of CvLogger).RecordMessage(myEx, Nothing, "{34942EB6-C82E-43FB-BF68-3C949EF61E40}")
      ' Only exceptions outside the inner block, such as from LoadConfiguration or GetTotalFiles,
      ' turn the run into an abort.
      Me.OnProcedureAborted(EventArgs.Empty)
    End Try
  End Sub

  ''' <summary>
  ''' Runs a full backup under the machine-wide mutex. ProcedureStarted is raised before the mutex
  ''' wait, so a caller that loses the race sees Started followed by Aborted. Exceptions from
  ''' BackupLibraryData are logged and raise ProcedureAborted, and the Finally releases the mutex
  ''' only when this call owns it.
  ''' </summary>
  Public Sub BeginBackup()
    Try
      Me.OnProcedureStarted(EventArgs.Empty)

      Using hostMutex As Mutex = GetGlobalMutex()
        ' Declared inside the Using and before the Try, so the Finally can see whether ownership
        ' was gained.
        Dim result As Boolean = False

        Try
          ' Acquire global mutex of CVBackup.
          Try
            result = hostMutex.WaitOne(ACQUIRE_MUTEX_TIMEOUT, False)
            If Not result Then
              LoggerManager(Of CvLogger).RecordMessage(Nothing, "Backup process is performing by other process.", "{C850724F-76A1-4975-A7D3-68E7E01971A2}")
              Me.OnProcedureAborted(EventArgs.Empty)
              ' Exit Sub still runs the Finally and the Using disposal. Result is False there, so
              ' no release is attempted on a mutex this thread does not own.
              Exit Sub
            End If
          Catch ex As AbandonedMutexException
            ' The global mutex is abandoned by the terminated process that we host.
            ' But we still have chance to acquire it.
            LoggerManager(Of CvLogger).RecordMessage(ex, "Global mutex for backup process is abandoned. Backup continues.", "{CBFE79D1-7E97-43EA-8691-0CB640749784}")
            result = True
          End Try

          ' BackupLibraryData raises ProcedureFinished or ProcedureAborted itself on its normal
          ' paths, so nothing more is raised here when it returns.
          Me.BackupLibraryData()

        Catch myEx As Exception
          LoggerManager(Of CvLogger).RecordMessage(myEx, Nothing, "{C6602567-03EC-474F-9D99-CD098E509DAF}")
          ' An exception partway through leaves the target directory holding whatever was copied
          ' so far; the mutex is still released in the Finally.
          Me.OnProcedureAborted(EventArgs.Empty)

        Finally
          If result Then
            ' Release the global mutex if we have successfully acquired it.
            hostMutex.ReleaseMutex()
          End If
        End Try
      End Using
    Catch myEx As Exception
      ' Reached when the mutex cannot be created, opened or secured, for example when access is
      ' denied; no backup step has run by then.
      LoggerManager(Of CvLogger).RecordMessage(myEx, Nothing, "{A1A54E10-A8B8-4AC5-8305-60E30DB02999}")
      Me.OnProcedureAborted(EventArgs.Empty)
    End Try
  End Sub

  ''' <summary>
  ''' Performs the backup in a fixed order: copy the database, count rows in the copy, create target
  ''' folders, build file lists against the copy, check free space, then copy each category. The
  ''' database copy must come first because GetTotalFiles and the prepare methods open CVDB.mdb in
  ''' the target directory. A failed database copy or too little space raises ProcedureAborted.
  ''' Otherwise the completion time is saved and ProcedureFinished is raised, even when single file
  ''' copies failed.
  ''' </summary>
  Private Sub BackupLibraryData()
    Me.InitializeAttributes()
    Me.ProgressDisplayer.SetProgress(0)
    LoggerManager(Of CvLogger).RecordMessage(Nothing, "Backup process started.", "{B7332204-3D62-407F-BB11-835CE71529DD}")

    Me.config.LoadConfiguration()

    ' Copy Database ...
    Me.ProgressDisplayer.SetStatusText("Copying database ...")

    ' CopyDatabase reports failure through its return value, ErrorMessage and copyerr rather than
    ' by throwing, so this branch is where the run stops with only the database step attempted.
    If Not (Me.CopyDatabase()) Then

      ' Note, due to CopyDatabase() swallow any unexcepted exceptions internally
      ' before anyonne else could enjoy try-catch clause inside the method,
      ' it becomes the last chance for BackupLibraryData to record detail of the database copy error.
      If (False = String.IsNullOrEmpty(Me.ErrorMessage)) Then
        LoggerManager(Of CvLogger).RecordMessage(Nothing, Me.ErrorMessage, "{3416D672-BF90-48C2-9E5C-0EF35E71B09C}")
      End If
      Me.ProgressDisplayer.SetProgress(0)
      Me.ProgressDisplayer.SetStatusText(String.Empty)
      ' The event carries ErrorMessage for subscribers. It is raised before TryToLogErrorMessage,
      ' which empties ErrorMessage after writing it to the registry.
      Me.OnProcedureAborted(New CvBackupEventArgs(Me.ErrorMessage))
      Me.TryToLogErrorMessage()
      Exit Sub
    End If

    ' Counted only after the copy succeeds, so the totals come from the CVDB.mdb that was just
    ' written.
    Me.totalFilesInLibrary = GetTotalFiles()

    'prepare cachehome directories
    Me.PrepareDirectories()

    'prepare backup list...
    LoggerManager(Of CvLogger).RecordMessage(Nothing, "Preparing backup file list ...", "{E02A6CDD-17E4-406D-B078-5A620386DF5F}")
    Me.ProgressDisplayer.SetStatusText("Preparing backup file list ...")

    ' The prepare methods read through a connection to the copy just written rather than the live
    ' database.
    Dim backupDb As Database = New Database(Me.config.TargetDirPath & "\" & "CVDB.mdb")

    Using cn As OleDbConnection = backupDb.GetConnection

      Me.ProgressDisplayer.SetStatusText("Preparing video backup file list ...")
      Me.PrepareVideoBackupList(cn)

      Me.ProgressDisplayer.SetStatusText("Preparing audio backup file list ...")
      Me.PrepareAudioBackupList(cn)

      Me.ProgressDisplayer.SetStatusText("Preparing image collection backup file list ...")
      Me.PrepareImageBackupList(cn)

      Me.ProgressDisplayer.SetStatusText("Preparing learning object backup file list ...")
      Me.PrepareLOBackupList(cn)

      Me.ProgressDisplayer.SetStatusText("Preparing local cache backup file list ...")
      ' Called inside the Using only for ordering; the cache pass does not use the connection.
      Me.PrepareCacheBackupList()
    End Using

    ' Marks listing as done before the space check and the copy phase, which restarts the bar from
    ' zero.
    Me.ProgressDisplayer.SetProgress(100)

    'check space here
    If (Me.CheckDiskSpace()) = False Then
      ' CheckDiskSpace has set ErrorMessage whenever it returns False, so this log entry holds the
      ' free and required megabytes.
      LoggerManager(Of CvLogger).RecordMessage(Nothing, Me.ErrorMessage, "{E16F6116-580D-4493-844F-346425F31B7F}")
      Me.ProgressDisplayer.SetProgress(0)
      Me.ProgressDisplayer.SetStatusText(String.Empty)
      ' Unlike the database failure path, this abort carries EventArgs.Empty; the reason reaches
      ' the registry through TryToLogErrorMessage.
      Me.OnProcedureAborted(System.EventArgs.Empty)
      Me.TryToLogErrorMessage()
      Exit Sub
    End If

    ' Passed ByRef through every CopyFiles call, so the percentage keeps climbing across
    ' categories instead of restarting per folder.
    Dim accumulatedProgress As Integer = 0
    ' Denominator for the copy-phase percentage: the sum of all ten list sizes. Example: 40
    ' chapters, 10 cover images and 50 cache media files give 100, so each file moves the bar one
    ' point.
    Dim totalFilesForBackup As Integer = 0

    'calculate task est...
    totalFilesForBackup = totalFilesForBackup + Me.chapterFilesForBackUp.Count
    totalFilesForBackup = totalFilesForBackup + Me.audioFilesForBackUp.Count
    totalFilesForBackup = totalFilesForBackup + Me.imageFilesForBackUp.Count
    totalFilesForBackup = totalFilesForBackup + Me.loFilesForBackUp.Count
    totalFilesForBackup = totalFilesForBackup + Me.resourceFilesForBackUp.Count
    totalFilesForBackup = totalFilesForBackup + Me.coverImageFilesForBackUp.Count
    totalFilesForBackup = totalFilesForBackup + Me.subtitleFilesForBackUp.Count
    totalFilesForBackup = totalFilesForBackup + cacheHomeCoverImageFilesForBackup.Count
    totalFilesForBackup = totalFilesForBackup + cacheHomeMediaFilesForBackup.Count
    totalFilesForBackup = totalFilesForBackup + cacheHomeThumbnailFilesForBackup.Count

    Me.ProgressDisplayer.SetStatusText("Copying data ...")
    Me.ProgressDisplayer.SetProgress(0)

    LoggerManager(Of CvLogger).RecordMessage(Nothing, "Copying video files...", "{27644CC2-164E-4F3F-A544-525594783EC3}")
    Me.ProgressDisplayer.SetStatusText("Copying video files...")
    ' Each category copies from a subfolder of the source root into the same-named folder under
    ' the target, and passes the displayer setter that counts processed files of that kind.
    CopyFiles(dataPath, chapterFilesForBackUp, totalFilesForBackup, "Files\", accumulatedProgress, AddressOf Me.ProgressDisplayer.SetNumberOfVideoChaptersProcessed)
    LoggerManager(Of CvLogger).RecordMessage(Nothing, "Copying audio files...", "{EBB3D585-8CCE-471A-926B-688ADFA249CD}")
    Me.ProgressDisplayer.SetStatusText("Copying audio files...")
    CopyFiles(dataPath, audioFilesForBackUp, totalFilesForBackup, "Audio\", accumulatedProgress, AddressOf Me.ProgressDisplayer.SetNumberOfAudioChaptersProcessed)
    LoggerManager(Of CvLogger).RecordMessage(Nothing, "Copying image collections...", "{AD3D125D-3A7F-4256-B3CF-371A2DD2730E}")
    Me.ProgressDisplayer.SetStatusText("Copying image collections...")
    CopyFiles(dataPath, imageFilesForBackUp, totalFilesForBackup, "Images\", accumulatedProgress, AddressOf Me.ProgressDisplayer.SetNumberOfImageCollectionFilesProcessed)
    LoggerManager(Of CvLogger).RecordMessage(Nothing, "Copying learning objects...", "{82912C97-6BB9-4778-B7F2-712DAC1FC227}")
    Me.ProgressDisplayer.SetStatusText("Copying learning objects...")
    CopyFiles(dataPath, loFilesForBackUp, totalFilesForBackup, "LearningObjects\", accumulatedProgress, AddressOf Me.ProgressDisplayer.SetNumberOfLearningObjectsProcessed)
    LoggerManager(Of CvLogger).RecordMessage(Nothing, "Copying resource files...", "{0D41FB51-B06A-4B61-9813-5D60DC1826F7}")
    Me.ProgressDisplayer.SetStatusText("Copying resource files...")
    CopyFiles(dataPath, resourceFilesForBackUp, totalFilesForBackup, "Resources\", accumulatedProgress, AddressOf Me.ProgressDisplayer.SetNumberOfResourceFilesProcessed)
    LoggerManager(Of CvLogger).RecordMessage(Nothing, "Copying cover images...", "{42D9AB87-40DB-4C08-B71F-EF07EA3E03A4}")
    Me.ProgressDisplayer.SetStatusText("Copying cover images...")
    CopyFiles(dataPath, coverImageFilesForBackUp, totalFilesForBackup, "CoverImages\", accumulatedProgress, AddressOf Me.ProgressDisplayer.SetNumberOfCoverImagesProcessed)
    LoggerManager(Of CvLogger).RecordMessage(Nothing, "Copying subtitle files...", "{3012BA85-6014-458D-BA5F-1CE0EC19730D}")
    Me.ProgressDisplayer.SetStatusText("Copying subtitle files...")
    CopyFiles(dataPath, subtitleFilesForBackUp, totalFilesForBackup, "Subtitles\", accumulatedProgress, AddressOf Me.ProgressDisplayer.SetNumberOfSubtitleFilesProcessed)
    LoggerManager(Of CvLogger).RecordMessage(Nothing, "Copying local cache files...", "{5E7D2227-E010-4F1F-AFEE-7A5F88718206}")
    Me.ProgressDisplayer.SetStatusText("Copying local cache files...")
    ' The cache folders copy from _localCachePath rather than dataPath. The cover image and
    ' thumbnail lists pass Nothing, so only the media list updates a processed counter.
    CopyFiles(_localCachePath, cacheHomeCoverImageFilesForBackup, totalFilesForBackup, "Cache\Home\CoverImages\", accumulatedProgress, Nothing)
    CopyFiles(_localCachePath, cacheHomeMediaFilesForBackup, totalFilesForBackup, "Cache\Home\Media\", accumulatedProgress, AddressOf Me.ProgressDisplayer.SetNumberOfLocalCacheFilesProcessed)
    CopyFiles(_localCachePath, cacheHomeThumbnailFilesForBackup, totalFilesForBackup, "Cache\Home\Thumbnails\", accumulatedProgress, Nothing)

    ' Per-file errors collected during copying reach the registry here, before completion is
    ' recorded.
    Me.TryToLogErrorMessage()

    ' The completion time is stored however many files failed to copy; those failures show only in
    ' the registry value and the log.
    Me.config.LastCompleteTime = System.DateTime.Now
    Me.config.SaveConfiguration()

    Me.ProgressDisplayer.SetProgress(100)
    Me.ProgressDisplayer.SetStatusText("Backup is now complete")

    LoggerManager(Of CvLogger).RecordMessage(Nothing, "Backup Complete", "{61BDCC56-B004-47A6-B9D2-E15839941900}")

    Me.OnProcedureFinished(EventArgs.Empty)

  End Sub

  ''' <summary>
  ''' Writes one summary to the BackupFailed value under HKEY_LOCAL_MACHINE when ErrorMessage is set
  ''' or exceptions were collected, then empties both, so a second call in the same run writes
  ''' nothing. A failure to open or write the key is logged and not rethrown.
  ''' </summary>
  Private Sub TryToLogErrorMessage()
    Try
      If (False = String.IsNullOrEmpty(Me.ErrorMessage) OrElse _
          copyerr.Count > 0) Then
        Dim message As String = String.Empty
        ' {1} appears twice to put a blank line between the heading with today's date and
        ' ErrorMessage. Example: ErrorMessage "Disk full" yields the heading, an empty line, then
        ' "Disk full".
        message = String.Format("Scheduled backup ({0}) encountered error :{1}{1}{2}", _
                                DateTime.Today.ToString(), vbCrLf, Me.ErrorMessage)
        If (copyerr.Count > 0) Then
          ' The log file path is added only when exceptions were collected, pointing the reader to
          ' the log for their details.
          message = message & String.Format("{0}{0}Details in log file {1}", vbCrLf, LoggerManager(Of CvLogger).Logger.LogFilePath)
        End If
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\\ElvaRia\\ElvaRia Library")
          key.SetValue("BackupFailed", message)
        End Using

        ' After writing error to Registry,
        ' we need to erase them from internal buffers to prevent multiple time execution.
        Me.ErrorMessage = String.Empty
        Me.copyerr.Clear()
      End If

    Catch threadEx As System.Threading.ThreadAbortException
      ' The runtime rethrows a ThreadAbortException at the end of this block, so writing it to the
      ' console is all the handling it gets here.
      System.Console.WriteLine(threadEx.ToString())

    Catch ex As Exception
      LoggerManager(Of CvLogger).RecordMessage(ex, Nothing, "{29ADB75D-0571-4F99-A468-742353C5F700}")
    End Try
  End Sub

  Private Function CheckDiskSpace() As Boolean
    Try
      ' Queries WMI Win32_LogicalDisk with a device id taken from the first two characters of the
      ' target path, for example "D:" from "D:\Backup". FreeSpace is in bytes, like
      ' totaldiskspace.
      Dim disk As ManagementObject = New ManagementObject("win32_logicaldisk.deviceid=""" & config.TargetDirPath.Substring(0, 2) & """")
      disk.Get()
      Dim FreeSpace As Long = CLng(disk("FreeSpace").ToString())
      If totaldiskspace > FreeSpace Then
        ' Dividing with \ by 1024 twice gives whole megabytes. Example: 5,368,709,120 bytes free
        ' shows as 5120 MB.
        ErrorMessage = String.Format("There is not enough space to back up ElvaRia data (free space: {0} MB; required space: {1} MB).{2}{2}Please ensure that you have enough space available on the selected disk or choose another location for your backup.", FreeSpace \ 1024 \ 1024, totaldiskspace \ 1024 \ 1024, vbCrLf)
        Return False
      End If

    Catch threadEx As System.Threading.ThreadAbortException
      System.Console.WriteLine(threadEx.ToString())

    Catch ex As Exception
      LoggerManager(Of CvLogger).RecordMessage(ex, Nothing, "{D3119492-E03B-4B64-9C15-6F3FF3FDE5FC}")
    End Try
    ' Reached when space suffices and also when the WMI query throws, since both handlers fall
    ' through to here; the copy then proceeds.
    Return True
  End Function

  ''' <summary>
  ''' Copies the live database to CVDB.mdb in the target directory, first rotating any existing
  ''' CVDB.mdb into one of ten numbered slots, CVDB0.mdb to CVDB9.mdb. Returns False with
  ''' ErrorMessage and copyerr filled when the source or target is missing or any step throws; it
  ''' never rethrows.
  ''' </summary>
  Private Function CopyDatabase() As Boolean
    Try
      If (File.Exists(Me.databasePath)) Then

        If (False = Directory.Exists(Me.config.TargetDirPath)) Then
          Me.copyerr.Add(New DirectoryNotFoundException(String.Format("The backup path ""{0}"" could not be found.", config.TargetDirPath)))
          Me.ErrorMessage = String.Format("The backup path ""{0}"" could not be found. Please ensure that the path is correct and try again. If it is a mapped drive path, please use the full UNC path instead.", config.TargetDirPath)
          Return False
        End If
        ' The first free slot takes the previous CVDB.mdb by a move. While scanning occupied slots
        ' the loop also tracks the one with the oldest last write time, which is used only when
        ' all ten are taken.
        If (File.Exists(Me.config.TargetDirPath & "\" & "CVDB.mdb")) Then

          Dim cCurrentVal As Integer = 0
          Dim cDateToCheck As System.DateTime
          Dim cValueToCheck As Integer
          While cCurrentVal < 10
            If (False = File.Exists(Me.config.TargetDirPath & "\" & "CVDB" & CStr(cCurrentVal) & ".mdb")) Then
              File.Move(Me.config.TargetDirPath & "\" & "CVDB.mdb", Me.config.TargetDirPath & "\" & "CVDB" & CStr(cCurrentVal) & ".mdb")
              File.Copy(Me.databasePath, Me.config.TargetDirPath & "\" & "CVDB.mdb", True)
              ' The new copy is stamped with the current time, so age-based rotation follows
              ' backup order rather than the live file's own timestamp.
              File.SetLastWriteTime(Me.config.TargetDirPath & "\" & "CVDB.mdb", DateTime.Now)
              Exit While
            Else
              Dim databaseBackupFileInfo As New FileInfo(Me.config.TargetDirPath & "\" & "CVDB" & CStr(cCurrentVal) & ".mdb")
              ' DateTime is a value type, so comparing with Nothing tests for DateTime.MinValue.
              ' The first slot examined seeds the date, and cValueToCheck keeps its default 0
              ' until a later slot is older.
              If (cDateToCheck = Nothing) Then
                cDateToCheck = databaseBackupFileInfo.LastWriteTime
              ElseIf (cDateToCheck > databaseBackupFileInfo.LastWriteTime) Then
                cDateToCheck = databaseBackupFileInfo.LastWriteTime
                cValueToCheck = cCurrentVal
              End If
            End If
            cCurrentVal = cCurrentVal + 1
          End While

          ' All ten slots were occupied. Example: if CVDB3.mdb has the oldest write time, the
          ' current CVDB.mdb is copied over CVDB3.mdb and the live database then overwrites
          ' CVDB.mdb.
          If (cCurrentVal = 10) Then
            ' Normal attributes clear read-only flags that would otherwise make the overwriting
            ' copies fail.
            File.SetAttributes(Me.config.TargetDirPath & "\" & "CVDB" & CStr(cValueToCheck) & ".mdb", FileAttributes.Normal)
            File.SetAttributes(Me.config.TargetDirPath & "\" & "CVDB.mdb", FileAttributes.Normal)
            File.Copy(Me.config.TargetDirPath & "\" & "CVDB.mdb", Me.config.TargetDirPath & "\" & "CVDB" & CStr(cValueToCheck) & ".mdb", True)
            File.Copy(Me.databasePath, Me.config.TargetDirPath & "\" & "CVDB.mdb", True)
            File.SetLastWriteTime(Me.config.TargetDirPath & "\" & "CVDB.mdb", DateTime.Now)
          End If
        Else
          ' No earlier CVDB.mdb exists, so the live database is copied directly without rotation.
          File.Copy(Me.databasePath, Me.config.TargetDirPath & "\" & "CVDB.mdb", True)
          File.SetLastWriteTime(Me.config.TargetDirPath & "\" & "CVDB.mdb", DateTime.Now)
        End If
      Else
        ' The source database is missing; both a message for the user and a FileNotFoundException
        ' are recorded.
        Me.ErrorMessage = "ElvaRia database could not be found at the following location:" & vbCrLf & vbCrLf & Me.databasePath
        Me.copyerr.Add(New FileNotFoundException(String.Format("Cannot find database file {0}", Me.databasePath)))
        Return False
      End If

      Return True
    Catch ex As Exception
      ' Any IO or access failure during rotation or copy ends here, with the exception text folded
      ' into ErrorMessage.
      Me.ErrorMessage = String.Format("Cannot backup database {0}. Details: {1}", Me.databasePath, ex.Message)
      Me.copyerr.Add(ex)
      LoggerManager(Of CvLogger).RecordMessage(ex, Nothing, "{03B7023F-E63C-412C-BE43-5D341F1BAFAE}")
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Creates each category folder and the Cache\Home tree under the target when absent, so
  ''' CopyFiles can write into them. Throws DirectoryNotFoundException when the target directory
  ''' itself is missing; from BackupLibraryData that reaches BeginBackup, which raises
  ''' ProcedureAborted.
  ''' </summary>
  Private Sub PrepareDirectories()
    If Directory.Exists(Me.config.TargetDirPath) Then

      If (False = Directory.Exists(Me.config.TargetDirPath & "\" & "Files\")) Then Directory.CreateDirectory(Me.config.TargetDirPath & "\" & "Files\")
      If (False = Directory.Exists(Me.config.TargetDirPath & "\" & "Audio\")) Then Directory.CreateDirectory(Me.config.TargetDirPath & "\" & "Audio\")
      If (False = Directory.Exists(Me.config.TargetDirPath & "\" & "Images\")) Then Directory.CreateDirectory(Me.config.TargetDirPath & "\" & "Images\")
      If (False = Directory.Exists(Me.config.TargetDirPath & "\" & "LearningObjects\")) Then Directory.CreateDirectory(Me.config.TargetDirPath & "\" & "LearningObjects\")
      If (False = Directory.Exists(Me.config.TargetDirPath & "\" & "Resources\")) Then Directory.CreateDirectory(Me.config.TargetDirPath & "\" & "Resources\")
      If (False = Directory.Exists(Me.config.TargetDirPath & "\" & "CoverImages\")) Then Directory.CreateDirectory(Me.config.TargetDirPath & "\" & "CoverImages\")
      If (False = Directory.Exists(Me.config.TargetDirPath & "\" & "Subtitles\")) Then Directory.CreateDirectory(Me.config.TargetDirPath & "\" & "Subtitles\")

      If (False = Directory.Exists(config.TargetDirPath & "\" & "Cache\")) Then
        Directory.CreateDirectory(config.TargetDirPath & "\" & "Cache\")
      End If
      If (False = Directory.Exists(config.TargetDirPath & "\" & "Cache\Home\")) Then
        Directory.CreateDirectory(config.TargetDirPath & "\" & "Cache\Home\")
      End If
      If (False = Directory.Exists(config.TargetDirPath & "\" & "Cache\Home\CoverImages\")) Then Directory.CreateDirectory(config.TargetDirPath & "\" & "Cache\Home\CoverImages\")
      If (False = Directory.Exists(config.TargetDirPath & "\" & "Cache\Home\Media\")) Then Directory.CreateDirectory(config.TargetDirPath & "\" & "Cache\Home\Media\")
      If (False = Directory.Exists(config.TargetDirPath & "\" & "Cache\Home\Thumbnails\")) Then Directory.CreateDirectory(config.TargetDirPath & "\" & "Cache\Home\Thumbnails\")
    Else
      Throw New DirectoryNotFoundException(String.Format("Cannot find target directory {0}", Me.config.TargetDirPath))
    End If
  End Sub

  ''' <summary>
  ''' Sums seven COUNT queries against CVDB.mdb in the target directory, giving the file total that
  ''' UpdateTotals measures progress against. Covers count only rows with a non-empty
  ''' CoverImageFile, and subtitles only chapters with SubtitleAvailable = 1. Example: 120 video
  ''' chapters, 30 audio chapters, 200 images, 10 learning object files, 15 resources, 40 covers and
  ''' 20 subtitles give 435.
  ''' </summary>
  Private Function GetTotalFiles() As Integer
    Me.ProgressDisplayer.SetStatusText("Calculating total number of library files ...")

    Dim total As Integer = 0

    Dim currentDB As Database = New Database(Me.config.TargetDirPath & "\" & "CVDB.mdb")

    ' VB array bounds are upper indexes, so cvSql(6) holds seven queries, indexes 0 to 6.
    Dim cvSql(6) As String
    cvSql(0) = "SELECT COUNT(ID) FROM CV_VideoChapters;"
    cvSql(1) = "SELECT COUNT(ID) FROM CV_AudioChapters;"
    cvSql(2) = "SELECT COUNT(ID) FROM CV_ImageFiles;"
    cvSql(3) = "SELECT COUNT(ID) FROM CV_LearningObjectFiles;"
    cvSql(4) = "SELECT COUNT(ID) FROM CV_Resources;"
    cvSql(5) = "SELECT COUNT(ID) FROM CV_Videos WHERE CoverImageFile <> '' AND CoverImageFile IS NOT NULL;"
    cvSql(6) = "SELECT COUNT(ID) FROM CV_VideoChapters WHERE SubtitleAvailable = 1;"

    For i As Integer = 0 To cvSql.Length - 1
      Dim cvRaw As Integer = 0
      ' The scalar is converted to Integer on assignment; a failing query propagates to the
      ' caller.
      cvRaw = currentDB.ExecuteScalar(cvSql(i))
      total = total + cvRaw
    Next

    Return total
  End Function

  ''' <summary>
  ''' Pushes a listing-phase percentage: the queued file count times 100, divided by
  ''' totalFilesInLibrary. Example: 25 queued of 200 gives 12.5, which CInt rounds half to even as
  ''' 12. Only queued files count, so the bar stays low when most files are already in the target.
  ''' </summary>
  Private Sub UpdateTotals()
    Try
      ' Guards the division. Before GetTotalFiles runs, or when the database has no rows, the
      ' displayer is left unchanged.
      If (0 < Me.totalFilesInLibrary) Then
        Dim progress As Integer = CInt((((0 + _
                                          Me.audioFilesForBackUp.Count + _
                                          Me.chapterFilesForBackUp.Count + _
                                          Me.loFilesForBackUp.Count + _
                                          Me.imageFilesForBackUp.Count + _
                                          Me.resourceFilesForBackUp.Count + _
                                          Me.coverImageFilesForBackUp.Count + _
                                          Me.cacheHomeCoverImageFilesForBackup.Count + _
                                          Me.cacheHomeMediaFilesForBackup.Count + _
                                          Me.cacheHomeThumbnailFilesForBackup.Count) * 100) / _
                                        Me.totalFilesInLibrary))
        Me.ProgressDisplayer.SetProgress(progress)
      End If
    Catch threadEx As System.Threading.ThreadAbortException
      System.Console.WriteLine(threadEx.ToString())

    Catch ex As Exception
      LoggerManager(Of CvLogger).RecordMessage(ex, Nothing, "{6486E7EC-FBB7-4F3E-8588-529A62E95921}")
    End Try
  End Sub

  ''' <summary>
  ''' Lists files for titles with ObjectTypeID 1: each title's cover image, every chapter file in
  ''' Files, each chapter's .srt subtitle and each resource in Resources. A file is queued when it
  ''' exists in the source but is absent from the target or differs in length, and its length is
  ''' added to totaldiskspace. Errors for a single chapter or resource are discarded and listing
  ''' moves on; other errors within a title go to copyerr.
  ''' </summary>
  Private Sub PrepareVideoBackupList(ByVal cn As OleDbConnection)
    Try
      Dim db As Database = New Database
      Dim ds As DataSet
      Dim dtTable As DataTable
      Dim mydatarow As DataRow

      Dim dtTable1 As DataTable
      Dim dtTable2 As DataTable
      Dim strFileName As String

      ' Running totals of chapter and subtitle files found in the source during this call,
      ' reported as the displayer's totals.
      Dim dIntCount1 As Integer = 0
      Dim dIntCount2 As Integer = 0

      ' db is created without a path; every query goes through the connection cn supplied by the
      ' caller.
      ds = db.GetData("SELECT * FROM CV_Videos WHERE ObjectTypeID=1;", "Videos", cn)
      dtTable = ds.Tables("Videos")

      For Each mydatarow In dtTable.Rows
        Try
          ' Only covers present in the source are considered; a title whose cover file is missing
          ' adds nothing to the list or to totalCoverFiles.
          If (File.Exists(dataPath & "\" & "CoverImages\" & mydatarow("CoverImageFile"))) Then
            If (False = File.Exists(config.TargetDirPath & "\" & "CoverImages\" & mydatarow("CoverImageFile"))) Then
              coverImageFilesForBackUp.Add(CStr(mydatarow("CoverImageFile")))
              ProgressDisplayer.SetNumberOfCoverImagesToBackup(coverImageFilesForBackUp.Count)

              Dim myDatafile As New FileInfo(dataPath & "\" & "CoverImages\" & mydatarow("CoverImageFile"))
              totaldiskspace += myDatafile.Length
              ProgressDisplayer.SetSpaceRequiredInGB(totaldiskspace)
            Else
              Dim myDatafile As New FileInfo(dataPath & "\" & "CoverImages\" & mydatarow("CoverImageFile"))
              Dim myBackupfile As New FileInfo(config.TargetDirPath & "\" & "CoverImages\" & mydatarow("CoverImageFile"))
              ' Length is the only change test, so a file edited to the same size is not queued
              ' again.
              If (myDatafile.Length <> myBackupfile.Length) Then
                coverImageFilesForBackUp.Add(CStr(mydatarow("CoverImageFile")))
                ProgressDisplayer.SetNumberOfCoverImagesToBackup(coverImageFilesForBackUp.Count)

                Dim myDatafile1 As New FileInfo(dataPath & "\" & "CoverImages\" & mydatarow("CoverImageFile"))
                totaldiskspace += myDatafile1.Length
                ProgressDisplayer.SetSpaceRequiredInGB(totaldiskspace)
              End If
            End If

            ' Counts every cover present in the source, queued or not, so this total can exceed
            ' the queued count.
            totalCoverFiles += 1
            ProgressDisplayer.SetTotalNumberOfCoverImages(totalCoverFiles)
            Me.UpdateTotals()
          End If

          ' One query per title. An exception here goes to the per-title handler, which records it
          ' in copyerr, and the title's resources are then skipped.
          dtTable1 = db.GetData("SELECT * FROM CV_VideoChapters WHERE VideoID = " & mydatarow("ID") & ";", "Chapters", cn).Tables("Chapters")

          strFileName = ""
          Try
            For Each mydatarow1 As DataRow In dtTable1.Rows
              Try
                ' The file name is the chapter ID followed by its stored extension, for example ID
                ' 42 with ".mp4" gives "42.mp4".
                strFileName = mydatarow1("ID") & mydatarow1("FileExtension")
                If (File.Exists(Me.dataPath & "\" & "Files\" & strFileName)) Then
                  If (False = File.Exists(config.TargetDirPath & "\" & "Files\" & strFileName)) Then
                    Me.chapterFilesForBackUp.Add(strFileName)
                    Me.ProgressDisplayer.SetNumberOfVideoChaptersToBackup(chapterFilesForBackUp.Count)
                    Dim myDatafile As New FileInfo(dataPath & "\" & "Files\" & strFileName)
                    totaldiskspace += myDatafile.Length
                    ProgressDisplayer.SetSpaceRequiredInGB(totaldiskspace)
                  Else
                    Dim myDatafile As New FileInfo(dataPath & "\" & "Files\" & strFileName)
                    Dim myBackupfile As New FileInfo(config.TargetDirPath & "\" & "Files\" & strFileName)
                    If (myDatafile.Length <> myBackupfile.Length) Then
                      Me.chapterFilesForBackUp.Add(strFileName)
                      Me.ProgressDisplayer.SetNumberOfVideoChaptersToBackup(chapterFilesForBackUp.Count)
                      Dim myDatafile1 As New FileInfo(dataPath & "\" & "Files\" & strFileName)
                      Me.totaldiskspace += myDatafile1.Length
                      Me.ProgressDisplayer.SetSpaceRequiredInGB(Me.totaldiskspace)
                    End If
                  End If

                  dIntCount1 += 1
                  Me.ProgressDisplayer.SetTotalNumberOfVideoChapters(dIntCount1)
                  Me.UpdateTotals()
                End If

              Catch ex1 As Exception
              End Try

              Try
                ' A subtitle is considered only when the row flags one and ID.srt exists in
                ' Subtitles. And evaluates both sides, so File.Exists runs even when the flag is
                ' not 1.
                If CBool(mydatarow1("SubtitleAvailable") = 1 And File.Exists(dataPath & "\" & "Subtitles\" & mydatarow1("ID") & ".srt")) Then
                  If (False = File.Exists(config.TargetDirPath & "\" & "Subtitles\" & mydatarow1("ID") & ".srt")) Then
                    subtitleFilesForBackUp.Add(CStr(mydatarow1("ID") & ".srt"))
                    ProgressDisplayer.SetNumberOfSubtitleFilesToBackup(subtitleFilesForBackUp.Count)
                    Dim myDatafile As New FileInfo(dataPath & "\" & "Subtitles\" & mydatarow1("ID") & ".srt")
                    totaldiskspace += myDatafile.Length
                    ProgressDisplayer.SetSpaceRequiredInGB(totaldiskspace)
                  Else
                    Dim myDatafile As New FileInfo(dataPath & "\" & "Subtitles\" & mydatarow1("ID") & ".srt")
                    Dim myBackupfile As New FileInfo(config.TargetDirPath & "\" & "Subtitles\" & mydatarow1("ID") & ".srt")
                    If (myDatafile.Length <> myBackupfile.Length) Then
                      subtitleFilesForBackUp.Add(CStr(mydatarow1("ID") & ".srt"))
                      ProgressDisplayer.SetNumberOfSubtitleFilesToBackup(subtitleFilesForBackUp.Count)
                      Dim myDatafile1 As New FileInfo(dataPath & "\" & "Subtitles\" & mydatarow1("ID") & ".srt")
                      totaldiskspace += myDatafile1.Length
                      ProgressDisplayer.SetSpaceRequiredInGB(totaldiskspace)
                    End If
                  End If
                  ' Counted for each subtitle present, whether queued or not.
                  dIntCount2 += 1
                  ProgressDisplayer.SetTotalNumberOfSubtitleFiles(dIntCount2)
                  Me.UpdateTotals()
                End If

              Catch ex2 As Exception
              End Try

            Next
          Catch ex3 As Exception
          End Try

          ' Resources are matched on VideoID. The file name is the resource ID followed by its
          ' stored Filename, for example ID 7 with "notes.pdf" gives "7notes.pdf".
          dtTable2 = db.GetData("SELECT * FROM CV_Resources WHERE VideoID = " & mydatarow("ID") & ";", "Resources", cn).Tables("Resources")

          Try
            For Each mydatarow2 As DataRow In dtTable2.Rows
              Try
                strFileName = mydatarow2("ID") & mydatarow2("Filename")
                If (File.Exists(Me.dataPath & "\" & "Resources\" & strFileName)) Then
                  If (False = File.Exists(config.TargetDirPath & "\" & "Resources\" & strFileName)) Then
                    Me.resourceFilesForBackUp.Add(strFileName)
                    Me.ProgressDisplayer.SetNumberOfResourceFilesToBackup(resourceFilesForBackUp.Count)
                    Dim myDatafile As New FileInfo(dataPath & "\" & "Resources\" & strFileName)
                    totaldiskspace += myDatafile.Length
                    Me.ProgressDisplayer.SetSpaceRequiredInGB(totaldiskspace)
                  Else
                    Dim myDatafile As New FileInfo(dataPath & "\" & "Resources\" & strFileName)
                    Dim myBackupfile As New FileInfo(config.TargetDirPath & "\" & "Resources\" & strFileName)
                    If (myDatafile.Length <> myBackupfile.Length) Then
                      Me.resourceFilesForBackUp.Add(strFileName)
                      Me.ProgressDisplayer.SetNumberOfResourceFilesToBackup(resourceFilesForBackUp.Count)
                      Dim myDatafile1 As New FileInfo(dataPath & "\" & "Resources\" & strFileName)
                      totaldiskspace += myDatafile1.Length
                      Me.ProgressDisplayer.SetSpaceRequiredInGB(totaldiskspace)
                    End If
                  End If
                  ' totalResourceFiles is a field, so this total keeps growing as the audio, image
                  ' and learning object passes add their resources.
                  totalResourceFiles += 1
                  Me.ProgressDisplayer.SetTotalNumberOfResourceFiles(totalResourceFiles)
                  Me.UpdateTotals()
                End If

              Catch ex4 As Exception
              End Try
            Next
          Catch ex5 As Exception
          End Try
        Catch ex As Exception
          ' Errors for one title are recorded and the loop continues with the next title.
          Me.copyerr.Add(ex)
        End Try
      Next
    Catch ex As Exception
      ' Reached when the title query itself fails, in which case no titles are listed.
      Me.copyerr.Add(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Reads up to ten IDs of ObjectTypeID 1 titles through cn and leaves the loop on its first row;
  ''' no state of this object changes.
  ''' </summary>
  Public Sub PrepareVideoBackupListTest(ByVal cn As OleDbConnection)
    Dim db As Database = New Database
    Dim ds As DataSet
    Dim dtTable As DataTable
    Dim mydatarow As DataRow

    ds = db.GetData("SELECT Top 10 ID FROM CV_Videos WHERE ObjectTypeID=1;", "Videos", cn)
    dtTable = ds.Tables("Videos")

    For Each mydatarow In dtTable.Rows
      Exit For
    Next
  End Sub

  ''' <summary>
  ''' Same scheme as the video pass, for titles with ObjectTypeID 3: cover images, chapter files
  ''' from CV_AudioChapters matched on AudioID into the Audio folder, and resources matched on
  ''' VideoID. There is no subtitle step.
  ''' </summary>
  Private Sub PrepareAudioBackupList(ByVal cn As OleDbConnection)
    Try
      Dim db As Database = New Database
      Dim ds As DataSet
      Dim dtTable As DataTable
      Dim mydatarow As DataRow

      Dim dtTable1 As DataTable
      Dim dtTable2 As DataTable
      Dim strFileName As String

      ds = db.GetData("SELECT * FROM CV_Videos WHERE ObjectTypeID=3;", "Videos", cn)
      dtTable = ds.Tables("Videos")

      For Each mydatarow In dtTable.Rows
        Try
          If (File.Exists(dataPath & "\" & "CoverImages\" & mydatarow("CoverImageFile"))) Then
            If (False = File.Exists(config.TargetDirPath & "\" & "CoverImages\" & mydatarow("CoverImageFile"))) Then
              coverImageFilesForBackUp.Add(CStr(mydatarow("CoverImageFile")))
              ProgressDisplayer.SetNumberOfCoverImagesToBackup(coverImageFilesForBackUp.Count)

              Dim myDatafile As New FileInfo(dataPath & "\" & "CoverImages\" & mydatarow("CoverImageFile"))
              totaldiskspace += myDatafile.Length
              ProgressDisplayer.SetSpaceRequiredInGB(totaldiskspace)
            Else
              Dim myDatafile As New FileInfo(dataPath & "\" & "CoverImages\" & mydatarow("CoverImageFile"))
              Dim myBackupfile As New FileInfo(config.TargetDirPath & "\" & "CoverImages\" & mydatarow("CoverImageFile"))
              If (myDatafile.Length <> myBackupfile.Length) Then
                coverImageFilesForBackUp.Add(CStr(mydatarow("CoverImageFile")))
                ProgressDisplayer.SetNumberOfCoverImagesToBackup(coverImageFilesForBackUp.Count)

                Dim myDatafile1 As New FileInfo(dataPath & "\" & "CoverImages\" & mydatarow("CoverImageFile"))
                totaldiskspace += myDatafile1.Length
                ProgressDisplayer.SetSpaceRequiredInGB(totaldiskspace)
              End If
            End If

            totalCoverFiles += 1
            ProgressDisplayer.SetTotalNumberOfCoverImages(totalCoverFiles)
            Me.UpdateTotals()
          End If

          ' Chapter file names are the chapter ID plus its FileExtension, looked up in the Audio
          ' folder.
          dtTable1 = db.GetData("SELECT * FROM CV_AudioChapters WHERE AudioID = " & mydatarow("ID") & ";", "Chapters", cn).Tables("Chapters")

          strFileName = ""
          Try
            ' Declared inside the per-title loop, so the count restarts at zero for each title.
            Dim dIntCount As Integer = 0

            For Each mydatarow1 As DataRow In dtTable1.Rows
              Try
                strFileName = mydatarow1("ID") & mydatarow1("FileExtension")
                If (File.Exists(dataPath & "\" & "Audio\" & strFileName)) Then
                  If (False = File.Exists(config.TargetDirPath & "\" & "Audio\" & strFileName)) Then
                    audioFilesForBackUp.Add(strFileName)
                    ProgressDisplayer.SetNumberOfAudioChaptersToBackup(audioFilesForBackUp.Count)

                    Dim myDatafile As New FileInfo(dataPath & "\" & "Audio\" & strFileName)
                    totaldiskspace += myDatafile.Length
                    ProgressDisplayer.SetSpaceRequiredInGB(totaldiskspace)
                  Else
                    Dim myDatafile As New FileInfo(dataPath & "\" & "Audio\" & strFileName)
                    Dim myBackupfile As New FileInfo(config.TargetDirPath & "\" & "Audio\" & strFileName)
                    If (myDatafile.Length <> myBackupfile.Length) Then
                      audioFilesForBackUp.Add(strFileName)
                      ProgressDisplayer.SetNumberOfAudioChaptersToBackup(audioFilesForBackUp.Count)

                      Dim myDatafile1 As New FileInfo(dataPath & "\" & "Audio\" & strFileName)
                      totaldiskspace += myDatafile1.Length
                      ProgressDisplayer.SetSpaceRequiredInGB(totaldiskspace)
                    End If
                  End If

                  dIntCount += 1
                  ProgressDisplayer.SetTotalNumberOfAudioChapters(dIntCount)
                  Me.UpdateTotals()
                End If

              Catch ex1 As Exception
              End Try
            Next
          Catch ex2 As Exception
          End Try

          dtTable2 = db.GetData("SELECT * FROM CV_Resources WHERE VideoID = " & mydatarow("ID") & ";", "Resources", cn).Tables("Resources")

          Try
            For Each mydatarow2 As DataRow In dtTable2.Rows
              Try
                strFileName = mydatarow2("ID") & mydatarow2("Filename")
                If (File.Exists(dataPath & "\" & "Resources\" & strFileName)) Then
                  If (False = File.Exists(config.TargetDirPath & "\" & "Resources\" & strFileName)) Then
                    resourceFilesForBackUp.Add(strFileName)
                    ProgressDisplayer.SetNumberOfResourceFilesToBackup(resourceFilesForBackUp.Count)

                    Dim myDatafile As New FileInfo(dataPath & "\" & "Resources\" & strFileName)
                    totaldiskspace += myDatafile.Length
                    ProgressDisplayer.SetSpaceRequiredInGB(totaldiskspace)
                  Else
                    Dim myDatafile As New FileInfo(dataPath & "\" & "Resources\" & strFileName)
                    Dim myBackupfile As New FileInfo(config.TargetDirPath & "\" & "Resources\" & strFileName)
                    If (myDatafile.Length <> myBackupfile.Length) Then
                      resourceFilesForBackUp.Add(strFileName)
                      ProgressDisplayer.SetNumberOfResourceFilesToBackup(resourceFilesForBackUp.Count)

                      Dim myDatafile1 As New FileInfo(dataPath & "\" & "Resources\" & strFileName)
                      totaldiskspace += myDatafile1.Length
                      ProgressDisplayer.SetSpaceRequiredInGB(totaldiskspace)
                    End If
                  End If
                  totalResourceFiles += 1
                  ProgressDisplayer.SetTotalNumberOfResourceFiles(totalResourceFiles)
                  Me.UpdateTotals()
                End If
              Catch ex3 As Exception
              End Try
            Next
          Catch ex4 As Exception
          End Try
        Catch ex As Exception
          ' A failure elsewhere in a title is recorded and listing moves on to the next title.
          Me.copyerr.Add(ex)
        End Try
      Next

    Catch ex As Exception
      Me.copyerr.Add(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Lists files for titles with ObjectTypeID 4: every image from CV_ImageFiles matched on ImageID,
  ''' stored in Images, plus the title's resources; no cover images. The queries sit outside any
  ''' per-title Try, so if one throws, the outer handler records it and the remaining titles are not
  ''' listed.
  ''' </summary>
  Private Sub PrepareImageBackupList(ByVal cn As OleDbConnection)
    Try
      Dim db As Database = New Database
      Dim ds As DataSet
      Dim dtTable As DataTable
      Dim mydatarow As DataRow

      Dim dtTable1 As DataTable
      Dim dtTable2 As DataTable
      Dim strFileName As String

      ds = db.GetData("SELECT * FROM CV_Videos WHERE ObjectTypeID=4;", "Videos", cn)
      dtTable = ds.Tables("Videos")

      ' Declared before the title loop, so this total counts image files across all titles of this
      ' kind.
      Dim dIntCount As Integer = 0

      For Each mydatarow In dtTable.Rows
        dtTable1 = db.GetData("SELECT * FROM CV_ImageFiles WHERE ImageID = " & mydatarow("ID") & ";", "Chapters", cn).Tables("Chapters")
        strFileName = ""
        Try
          For Each mydatarow1 As DataRow In dtTable1.Rows
            Try
              strFileName = mydatarow1("ID") & mydatarow1("FileExtension")
              If (File.Exists(dataPath & "\" & "Images\" & strFileName)) Then
                If (False = File.Exists(config.TargetDirPath & "\" & "Images\" & strFileName)) Then
                  imageFilesForBackUp.Add(strFileName)
                  Me.ProgressDisplayer.SetNumberOfImageCollectionFilesToBackup(Me.imageFilesForBackUp.Count)

                  Dim myDatafile As New FileInfo(dataPath & "\" & "Images\" & strFileName)
                  totaldiskspace += myDatafile.Length
                  Me.ProgressDisplayer.SetSpaceRequiredInGB(totaldiskspace)
                Else
                  Dim myDatafile As New FileInfo(dataPath & "\" & "Images\" & strFileName)
                  Dim myBackupfile As New FileInfo(config.TargetDirPath & "\" & "Images\" & strFileName)
                  If (myDatafile.Length <> myBackupfile.Length) Then
                    imageFilesForBackUp.Add(strFileName)
                    Me.ProgressDisplayer.SetNumberOfImageCollectionFilesToBackup(Me.imageFilesForBackUp.Count)

                    Dim myDatafile1 As New FileInfo(dataPath & "\" & "Images\" & strFileName)
                    totaldiskspace += myDatafile1.Length
                    Me.ProgressDisplayer.SetSpaceRequiredInGB(totaldiskspace)
                  End If
                End If

                dIntCount += 1
                Me.ProgressDisplayer.SetTotalNumberOfImageCollectionFiles(dIntCount)
                Me.UpdateTotals()
              End If

            Catch ex1 As Exception
            End Try
          Next

        Catch ex2 As Exception
        End Try

        ' As with the image query, a failure here ends the whole image pass rather than only this
        ' title.
        dtTable2 = db.GetData("SELECT * FROM CV_Resources WHERE VideoID = " & mydatarow("ID") & ";", "Resources", cn).Tables("Resources")
        Try
          For Each mydatarow2 As DataRow In dtTable2.Rows
            Try
              strFileName = mydatarow2("ID") & mydatarow2("Filename")
              If (File.Exists(dataPath & "\" & "Resources\" & strFileName)) Then
                If (False = File.Exists(config.TargetDirPath & "\" & "Resources\" & strFileName)) Then
                  resourceFilesForBackUp.Add(strFileName)
                  ProgressDisplayer.SetNumberOfResourceFilesToBackup(resourceFilesForBackUp.Count)

                  Dim myDatafile As New FileInfo(dataPath & "\" & "Resources\" & strFileName)
                  totaldiskspace += myDatafile.Length
                  ProgressDisplayer.SetSpaceRequiredInGB(totaldiskspace)
                Else
                  Dim myDatafile As New FileInfo(dataPath & "\" & "Resources\" & strFileName)
                  Dim myBackupfile As New FileInfo(config.TargetDirPath & "\" & "Resources\" & strFileName)
                  If (myDatafile.Length <> myBackupfile.Length) Then
                    resourceFilesForBackUp.Add(strFileName)
                    ProgressDisplayer.SetNumberOfResourceFilesToBackup(resourceFilesForBackUp.Count)

                    Dim myDatafile1 As New FileInfo(dataPath & "\" & "Resources\" & strFileName)
                    totaldiskspace += myDatafile1.Length
                    ProgressDisplayer.SetSpaceRequiredInGB(totaldiskspace)
                  End If
                End If

                totalResourceFiles += 1
                ProgressDisplayer.SetTotalNumberOfResourceFiles(totalResourceFiles)
                Me.UpdateTotals()
              End If

            Catch ex3 As Exception
            End Try
          Next
        Catch ex4 As Exception
        End Try
      Next

    Catch ex As Exception
      Me.copyerr.Add(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Lists files for titles with ObjectTypeID 5: files from CV_LearningObjectFiles matched on
  ''' LearningObjectID, stored in LearningObjects, plus resources; no cover images. A failing query
  ''' for one title ends the pass and is recorded once in copyerr.
  ''' </summary>
  Private Sub PrepareLOBackupList(ByVal cn As OleDbConnection)
    Try
      Dim db As Database = New Database
      Dim ds As DataSet
      Dim dtTable As DataTable
      Dim mydatarow As DataRow

      Dim dtTable1 As DataTable
      Dim dtTable2 As DataTable
      Dim strFileName As String

      ds = db.GetData("SELECT * FROM CV_Videos WHERE ObjectTypeID=5;", "Videos", cn)
      dtTable = ds.Tables("Videos")

      Dim dIntCount As Integer = 0

      For Each mydatarow In dtTable.Rows
        ' File names follow the ID plus FileExtension pattern used by the other passes.
        dtTable1 = db.GetData("SELECT * FROM CV_LearningObjectFiles WHERE LearningObjectID = " & mydatarow("ID") & ";", "Chapters", cn).Tables("Chapters")
        strFileName = ""
        Try
          For Each mydatarow1 As DataRow In dtTable1.Rows
            Try
              strFileName = mydatarow1("ID") & mydatarow1("FileExtension")
              If (File.Exists(dataPath & "\" & "LearningObjects\" & strFileName)) Then
                If (False = File.Exists(config.TargetDirPath & "\" & "LearningObjects\" & strFileName)) Then
                  loFilesForBackUp.Add(strFileName)
                  ProgressDisplayer.SetNumberOfLearningObjectsToBackup(loFilesForBackUp.Count)

                  Dim myDatafile As New FileInfo(dataPath & "\" & "LearningObjects\" & strFileName)
                  totaldiskspace += myDatafile.Length
                  ProgressDisplayer.SetSpaceRequiredInGB(totaldiskspace)
                Else
                  Dim myDatafile As New FileInfo(dataPath & "\" & "LearningObjects\" & strFileName)
                  Dim myBackupfile As New FileInfo(config.TargetDirPath & "\" & "LearningObjects\" & strFileName)
                  If (myDatafile.Length <> myBackupfile.Length) Then
                    loFilesForBackUp.Add(strFileName)
                    ProgressDisplayer.SetNumberOfLearningObjectsToBackup(loFilesForBackUp.Count)
                    Dim myDatafile1 As New FileInfo(dataPath & "\" & "LearningObjects\" & strFileName)
                    totaldiskspace += myDatafile1.Length
                    ProgressDisplayer.SetSpaceRequiredInGB(totaldiskspace)
                  End If
                End If

                dIntCount += 1
                ProgressDisplayer.SetTotalNumberOfLearningObjects(dIntCount)
                UpdateTotals()
              End If
            Catch ex1 As Exception
            End Try
          Next
        Catch ex2 As Exception
        End Try

        dtTable2 = db.GetData("SELECT * FROM CV_Resources WHERE VideoID = " & mydatarow("ID") & ";", "Resources", cn).Tables("Resources")
        Try
          For Each mydatarow2 As DataRow In dtTable2.Rows
            Try
              strFileName = mydatarow2("ID") & mydatarow2("Filename")
              If (File.Exists(dataPath & "\" & "Resources\" & strFileName)) Then
                If (False = File.Exists(config.TargetDirPath & "\" & "Resources\" & strFileName)) Then
                  resourceFilesForBackUp.Add(strFileName)
                  ProgressDisplayer.SetNumberOfResourceFilesToBackup(resourceFilesForBackUp.Count)

                  Dim myDatafile As New FileInfo(dataPath & "\" & "Resources\" & strFileName)
                  totaldiskspace += myDatafile.Length
                  ProgressDisplayer.SetSpaceRequiredInGB(totaldiskspace)
                Else
                  Dim myDatafile As New FileInfo(dataPath & "\" & "Resources\" & strFileName)
                  Dim myBackupfile As New FileInfo(config.TargetDirPath & "\" & "Resources\" & strFileName)
                  If (myDatafile.Length <> myBackupfile.Length) Then
                    resourceFilesForBackUp.Add(strFileName)
                    ProgressDisplayer.SetNumberOfResourceFilesToBackup(resourceFilesForBackUp.Count)
                    Dim myDatafile1 As New FileInfo(dataPath & "\" & "Resources\" & strFileName)
                    totaldiskspace += myDatafile1.Length
                    ProgressDisplayer.SetSpaceRequiredInGB(totaldiskspace)
                  End If
                End If

                totalResourceFiles += 1
                ProgressDisplayer.SetTotalNumberOfResourceFiles(totalResourceFiles)
                UpdateTotals()
              End If
            Catch ex3 As Exception
            End Try
          Next
        Catch ex4 As Exception
        End Try
      Next
    Catch ex As Exception
      Me.copyerr.Add(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Lists local cache files from the CoverImages, Media and Thumbnails folders under Cache\Home of
  ''' _localCachePath by reading directories, with no database involved. Each folder has its own
  ''' Try, so a failure in one is logged and the others still run; these errors go to the log, not
  ''' to copyerr. The same absent-or-different-length rule decides what is queued.
  ''' </summary>
  Private Sub PrepareCacheBackupList()
    Dim intCount As Integer
    intCount = 0

    Try
      ' The relative part ends with a backslash, so appending a bare file name below yields a full
      ' path.
      Dim dirlocalCacheHomeCoverImages As String = System.IO.Path.Combine(_localCachePath, "Cache\Home\CoverImages\")
      Dim dirBackupCacheHomeCoverImages As String = System.IO.Path.Combine(config.TargetDirPath, "Cache\Home\CoverImages\")

      If (System.IO.Directory.Exists(dirlocalCacheHomeCoverImages)) Then

        For Each currentFile As String In System.IO.Directory.GetFiles(dirlocalCacheHomeCoverImages)

          Dim currentFileName As String = New System.IO.FileInfo(currentFile).Name
          ' Rechecks the file, which may have been removed between GetFiles and this point.
          If System.IO.File.Exists(dirlocalCacheHomeCoverImages + currentFileName) Then
            If (False = System.IO.File.Exists(dirBackupCacheHomeCoverImages + currentFileName)) Then
              Me.cacheHomeCoverImageFilesForBackup.Add(currentFileName)

              Dim myDatafile As System.IO.FileInfo = New System.IO.FileInfo(dirlocalCacheHomeCoverImages + currentFileName)
              Me.totaldiskspace += myDatafile.Length
              Me.ProgressDisplayer.SetSpaceRequiredInGB(totaldiskspace)
            Else
              Dim myDatafile As System.IO.FileInfo = New System.IO.FileInfo(dirlocalCacheHomeCoverImages + currentFileName)
              Dim myBackupFile As System.IO.FileInfo = New System.IO.FileInfo(dirBackupCacheHomeCoverImages + currentFileName)
              If (myDatafile.Length <> myBackupFile.Length) Then
                Me.cacheHomeCoverImageFilesForBackup.Add(currentFileName)

                Dim myDatafile1 As System.IO.FileInfo = New System.IO.FileInfo(dirlocalCacheHomeCoverImages + currentFileName)
                Me.totaldiskspace += myDatafile1.Length
                Me.ProgressDisplayer.SetSpaceRequiredInGB(totaldiskspace)
              End If
            End If
            ' For cache cover images only the byte total and progress change; no displayer counter
            ' tracks this list.
            Me.UpdateTotals()
          End If
        Next
      End If
    Catch threadEx As System.Threading.ThreadAbortException
      System.Console.WriteLine(threadEx.ToString())

    Catch ex As Exception
      LoggerManager(Of CvLogger).RecordMessage(ex, Nothing, "{6B7A8015-683E-421F-928E-C07599732CBC}")
    End Try

    Try
      Dim dirlocalCacheHomeMedia As String = System.IO.Path.Combine(_localCachePath, "Cache\Home\Media\")
      Dim dirBackupCacheHomeMedia As String = System.IO.Path.Combine(config.TargetDirPath, "Cache\Home\Media\")
      If (System.IO.Directory.Exists(dirlocalCacheHomeMedia)) Then
        For Each currentFile As String In System.IO.Directory.GetFiles(dirlocalCacheHomeMedia)

          Dim currentFileName As String = New System.IO.FileInfo(currentFile).Name
          If (System.IO.File.Exists(dirlocalCacheHomeMedia & currentFileName)) Then

            If (False = System.IO.File.Exists(dirBackupCacheHomeMedia & currentFileName)) Then
              Me.cacheHomeMediaFilesForBackup.Add(currentFileName)
              Me.ProgressDisplayer.SetNumberOfLocalCacheChaptersToBackup(cacheHomeMediaFilesForBackup.Count)

              Dim myDatafile As System.IO.FileInfo = New System.IO.FileInfo(dirlocalCacheHomeMedia & currentFileName)
              Me.totaldiskspace += myDatafile.Length
              Me.ProgressDisplayer.SetSpaceRequiredInGB(totaldiskspace)
            Else
              Dim myDatafile As System.IO.FileInfo = New System.IO.FileInfo(dirlocalCacheHomeMedia & currentFileName)
              Dim myBackupFile As System.IO.FileInfo = New System.IO.FileInfo(dirBackupCacheHomeMedia & currentFileName)
              If (myDatafile.Length <> myBackupFile.Length) Then
                Me.cacheHomeMediaFilesForBackup.Add(currentFileName)
                Me.ProgressDisplayer.SetNumberOfLocalCacheChaptersToBackup(cacheHomeMediaFilesForBackup.Count)

                Dim myDatafile1 As System.IO.FileInfo = New System.IO.FileInfo(dirlocalCacheHomeMedia & currentFileName)
                Me.totaldiskspace += myDatafile1.Length
                Me.ProgressDisplayer.SetSpaceRequiredInGB(totaldiskspace)
              End If
            End If

            ' Counts every media file present in the cache, queued or not, as the displayer's
            ' local cache total.
            intCount = intCount + 1
            Me.ProgressDisplayer.SetTotalNumberOfLocalCacheFiles(intCount)
            Me.UpdateTotals()
          End If
        Next
      End If
    Catch threadEx As System.Threading.ThreadAbortException
      System.Console.WriteLine(threadEx.ToString())

    Catch ex As Exception
      LoggerManager(Of CvLogger).RecordMessage(ex, Nothing, "{F5205E83-9597-4C79-A313-B20DA61CB277}")
    End Try

    Try
      Dim dirlocalCacheHomeThumbnail As String = System.IO.Path.Combine(_localCachePath, "Cache\Home\Thumbnails\")
      Dim dirBackupCacheHomeThumbnail As String = System.IO.Path.Combine(config.TargetDirPath, "Cache\Home\Thumbnails\")
      If (System.IO.Directory.Exists(dirlocalCacheHomeThumbnail)) Then
        For Each currentFile As String In System.IO.Directory.GetFiles(dirlocalCacheHomeThumbnail)

          Dim currentFileName As String = New System.IO.FileInfo(currentFile).Name
          If System.IO.File.Exists(dirlocalCacheHomeThumbnail + currentFileName) Then
            If (False = System.IO.File.Exists(dirBackupCacheHomeThumbnail + currentFileName)) Then
              Me.cacheHomeThumbnailFilesForBackup.Add(currentFileName)

              Dim myDatafile As System.IO.FileInfo = New System.IO.FileInfo(dirlocalCacheHomeThumbnail + currentFileName)
              Me.totaldiskspace += myDatafile.Length
              Me.ProgressDisplayer.SetSpaceRequiredInGB(totaldiskspace)
            Else
              Dim myDatafile As System.IO.FileInfo = New System.IO.FileInfo(dirlocalCacheHomeThumbnail + currentFileName)
              Dim myBackupfile As System.IO.FileInfo = New System.IO.FileInfo(dirBackupCacheHomeThumbnail + currentFileName)
              If (myDatafile.Length <> myBackupfile.Length) Then
                Me.cacheHomeThumbnailFilesForBackup.Add(currentFileName)

                Dim myDatafile1 As System.IO.FileInfo = New System.IO.FileInfo(dirlocalCacheHomeThumbnail + currentFileName)
                Me.totaldiskspace += myDatafile1.Length
                Me.ProgressDisplayer.SetSpaceRequiredInGB(totaldiskspace)
              End If
            End If
            ' Thumbnails, like cache cover images, report no count of their own.
            Me.UpdateTotals()
          End If
        Next
      End If
    Catch threadEx As System.Threading.ThreadAbortException
      System.Console.WriteLine(threadEx.ToString())

    Catch ex As Exception
      LoggerManager(Of CvLogger).RecordMessage(ex, Nothing, "{220A73D7-6640-4B98-B02A-4398C4E1AC98}")
    End Try

  End Sub

  ''' <summary>
  ''' Matches the displayer's integer setters, so AddressOf
  ''' Me.ProgressDisplayer.SetNumber...Processed can be passed to CopyFiles.
  ''' </summary>
  Private Delegate Sub SetIntegerValueDelegate(ByVal number As Integer)

  ''' <summary>
  ''' Copies each listed file from rootDirPath\folder into the same folder under the target,
  ''' overwriting any existing copy. A failed copy is recorded in copyerr and the loop goes on.
  ''' After each file, copied or not, the section counter receives the 1-based index and the shared
  ''' count advances, so both reflect files attempted rather than files copied.
  ''' </summary>
  Private Sub CopyFiles(ByVal rootDirPath As String, ByVal filesForBackUp As List(Of String), ByVal totalFilesForBackupInSection As Integer, _
                        ByVal folder As String, ByRef accumulatedProgressInSection As Integer, _
                        ByVal subtotalUpdateDelegate As SetIntegerValueDelegate)
    ' Folder names such as "Files\" keep their trailing backslash after Path.Combine; combining
    ' again with a file name yields the full path.
    Dim subFolderDirectory As String = Path.Combine(rootDirPath, folder)
    Dim backupSubFolderDirectory As String = Path.Combine(Me.config.TargetDirPath, folder)

    For File_Index As Integer = 0 To filesForBackUp.Count - 1
      Dim fileName As String = filesForBackUp.Item(File_Index)
      Try
        Dim RawFileName As String = Path.Combine(subFolderDirectory, fileName)
        Dim BackupFileName As String = Path.Combine(backupSubFolderDirectory, fileName)
        File.Copy(RawFileName, BackupFileName, True)
      Catch ex As Exception
        Me.copyerr.Add(ex)
      End Try
      If (False = (subtotalUpdateDelegate Is Nothing)) Then
        ' File_Index + 1 is the number of files attempted in this category so far, for example 3
        ' after the third file.
        subtotalUpdateDelegate(File_Index + 1)
      End If
      accumulatedProgressInSection += 1
      ' Percentage over all categories. Example: 37 files done of 80 gives 46.25, which CInt
      ' rounds to 46. The loop runs only when this list has entries, and the total includes them,
      ' so the divisor here is at least 1.
      Me.ProgressDisplayer.SetProgress(CInt((accumulatedProgressInSection * 100) / totalFilesForBackupInSection))
    Next
  End Sub

    ''' <summary>
    ''' Runs raise ProcedureStarted at the beginning and ProcedureFinished or ProcedureAborted when
    ''' they end.
    ''' </summary>
    Public Event ProcedureAborted(ByVal sender As Object, ByVal e As EventArgs)
    Public Event ProcedureFinished(ByVal sender As Object, ByVal e As EventArgs)
    Public Event ProcedureStarted(ByVal sender As Object, ByVal e As EventArgs)

    ''' <summary>
    ''' BackupLibraryData passes a CvBackupEventArgs carrying ErrorMessage on its database failure
    ''' path; the other calls pass EventArgs.Empty, so handlers get the derived type only there.
    ''' </summary>
    Protected Overridable Sub OnProcedureAborted(ByVal e As System.EventArgs)
        RaiseEvent ProcedureAborted(Me, e)
    End Sub

    Protected Overridable Sub OnProcedureFinished(ByVal e As System.EventArgs)
        RaiseEvent ProcedureFinished(Me, e)
    End Sub

    ''' <summary>
    ''' RaiseEvent calls handlers synchronously on the calling thread, so a handler that blocks
    ''' delays the start of listing or of the mutex wait.
    ''' </summary>
    Protected Overridable Sub OnProcedureStarted(ByVal e As System.EventArgs)
        RaiseEvent ProcedureStarted(Me, e)
    End Sub

End Class
