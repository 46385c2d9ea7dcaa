' Builds a spreadsheet usage report from collected request data. Run copies an embedded workbook
' template into the temp folder, fills its named ranges with the search criteria, summary counts
' and per-record access tables, and then copies the result to the path held in
' DestinationFilePath. The extract, fill and copy stages each report their own failure through
' OnProcedureAborted and return Nothing or False, and Run then just stops; OnProcedureFinished is
' raised only after a full pass. Every write opens its own CvExcelDatabase on the same temp file
' and releases it before the next, so the stages must run one after another.
Imports System.IO
Imports ElvaRiaPackageUtil

''' <summary>
''' Uses members from CvControllerBase for service lookup and for the finished and aborted
''' notifications raised during Run.
''' </summary>
Friend Class CvExportController
    Inherits CvControllerBase


    ''' <summary>
    ''' Chunk size for copying the embedded template: 4 * 1024 * 1024 = 4,194,304 bytes per Read
    ''' call. Because a VB array bound is the last index, the buffer built from this value has one
    ''' more byte than any single read fills.
    ''' </summary>
    Private Const MAX_WRITE_BUFFER_SIZE As Integer = 4 * 1024 * 1024


    ''' <summary>
    ''' Backing field for DestinationFilePath. It stays empty until the property is set, and
    ''' SaveToDesFile reads it as the copy target.
    ''' </summary>
    Private destExcelFilePath As String
    ''' <summary>
    ''' The setter passes the path through FileInfo, so the stored value is absolute; a relative
    ''' name is resolved against the current directory. A null, empty or malformed path makes the
    ''' FileInfo constructor throw, and the previous value stays in place.
    ''' </summary>
    Public Property DestinationFilePath() As String
        Get
            Return Me.destExcelFilePath
        End Get
        Set(ByVal path As String)
            Dim fi As FileInfo = Nothing

            fi = New FileInfo(path)

            Me.destExcelFilePath = fi.FullName
        End Set
    End Property


    ''' <summary>
    ''' Holds the temporary template copy. Run registers the extracted file with it, and Dispose
    ''' disposes it before the base class does its own cleanup.
    ''' </summary>
    Private ctrlTmpFile As CvTempFileController


    ''' <summary>
    ''' The base constructor runs first, then the fields get their starting values.
    ''' DestinationFilePath must be assigned before Run reaches the copy step.
    ''' </summary>
    Public Sub New(ByVal serviceSet As IServiceProvider)
        MyBase.New(serviceSet)

        InitializeAttributes()
    End Sub

    ''' <summary>
    ''' Creates the temp file controller here so Run can register the extracted template and Dispose
    ''' has an instance to release.
    ''' </summary>
    Private Sub InitializeAttributes()
        Me.destExcelFilePath = String.Empty

        Me.ctrlTmpFile = New CvTempFileController
    End Sub

    ''' <summary>
    ''' Disposes the temp file controller whatever the disposing flag is, then passes the call on to
    ''' the base class so its cleanup still runs.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not Me.ctrlTmpFile Is Nothing Then
            Me.ctrlTmpFile.Dispose()
        End If

        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Joins the temp folder, with any trailing separator trimmed and exactly one added back, to a
    ''' fixed prefix, an eight-digit year-month-day stamp and .xls. Two calls on the same day return
    ''' the same path, so a later extraction overwrites the earlier file.
    ''' </summary>
    Public Overloads Shared Function GenerateExcelFilePath() As String
        Dim excelFilePath As String = String.Empty

        Return System.IO.Path.GetTempPath().TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar & _
            "ElvaRiaUsageReport_" & DateTime.Now.ToString("yyyyMMdd") & ".xls"
    End Function

    ''' <summary>
    ''' Calls GenerateExcelFilePath and strips the directory, so the name matches the temp file a
    ''' run on the same day would create. It is Shared, so it needs no controller instance.
    ''' </summary>
    Public Overloads Shared Function GenerateExcelFileName() As String
        Dim excelFilePath As String = String.Empty
        Dim excelFileName As String = String.Empty

        excelFilePath = GenerateExcelFilePath()

        Return Path.GetFileName(excelFilePath)
    End Function

    ''' <summary>
    ''' Runs the export in a fixed order: extract the template, register it for cleanup, fill it,
    ''' then copy it out. A stage that fails has already logged and raised OnProcedureAborted, so
    ''' Run only exits. An exception that escapes the stages reaches the Catch, which logs it and
    ''' raises OnProcedureAborted with the exception attached. The parameter is not read.
    ''' </summary>
    Protected Overrides Sub Run(ByVal parameter As Object)
        Dim tmpExcelFilePath As String = String.Empty
        Dim prgsDisp As IProgressDisplayer = Me.GetService(Of IProgressDisplayer)()

        Try
            prgsDisp.Message = "Creating report templet..."
            tmpExcelFilePath = ExtractExcelTemplet()

            ' ExtractExcelTemplet returns Nothing after reporting its own failure, so an empty
            ' result means the abort was already raised. Only a real file goes onto the
            ' auto-delete list.
            If Not String.IsNullOrEmpty(tmpExcelFilePath) Then
                Me.ctrlTmpFile.AddToAutoDeleteList(tmpExcelFilePath)
            Else
                Exit Sub
            End If

            prgsDisp.Message = "Generating usage report..."
            ' The template must exist before this step, because every writer opens the temp
            ' workbook by its path.
            If Not SaveRequestLog(tmpExcelFilePath) Then
                Exit Sub
            End If

            ' The copy runs last, so the destination receives only a filled workbook. False means
            ' the copy failed and the abort was already raised.
            If Not SaveToDesFile(tmpExcelFilePath) Then
                Exit Sub
            End If

            prgsDisp.Message = "Report generated."

            OnProcedureFinished(CvEventArgs.Empty)
        Catch ex As Exception
            ' Reached by failures outside the stage handlers, for example from the progress
            ' displayer. The args carry the raw exception and no custom message.
            Log.LoggerManager(Of CvLogger).RecordMessage(ex, "Error occurred while generating report.", _
                "{66ED2EB2-3FFD-468d-9AD5-1BC4F921E1B1}")

            Dim args As New CvEventArgs

            args.Exception = ex

            OnProcedureAborted(args)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the embedded template resource to the temp path for the day and returns that path. On
    ''' failure it logs, sets the progress text, raises OnProcedureAborted with a user-facing
    ''' message and returns Nothing.
    ''' </summary>
    Private Function ExtractExcelTemplet() As String
        Dim bytes_read As Integer = 0
        Dim excelFilePath As String = String.Empty
        Dim resNam As String = String.Empty
        Dim buff As Byte() = Nothing
        Dim iAsm As System.Reflection.Assembly = Nothing
        Dim prgDsp As IProgressDisplayer = Me.GetService(Of IProgressDisplayer)()

        Try
            excelFilePath = GenerateExcelFilePath()
            iAsm = System.Reflection.Assembly.GetExecutingAssembly()
            resNam = "UsageReport.ElvaRiaUsageReportTemplate.xls"
            buff = New Byte(MAX_WRITE_BUFFER_SIZE) {}

            ' GetManifestResourceStream returns Nothing when no resource has exactly this name.
            ' That case is turned into the exception below instead of producing an empty file.
            Using iStrm As Stream = iAsm.GetManifestResourceStream(resNam)
                If iStrm Is Nothing Then
                    Throw New Exception("Cannot extract report templet. The resource may have been corrupted.")
                End If

                ' FileMode.Create truncates any existing file, so a leftover copy from an earlier
                ' run on the same day is replaced rather than appended to.
                Using oStrm As New FileStream(excelFilePath, FileMode.Create)
                    ' The loop tests its condition after each pass. Read returns 0 only at the end
                    ' of the stream, and that last pass writes zero bytes, which is harmless. A
                    ' read can return fewer bytes than asked for, so each write uses bytes_read; a
                    ' 6 MB resource, for example, might be read as 4 MB, then 2 MB, then 0.
                    Do
                        bytes_read = iStrm.Read(buff, 0, MAX_WRITE_BUFFER_SIZE)

                        oStrm.Write(buff, 0, bytes_read)
                    Loop While bytes_read > 0
                End Using
            End Using

            Return excelFilePath
        Catch ex As System.Threading.ThreadAbortException
            ' Rethrown so a thread abort is not reported as an export failure here. Run's own
            ' Catch still receives it.
            Throw ex
        Catch ex As Exception
            Dim args As CvEventArgs

            ' The progress text and the abort notification are set here, because Run only sees the
            ' Nothing result.
            prgDsp.Message = "Export process failed."
            args = New CvEventArgs

            args.Exception = ex
            args.Message = "ElvaRia Usage Report encountered an error while creating the usage report file." & _
                           vbNewLine & vbNewLine & "Please restart the program and try again later." & _
                           vbNewLine & vbNewLine & "If problem reminds please contact ElvaRia staff."

            Log.LoggerManager(Of CvLogger).RecordMessage(ex, "Error occurred while analysing request log.", _
                "{EC294E43-7081-4c85-B937-DFF425784A8A}")

            OnProcedureAborted(args)

            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Fills the report sections in order and updates the progress text before each one. Every
    ''' writer it calls handles its own exceptions, so a failed section stays unfilled and the
    ''' following sections still run. The function returns True whenever it reaches the end,
    ''' whatever the sections reported.
    ''' </summary>
    Private Function SaveStatisticsInfo(ByVal excelFilePath As String) As Boolean
        Dim prgsDisp As IProgressDisplayer = Me.GetService(Of IProgressDisplayer)()

        'Save search criteria
        prgsDisp.Message = "Saving search criteria..."
        ' The criteria come first, then the summary, then the four per-type tables. Each writer
        ' opens and releases its own connection on the same file.
        SaveStatisticsSearchCriteria(excelFilePath)

        'Save statistics summary (request numbers)
        prgsDisp.Message = "Saving summary..."
        SaveStatisticsSummary(excelFilePath)

        'Save statistics detail
        prgsDisp.Message = "Saving video access details..."
        SaveStatisticsVideoAccess(excelFilePath)

        prgsDisp.Message = "Saving audio access details..."
        SaveStatisticsAudioAccess(excelFilePath)

        prgsDisp.Message = "Saving image collection access details..."
        SaveStatisticsImageCollectionAccess(excelFilePath)

        prgsDisp.Message = "Saving learning object access details..."
        SaveStatisticsLearningObjectAccess(excelFilePath)

        prgsDisp.Message = "All info saved."
        Return True
    End Function

    ''' <summary>
    ''' Writes four label/value pairs to the SearchCriteria range: user name, domain, start date and
    ''' end date from CvRequestDataAccess.Criteria. Cell A of each pair holds a fixed label string
    ''' and cell C holds the value, with the same ColumnNumber in both: 1 for the user and domain, 2
    ''' for the two dates. Errors other than thread aborts are logged and not rethrown.
    ''' </summary>
    Private Sub SaveStatisticsSearchCriteria(ByVal excelFilePath As String)
        Dim db As CvExcelDatabase = Nothing

        Try
            db = New CvExcelDatabase(excelFilePath)

            ' The header setting is applied before the connection opens, as it is in each writer
            ' here that sets it.
            db.HasHeaderRow = False
            db.OpenExcelConnection()

            Dim oCellA As CvExcelCellContent = Nothing
            Dim oCellC As CvExcelCellContent = Nothing

            'Save the user name
            oCellA = New CvExcelCellContent
            With oCellA
                .ColumnNumber = 1
                .Content = "{2983EAAF-D367-4695-9D8E-0075244B2E5B}"
            End With

            oCellC = New CvExcelCellContent
            With oCellC
                .ColumnNumber = 1
                .Content = CvRequestDataAccess.Criteria.UserName
            End With

            db.SaveStatistiscInfo("SearchCriteria", oCellA, oCellC)
            'End of saving user name


            'Save the domain name
            oCellA = New CvExcelCellContent
            With oCellA
                .ColumnNumber = 1
                .Content = "{18F0965F-0EE1-481e-89E9-BCB02E978571}"
            End With

            oCellC = New CvExcelCellContent
            With oCellC
                .ColumnNumber = 1
                .Content = CvRequestDataAccess.Criteria.Domain
            End With

            db.SaveStatistiscInfo("SearchCriteria", oCellA, oCellC)
            'End of saving domain name

            'Save the from date
            oCellA = New CvExcelCellContent
            With oCellA
                .ColumnNumber = 2
                .Content = "{BA837EE9-A6A7-485c-ACEE-9FE19F321406}"
            End With

            oCellC = New CvExcelCellContent
            With oCellC
                .ColumnNumber = 2
                .Content = CvRequestDataAccess.Criteria.DateFrom
            End With

            db.SaveStatistiscInfo("SearchCriteria", oCellA, oCellC)
            'End of saving from date

            'Save the to date
            oCellA = New CvExcelCellContent
            With oCellA
                .ColumnNumber = 2
                .Content = "{AD43900A-EAE9-492b-8F47-1DE5332E273A}"
            End With

            oCellC = New CvExcelCellContent
            With oCellC
                .ColumnNumber = 2
                .Content = CvRequestDataAccess.Criteria.DateTo
            End With

            db.SaveStatistiscInfo("SearchCriteria", oCellA, oCellC)
            'End of saving to date
        Catch ex As System.Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            Log.LoggerManager(Of CvLogger).RecordMessage(ex, "Error occurred while saving search criteria info.", _
                "{7C62CBBA-A249-46e1-8309-B64C34A45F4C}")
        Finally
            ' The database is disposed on every path, whether the writes succeeded or not.
            If Not db Is Nothing Then
                db.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Writes 15 label/count rows to the StatisticsSummary range. Each label is a CvConstants value
    ''' converted to text, and each value is the Count of a list from CvRequestDataAccess. It
    ''' returns True after closing the connection; any exception ends the sequence early with False,
    ''' and ordinary errors are logged first. The database is disposed in Finally either way.
    ''' </summary>
    Private Function SaveStatisticsSummary(ByVal excelFilePath As String) As Boolean
        Dim db As CvExcelDatabase = Nothing
        Dim prgDsp As IProgressDisplayer = Me.GetService(Of IProgressDisplayer)()

        Try
            db = New CvExcelDatabase(excelFilePath)

            db.HasHeaderRow = False
            db.OpenExcelConnection()

            Dim oCellA As CvExcelCellContent = Nothing
            Dim oCellC As CvExcelCellContent = Nothing

            prgDsp.Message = "Saving video accessed summary..."
            ' Save the video accessed summary to Statistics sheet
            oCellA = New CvExcelCellContent
            With oCellA
                .ColumnNumber = 2
                .Content = CStr(CvConstants.CV_USAGE_REPORT_STATISTICS_SUMMARY_VIDEO_ACCESSED)
            End With

            oCellC = New CvExcelCellContent
            With oCellC
                .ColumnNumber = 2
                ' The accessed count is the number of record requests of this type, not a sum of
                ' per-record access counts.
                .Content = CvRequestDataAccess.GetRecordRequestList(DetailRequests.Video).Count
            End With

            db.SaveStatistiscInfo("StatisticsSummary", oCellA, oCellC)
            'End of saving video accessed summary


            prgDsp.Message = "Saving video chapter downloaded summary..."
            ' Save the video chapter downloaded summary to Statistics sheet
            oCellA = New CvExcelCellContent
            With oCellA
                .ColumnNumber = 2
                .Content = CStr(CvConstants.CV_USAGE_REPORT_STATISTICS_SUMMARY_VIDEO_CHAPTER_DOWNLOADED)
            End With

            oCellC = New CvExcelCellContent
            With oCellC
                .ColumnNumber = 2
                ' Chapter downloads add two sources: binary requests for video chapters plus
                ' discovery binary requests. For example, 7 + 3 puts 10 in the cell. The audio,
                ' image and learning object rows below use the binary list alone.
                .Content = CvRequestDataAccess.GetBinaryRequest(BinaryRequests.VideoChapter).Count + _
                           CvRequestDataAccess.GetDiscoveryBinaryRequest().Count
            End With

            db.SaveStatistiscInfo("StatisticsSummary", oCellA, oCellC)
            'End of saving video chapter downloaded summary


            prgDsp.Message = "Saving distinct video chapter downloaded summary..."
            ' Save the distinct video chapter downloaded summary to Statistics sheet
            oCellA = New CvExcelCellContent
            With oCellA
                .ColumnNumber = 2
                .Content = CStr(CvConstants.CV_USAGE_REPORT_STATISTICS_SUMMARY_DISTINCT_VIDEO_CHAPTER_DOWNLOADED)
            End With

            oCellC = New CvExcelCellContent
            With oCellC
                .ColumnNumber = 2
                ' The distinct rows use the Count of GetAttachedFileRequest for the same type,
                ' while the plain downloaded rows use GetBinaryRequest. The same pairing repeats
                ' for audio, image and learning object items.
                .Content = CvRequestDataAccess.GetAttachedFileRequest(BinaryRequests.VideoChapter).Count
            End With

            db.SaveStatistiscInfo("StatisticsSummary", oCellA, oCellC)
            'End of distinct saving video chapter downloaded summary


            prgDsp.Message = "Saving audio accessed summary..."
            ' Save the audio accessed summary to Statistics sheet
            oCellA = New CvExcelCellContent
            With oCellA
                .ColumnNumber = 2
                .Content = CStr(CvConstants.CV_USAGE_REPORT_STATISTICS_SUMMARY_AUDIO_ACCESSED)
            End With

            oCellC = New CvExcelCellContent
            With oCellC
                .ColumnNumber = 2
                .Content = CvRequestDataAccess.GetRecordRequestList(DetailRequests.Audio).Count
            End With

            db.SaveStatistiscInfo("StatisticsSummary", oCellA, oCellC)
            'End of saving audio accessed summary


            prgDsp.Message = "Saving audio chapter downloaded summary..."
            ' Save the audio chapter downloaded summary to Statistics sheet
            oCellA = New CvExcelCellContent
            With oCellA
                .ColumnNumber = 2
                .Content = CStr(CvConstants.CV_USAGE_REPORT_STATISTICS_SUMMARY_AUDIO_CHAPTER_DOWNLOADED)
            End With

            oCellC = New CvExcelCellContent
            With oCellC
                .ColumnNumber = 2
                .Content = CvRequestDataAccess.GetBinaryRequest(BinaryRequests.AudioChapter).Count
            End With

            db.SaveStatistiscInfo("StatisticsSummary", oCellA, oCellC)
            'End of saving audio chapter downloaded summary


            prgDsp.Message = "Saving distinct audio chapter downloaded summary..."
            ' Save the distinct audio chapter downloaded summary to Statistics sheet
            oCellA = New CvExcelCellContent
            With oCellA
                .ColumnNumber = 2
                .Content = CStr(CvConstants.CV_USAGE_REPORT_STATISTICS_SUMMARY_DISTINCT_AUDIO_CHAPTER_DOWNLOADED)
            End With

            oCellC = New CvExcelCellContent
            With oCellC
                .ColumnNumber = 2
                .Content = CvRequestDataAccess.GetAttachedFileRequest(BinaryRequests.AudioChapter).Count
            End With

            db.SaveStatistiscInfo("StatisticsSummary", oCellA, oCellC)
            'End of distinct saving audio chapter downloaded summary


            prgDsp.Message = "Saving image collection accessed summary..."
            ' Save the image collection accessed summary to Statistics sheet
            oCellA = New CvExcelCellContent
            With oCellA
                .ColumnNumber = 2
                .Content = CStr(CvConstants.CV_USAGE_REPORT_STATISTICS_SUMMARY_IMAGE_COLLECTION_ACCESSED)
            End With

            oCellC = New CvExcelCellContent
            With oCellC
                .ColumnNumber = 2
                .Content = CvRequestDataAccess.GetRecordRequestList(DetailRequests.ImageCollection).Count
            End With

            db.SaveStatistiscInfo("StatisticsSummary", oCellA, oCellC)
            ' End of saving image collection accessed summary


            prgDsp.Message = "Saving image collection item downloaded summary..."
            ' Save the image collection item downloaded summary to Statistics sheet
            oCellA = New CvExcelCellContent
            With oCellA
                .ColumnNumber = 2
                .Content = CStr(CvConstants.CV_USAGE_REPORT_STATISTICS_SUMMARY_IMAGE_COLLECTION_ITEM_DOWNLOADED)
            End With

            oCellC = New CvExcelCellContent
            With oCellC
                .ColumnNumber = 2
                .Content = CvRequestDataAccess.GetBinaryRequest(BinaryRequests.ImageFile).Count
            End With

            db.SaveStatistiscInfo("StatisticsSummary", oCellA, oCellC)
            ' End of saving image collection item downloaded summary


            prgDsp.Message = "Saving distinct image collection item downloaded summary..."
            ' Save the distinct image collection item downloaded summary to Statistics sheet
            oCellA = New CvExcelCellContent
            With oCellA
                .ColumnNumber = 2
                .Content = CStr(CvConstants.CV_USAGE_REPORT_STATISTICS_SUMMARY_DISTINCT_IMAGE_COLLECTION_ITEM_DOWNLOADED)
            End With

            oCellC = New CvExcelCellContent
            With oCellC
                .ColumnNumber = 2
                .Content = CvRequestDataAccess.GetAttachedFileRequest(BinaryRequests.ImageFile).Count
            End With

            db.SaveStatistiscInfo("StatisticsSummary", oCellA, oCellC)
            ' End of distinct image collection item downloaded summary


            prgDsp.Message = "Saving learning object accessed summary..."
            ' Save the learning object accessed summary to Statistics sheet
            oCellA = New CvExcelCellContent
            With oCellA
                .ColumnNumber = 2
                .Content = CStr(CvConstants.CV_USAGE_REPORT_STATISTICS_SUMMARY_LEARNING_OBJECT_ACCESSED)
            End With

            oCellC = New CvExcelCellContent
            With oCellC
                .ColumnNumber = 2
                .Content = CvRequestDataAccess.GetRecordRequestList(DetailRequests.LearningObject).Count
            End With

            db.SaveStatistiscInfo("StatisticsSummary", oCellA, oCellC)
            ' End of saving learning object accessed summary


            prgDsp.Message = "Saving learning object item downloaded summary..."
            ' Save the learning object item downloaded summary to Statistics sheet
            oCellA = New CvExcelCellContent
            With oCellA
                .ColumnNumber = 2
                .Content = CStr(CvConstants.CV_USAGE_REPORT_STATISTICS_SUMMARY_LEARNING_OBJECT_ITEM_DOWNLOADED)
            End With

            oCellC = New CvExcelCellContent
            With oCellC
                .ColumnNumber = 2
                .Content = CvRequestDataAccess.GetBinaryRequest(BinaryRequests.LearningObjectFile).Count
            End With

            db.SaveStatistiscInfo("StatisticsSummary", oCellA, oCellC)
            ' End of saving learning object item downloaded summary


            prgDsp.Message = "Saving distinct learning object item downloaded summary..."
            ' Save the distinct learning object item downloaded summary to Statistics sheet
            oCellA = New CvExcelCellContent
            With oCellA
                .ColumnNumber = 2
                .Content = CStr(CvConstants.CV_USAGE_REPORT_STATISTICS_SUMMARY_DISTINCT_LEARNING_OBJECT_ITEM_DOWNLOADED)
            End With

            oCellC = New CvExcelCellContent
            With oCellC
                .ColumnNumber = 2
                .Content = CvRequestDataAccess.GetAttachedFileRequest(BinaryRequests.LearningObjectFile).Count
            End With

            db.SaveStatistiscInfo("StatisticsSummary", oCellA, oCellC)
            ' End of distinct saving learning object item downloaded summary


            prgDsp.Message = "Saving lesson accessed summary..."
            ' Save the lesson accessed summary
            oCellA = New CvExcelCellContent
            With oCellA
                .ColumnNumber = 2
                .Content = CStr(CvConstants.CV_USAGE_REPORT_STATISTICS_SUMMARY_LESSON_ACCESSED)
            End With

            oCellC = New CvExcelCellContent
            With oCellC
                .ColumnNumber = 2
                .Content = CvRequestDataAccess.GetLessonDetailRequestList().Count
            End With

            db.SaveStatistiscInfo("StatisticsSummary", oCellA, oCellC)
            ' End of saving lesson accessed summary


            prgDsp.Message = "Saving resource accessed summary..."
            ' Save the resource accessed summary
            oCellA = New CvExcelCellContent
            With oCellA
                .ColumnNumber = 2
                .Content = CStr(CvConstants.CV_USAGE_REPORT_STATISTICS_SUMMARY_RESOURCE_DOWNLOADED)
            End With

            oCellC = New CvExcelCellContent
            With oCellC
                .ColumnNumber = 2
                .Content = CvRequestDataAccess.GetBinaryRequest(BinaryRequests.ResourceFile).Count
            End With

            db.SaveStatistiscInfo("StatisticsSummary", oCellA, oCellC)
            ' End of saving resource accessed summary


            prgDsp.Message = "Saving library search summary..."
            ' Save the library search summary
            oCellA = New CvExcelCellContent
            With oCellA
                .ColumnNumber = 2
                .Content = CStr(CvConstants.CV_USAGE_REPORT_STATISTICS_SUMMARY_LIBRARY_SEARCH)
            End With

            oCellC = New CvExcelCellContent
            With oCellC
                .ColumnNumber = 2
                ' Library searches combine both search kinds; 4 advanced and 6 normal searches,
                ' for example, write 10.
                .Content = CvRequestDataAccess.GetSearchRequest(SearchRequests.AdvanceSearch).Count + _
                           CvRequestDataAccess.GetSearchRequest(SearchRequests.Normal).Count
            End With

            db.SaveStatistiscInfo("StatisticsSummary", oCellA, oCellC)
            ' End of saving library search summary

            db.CloseExcelConnection()

            prgDsp.Message = "Summary saved."
            Return True
        Catch ex As System.Threading.ThreadAbortException
            ' A thread abort also ends with False here, instead of being rethrown as in the other
            ' writers.
            Return False
        Catch ex As Exception
            Log.LoggerManager(Of CvLogger).RecordMessage(ex, "Error occurred while saving statistics summary info.", _
                "{4CA2CCF7-5A9B-42fb-82C4-415CEB0D4C7F}")

            Return False
        Finally
            If Not db Is Nothing Then
                db.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Writes one row per record to the named range. Cell C carries the record title and its access
    ''' count, and a header cell A is sent with the first row only. For three records the calls are
    ''' (header, first), (Nothing, second), (Nothing, third).
    ''' </summary>
    Private Sub SaveStatisticsRecordAccess(ByVal excelFilePath As String, ByVal requestType As DetailRequests, ByVal rangeName As String)
        Dim firstOne As Boolean = False
        Dim db As CvExcelDatabase = Nothing
        Dim recDataInfo As List(Of CvRequestDataAccess.RecordRequestInfo) = Nothing

        Try
            ' The record data is fetched before the workbook is opened.
            recDataInfo = CvRequestDataAccess.GetRecordRequestInfoList(requestType)

            db = New CvExcelDatabase(excelFilePath)

            db.HasHeaderRow = False
            db.OpenExcelConnection()

            Dim oCellA As CvExcelStatisticsCells = Nothing
            Dim oCellC As CvExcelStatisticsCells = Nothing

            For Each info As CvRequestDataAccess.RecordRequestInfo In recDataInfo
                If Not firstOne Then
                    oCellA = New CvExcelStatisticsCells
                    With oCellA
                        .Title = "{3623A0F6-FA29-475e-A000-EEC06B1F1450}"
                        .AccessCount = 0
                    End With

                    firstOne = True
                Else
                    ' Later rows pass Nothing for cell A, so the header is sent only once.
                    oCellA = Nothing
                End If

                'Save the record title
                oCellC = New CvExcelStatisticsCells
                With oCellC
                    .Title = info.Record.Title
                    .AccessCount = info.AccessCount
                End With

                ' Calls are made in the order GetRecordRequestInfoList returns the records.
                db.SaveStatistiscInfo(rangeName, oCellA, oCellC)
                'End of saving record title
            Next

            ' An empty list still produces one call: the header with a blank title and a zero
            ' count. This writes the header even when nothing was accessed.
            If Not (firstOne) Then
                oCellA = New CvExcelStatisticsCells
                With oCellA
                    .Title = "{3623A0F6-FA29-475e-A000-EEC06B1F1450}"
                    .AccessCount = 0
                End With

                oCellC = New CvExcelStatisticsCells
                With oCellC
                    .Title = String.Empty
                    .AccessCount = 0
                End With

                db.SaveStatistiscInfo(rangeName, oCellA, oCellC)
            End If

            db.CloseExcelConnection()
        Catch ex As System.Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception

        Finally
            ' Exceptions other than thread aborts end in the empty Catch above, so they are
            ' neither logged nor passed to the caller. Either way, the database is disposed here.
            If Not db Is Nothing Then
                db.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Sends video records to the StatisticsVideoAccess range. The audio, image collection and
    ''' learning object versions below differ only in request type, range name and log text.
    ''' </summary>
    Private Sub SaveStatisticsVideoAccess(ByVal excelFilePath As String)
        Try
            ' Save of the video access statistics
            SaveStatisticsRecordAccess(excelFilePath, DetailRequests.Video, "StatisticsVideoAccess")
            ' End of saving the video access statistics
        Catch ex As System.Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            Log.LoggerManager(Of CvLogger).RecordMessage(ex, "Error occurred while saving video access statistics info.", _
                "{F37C288F-0D76-45aa-8A08-8DFCA1221DA1}")
        End Try
    End Sub

    Private Sub SaveStatisticsAudioAccess(ByVal excelFilePath As String)
        Try
            ' Save of the audio access statistics
            SaveStatisticsRecordAccess(excelFilePath, DetailRequests.Audio, "StatisticsAudioAccess")
            ' End of saving the audio access statistics
        Catch ex As System.Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            Log.LoggerManager(Of CvLogger).RecordMessage(ex, "Error occurred while saving audio access statistics info.", _
                "{2EAD2B5A-EB08-4022-BA99-3E0890E729A1}")
        End Try
    End Sub

    Private Sub SaveStatisticsImageCollectionAccess(ByVal excelFilePath As String)
        Try
            ' Save of the image collection access statistics
            SaveStatisticsRecordAccess(excelFilePath, DetailRequests.ImageCollection, "StatisticsImageCollectionAccess")
            ' End of saving the image collection access statistics
        Catch ex As System.Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            Log.LoggerManager(Of CvLogger).RecordMessage(ex, "Error occurred while saving image collection access statistics info.", _
                "{13335B02-003A-47f3-ACF9-A2DE1F1D2EE6}")
        End Try
    End Sub

    Private Sub SaveStatisticsLearningObjectAccess(ByVal excelFilePath As String)
        Try
            ' Save of the learning object access statistics
            SaveStatisticsRecordAccess(excelFilePath, DetailRequests.LearningObject, "StatisticsLearningObjectAccess")
            ' End of saving the learning object access statistics
        Catch ex As System.Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            Log.LoggerManager(Of CvLogger).RecordMessage(ex, "Error occurred while saving learning object access statistics info.", _
                "{DE019594-6759-4280-8643-12947E5C2086}")
        End Try
    End Sub

    ''' <summary>
    ''' Wraps the statistics pass so Run gets a plain success flag. On an ordinary exception it sets
    ''' the failure progress text, logs, raises OnProcedureAborted with a user-facing message and
    ''' returns False, which makes Run stop before the copy. Thread aborts are rethrown.
    ''' </summary>
    Private Function SaveRequestLog(ByVal excelFilePath As String) As Boolean
        Dim prgDsp As IProgressDisplayer = Me.GetService(Of IProgressDisplayer)()

        Try
            SaveStatisticsInfo(excelFilePath)

            Return True
        Catch ex As System.Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            Dim args As CvEventArgs

            prgDsp.Message = "Export process failed."

            Log.LoggerManager(Of CvLogger).RecordMessage(ex, "Error occurred while saving the request log data.", _
                "{4F375F5B-3332-4434-977C-0573DFC4AE45}")

            args = New CvEventArgs
            args.Exception = ex
            args.Message = "ElvaRia Usage Report encountered an error while saving the report to file." & vbNewLine & vbNewLine & _
                            "Please restart the program and try again later." & vbNewLine & vbNewLine & _
                            "If the problem remains please contact ElvaRia Support."

            OnProcedureAborted(args)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends each of the five detail request types to its own range through SaveDetailRequest,
    ''' using one connection per type. Each call logs its own failure, so one failing type does not
    ''' stop the rest.
    ''' </summary>
    Private Sub SaveAllDetailRequest(ByVal excelFilePath As String)
        SaveDetailRequest(excelFilePath, DetailRequests.Video, "RequestVideoDetails")
        SaveDetailRequest(excelFilePath, DetailRequests.Audio, "RequestAudioDetails")
        SaveDetailRequest(excelFilePath, DetailRequests.ImageCollection, "RequestImageCollectionDetails")
        SaveDetailRequest(excelFilePath, DetailRequests.LearningObject, "RequestLearningObjectDetails")
        SaveDetailRequest(excelFilePath, DetailRequests.Lesson, "RequestLessonDetails")
    End Sub

    ''' <summary>
    ''' Follows the same pattern for the four binary request types. SaveBinaryRequest rethrows only
    ''' thread aborts, so this returns True whenever it finishes.
    ''' </summary>
    Private Function SaveAllBinaryRequest(ByVal excelFilePath As String) As Boolean
        SaveBinaryRequest(excelFilePath, BinaryRequests.VideoChapter, "RequestVideoChapterBinary")
        SaveBinaryRequest(excelFilePath, BinaryRequests.AudioChapter, "RequestAudioChapterBinary")
        SaveBinaryRequest(excelFilePath, BinaryRequests.ImageFile, "RequestImageBinary")
        SaveBinaryRequest(excelFilePath, BinaryRequests.LearningObjectFile, "RequestLearningObjectBinary")

        Return True
    End Function

    ''' <summary>
    ''' Both search kinds go to the one RequestSearch range, normal searches first and advanced
    ''' second. This handler only sees exceptions that escape SaveSearchRequest, which logs
    ''' everything except thread aborts.
    ''' </summary>
    Private Function SaveAllSearchRequest(ByVal excelFilePath As String) As Boolean
        Try
            SaveSearchRequest(excelFilePath, SearchRequests.Normal, "RequestSearch")
            SaveSearchRequest(excelFilePath, SearchRequests.AdvanceSearch, "RequestSearch")

            Return True
        Catch ex As System.Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            Log.LoggerManager(Of CvLogger).RecordMessage(ex, "Error occurred while saving all of search request data.", _
                "{48BA7586-2115-4eef-8F2E-0C669AF51F41}")

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection on the workbook inside Using, so it is disposed even when the save
    ''' throws, then passes the list and range name to SaveDetailsRequestInfo. Failures are logged
    ''' with the type and range in the message and are not rethrown.
    ''' </summary>
    Private Sub SaveDetailRequest(ByVal excelFilePath As String, ByVal requestType As DetailRequests, _
        ByVal rangeName As String)

        Dim request As List(Of CvDetailRequest) = Nothing

        Try
            Using xdb As New CvExcelDatabase(excelFilePath)
                xdb.OpenExcelConnection()
                xdb.SaveDetailsRequestInfo(rangeName, request)
            End Using
        Catch ex As System.Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            Log.LoggerManager(Of CvLogger).RecordMessage(ex, _
                String.Format("Error occurred while saving detail request data. Type: {0}; Range: {1}", requestType, rangeName), _
                "{80C2E8BE-72BC-4e0e-89AB-68DC482E9D54}")
        End Try
    End Sub

    ''' <summary>
    ''' Fetches the list before opening the workbook, so a data-access failure never opens a
    ''' connection. The log text names both inputs, for example "Type: VideoChapter; Range:
    ''' RequestVideoChapterBinary", since String.Format renders an enum by its member name.
    ''' </summary>
    Private Sub SaveBinaryRequest(ByVal excelFilePath As String, ByVal requestType As BinaryRequests, _
        ByVal rangeName As String)

        Dim request As List(Of CvBinaryRequest) = Nothing

        Try
            request = CvRequestDataAccess.GetBinaryRequest(requestType)

            Using xdb As New CvExcelDatabase(excelFilePath)
                xdb.OpenExcelConnection()
                xdb.SaveBinaryRequestInfo(rangeName, request)
            End Using
        Catch ex As System.Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            Log.LoggerManager(Of CvLogger).RecordMessage(ex, _
                String.Format("Error occurred while saving binary request data. Type: {0}; Range: {1}", requestType, rangeName), _
                "{9BE07DB9-1B5B-4345-8D55-6590144FE9E7}")
        End Try
    End Sub

    ''' <summary>
    ''' Has the same shape as SaveBinaryRequest, but for search requests. Both search kinds share
    ''' one range name, so the Type part of the log text is what tells them apart.
    ''' </summary>
    Private Sub SaveSearchRequest(ByVal excelFilePath As String, ByVal requestType As SearchRequests, _
        ByVal rangeName As String)

        Dim request As List(Of CvSearchRequest) = Nothing

        Try
            request = CvRequestDataAccess.GetSearchRequest(requestType)

            Using xdb As New CvExcelDatabase(excelFilePath)
                xdb.OpenExcelConnection()
                xdb.SaveSearchRequestInfo(rangeName, request)
            End Using
        Catch ex As System.Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            Log.LoggerManager(Of CvLogger).RecordMessage(ex, _
                String.Format("Error occurred while saving search request data. Type: {0}; Range: {1}", requestType, rangeName), _
                "{514950F4-C883-43c1-9F30-8C7BEDCBF476}")
        End Try
    End Sub


    ''' <summary>
    ''' Copies the filled temp workbook to destExcelFilePath and returns True. On failure it sets
    ''' the progress text, logs, raises OnProcedureAborted with a user-facing message and returns
    ''' False. Thread aborts are rethrown.
    ''' </summary>
    Private Function SaveToDesFile(ByVal lpExcelPath As String) As Boolean
        Dim prgDsp As IProgressDisplayer = Me.GetService(Of IProgressDisplayer)()

        Try
            ' File.Copy without the overwrite flag throws when the target exists, so an existing
            ' file is removed first. Its attributes are reset to Normal because File.Delete
            ' refuses read-only files.
            If System.IO.File.Exists(destExcelFilePath) Then
                'Delete the file before do copy
                System.IO.File.SetAttributes(destExcelFilePath, IO.FileAttributes.Normal)
                System.IO.File.Delete(destExcelFilePath)
            End If

            'Copy temporary file to its final destination
            System.IO.File.Copy(lpExcelPath, destExcelFilePath)

            Return True
        Catch ex As System.Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            Dim args As CvEventArgs

            ' Run only sees the False result, so the failure text and the abort notification must
            ' be produced here.
            prgDsp.Message = "Export process failed."

            Log.LoggerManager(Of CvLogger).RecordMessage(ex, "Error occurred while saving the request log data.", _
                "{4F375F5B-3332-4434-977C-0573DFC4AE45}")

            args = New CvEventArgs
            args.Exception = ex
            args.Message = "ElvaRia Usage Report encountered an error while saving the report to file." & _
                           vbNewLine & vbNewLine & _
                           "Please restart the program and try again later." & _
                           vbNewLine & vbNewLine & _
                           "If problem reminds please contact ElvaRia staff."

            OnProcedureAborted(args)

            Return False
        End Try
    End Function

End Class
