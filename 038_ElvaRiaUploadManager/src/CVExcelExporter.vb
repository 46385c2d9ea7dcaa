' Exports video link lists from the library database into Excel workbooks by copying an embedded
' .xls template to disk and then writing rows into it through the Jet OLE DB provider. Each export
' fills the shared typed dataset first (categories, then videos chosen by a HomeStatus bit and a
' link filter), then extracts the template, then points the shared connection at the extracted
' file and writes one row per video. The first video overwrites the template's placeholder row and
' every later video is inserted after it. The home export throws on failure, while the wireless
' exports log the problem and return an empty string. The cache-server variant builds both links
' from a server address and the video ID instead of using the stored links.
Imports System.IO
Imports System.Data.OleDb
Imports System.Data.Common
Imports System.Threading

Imports ElvaRia.Upload.Components
Imports ElvaRiaPackageUtil

''' <summary>
''' Holds one dataset and one OLE DB connection that every export method reuses, so one instance
''' should run one export at a time; Dispose closes the connection left from the last export.
''' </summary>
Public Class CvExcelExporter
    Implements IDisposable

    ' ##################################################################################################################################
    ' Private Consts
    ' ##################################################################################################################################
    Private Const MAX_WRITE_BUFFER_SIZE As Int32 = 4 * 1024 * 1024
    ''' <summary>
    ''' Resolved at run time as "ElvaRia.Upload.Manager." plus this name, which must match the
    ''' embedded resource exactly.
    ''' </summary>
    Private Const EXCEL_TEMPLET_RESOURCE_NAME As String = "ElvaRiaHomeVideosLinksSummary.xls"

    ''' <summary>
    ''' Embedded workbook used by every wireless export; it gets the same "ElvaRia.Upload.Manager."
    ''' prefix as the home template when resolved.
    ''' </summary>
    Private Const WIRELESS_EXCEL_TEMPLATE_RESOURCE_NAME As String = "ElvaRiaWirelessVideosLinksSummary.xls"
    ''' <summary>
    ''' Text of the wireless template's placeholder row; the wireless UPDATE statements match this
    ''' same text as a literal, so the two must be changed together.
    ''' </summary>
    Private Const WIRELESS_EXCEL_TEMPLATE_FIRST_ROW As String = "No Available Videos Found"
    ''' <summary>
    ''' File name prefix used only when a wireless export is written to a generated temp path.
    ''' </summary>
    Private Const WIRELESS_EXCEL_FILES_PREFIX As String = "ElvaRiaWirelessLinks_"

    ' ##################################################################################################################################
    ' Private variables
    ' ##################################################################################################################################
    Private blIsDisposed As Boolean

    Private blIsWirelessExporter As Boolean

    ''' <summary>
    ''' Full path of the workbook the connection currently points at, or empty until DataSource is
    ''' first set; used in log messages.
    ''' </summary>
    Private cntDataSource As String
    ''' <summary>
    ''' Shared typed dataset that the list builders fill and the writers read; each load clears its
    ''' tables first, so it only ever holds the most recent query's rows.
    ''' </summary>
    Private cntLibDs As ElvaRiaVideo
    ''' <summary>
    ''' Jet connection to the current workbook; it is replaced whenever DataSource is set and is
    ''' opened only while a writer runs.
    ''' </summary>
    Private cntDataConn As OleDbConnection

    ''' <summary>
    ''' Setting this is the only way the connection is created; it builds the connection but does
    ''' not open it, so callers must Open it and close it when done.
    ''' </summary>
    Private Property DataSource() As String
        Get
            Return cntDataSource
        End Get
        Set(ByVal value As String)
            ' The path must name an existing file, because Jet opens an existing workbook here
            ' rather than creating one; a missing file raises FileNotFoundException and leaves the
            ' old connection and path unchanged.
            Dim strConnection As String = ""
            Dim fiFile As FileInfo = Nothing
            fiFile = New FileInfo(value)
            If fiFile.Exists Then
                cntDataSource = fiFile.FullName
                ' "Excel 8.0" selects the .xls format and HDR=YES makes the first sheet row the
                ' column names, which is why the SQL below can refer to [Title], [Simple Link] and
                ' the other columns by name.
                strConnection = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + fiFile.FullName + ";Extended Properties=""Excel 8.0;HDR=YES;"""
                Try
                    ' The previous connection is closed and disposed before being replaced, so
                    ' repeated exports on one instance do not leave connections open; a failure
                    ' here is only logged and the new connection is still built.
                    If cntDataConn IsNot Nothing Then
                        cntDataConn.Close()
                        cntDataConn.Dispose()
                    End If
                Catch ex As Exception
                    Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, "Error occurred while disconnecting the data connection.", "{3E3E65DC-6BDF-4f87-A98A-17585A576F8C}")
                End Try
                cntDataConn = New OleDbConnection(strConnection)
            Else
                Throw New FileNotFoundException("Cannot find file. File: " + value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Any failure in setup is only logged, so a caller can receive an instance whose dataset was
    ''' never created; the wireless writers check for that and return False.
    ''' </summary>
    Public Sub New()
        Try
            Me.blIsDisposed = False
            Me.cntDataSource = String.Empty
            Me.cntLibDs = New ElvaRiaVideo
            ' Just to make sure there is no System.OutOfMemory due to the size of the dataset.
            Me.cntLibDs.EnforceConstraints = False
            ' The connection stays Nothing until DataSource is first set; Dispose and the writers'
            ' Finally blocks check for Nothing before closing it.
            Me.cntDataConn = Nothing
        Catch ex As Exception
            Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, "Error occurred while initializing the ExcelExporter.", "{263CA80E-31C9-413b-B2D5-E424F7F42465}")
        End Try
    End Sub

    ''' <summary>
    ''' Standard dispose pattern: the real work is in the overload, and finalization is suppressed
    ''' because the connection has already been released.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Only the connection is released here; errors from Close or Dispose are logged rather than
    ''' thrown, so Dispose never fails for the caller.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.blIsDisposed Then
            If disposing Then
                Me.blIsDisposed = True
            End If
            Try
                If cntDataConn IsNot Nothing Then
                    cntDataConn.Close()
                    cntDataConn.Dispose()
                End If
            Catch ex As Exception
                Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, "Error occurred while releasing the data connection. Data Source: " + cntDataSource, "{652137C2-A13F-496d-844A-08DA498835DC}")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Builds a timestamped .xls path in the temp folder; trimming the trailing separator before
    ''' adding one avoids a doubled separator. The timestamp has one-second resolution, so two calls
    ''' within the same second return the same path, and the template extraction then overwrites
    ''' that file.
    ''' </summary>
    Public Shared Function GenerateTempExcelFilePath() As String
        Return Path.GetTempPath().TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar + "ElvaRiaOnlineUrl_" + Date.Now.ToString("yyyyMMddHHmmss") + ".xls"
    End Function

    ''' <summary>
    ''' Produces the home link workbook at the given path and reports every failure by throwing.
    ''' Steps must run in this order: the link update and the load read the database, the template
    ''' must exist on disk before Jet can open it, and the writer needs the loaded rows.
    ''' </summary>
    Public Sub ExportHomeLinksToExcel(ByVal targetFilePath As String)
        Dim cntCvState As CvState = CvState.GetCurrentState()
        Dim strDatabaseFilePath As String = cntCvState.DatabaseFilePath
        ' The current state's database file must exist before anything is touched; an empty or
        ' missing path stops the export before the target file is created.
        If (String.IsNullOrEmpty(strDatabaseFilePath) OrElse Not File.Exists(strDatabaseFilePath)) Then
            Throw New FileNotFoundException(String.Format("Cannot find database path while trying to generate the home link list. File: {0}", strDatabaseFilePath))
        End If

        ' Update version 1.0 links to version 2.0 links
        Me.UpdateLinksFromV1ToV2()

        ' Refills the shared dataset, replacing rows from any earlier export on this instance.
        Me.LoadHomeLinkList()
        ' Writes the template to the target path, overwriting any existing file there.
        Me.ExtractExcelTemplete(targetFilePath)
        ' Checked because DataSource would otherwise throw FileNotFoundException later with a less
        ' specific message.
        If Not File.Exists(targetFilePath) Then
            Throw New Exception("Cannot find the Excel template file. Export to Excel fails.")
        End If

        ' Any exception from the writer has already been logged there and is rethrown, so the
        ' caller sees it.
        Me.WriteDataToExcelFile(targetFilePath)
    End Sub

    ''' <summary>
    ''' The updater works on the current state's database file and is disposed as soon as the update
    ''' returns.
    ''' </summary>
    Private Sub UpdateLinksFromV1ToV2()
        Dim cntCvState As CvState = CvState.GetCurrentState()

        Using cntLinkUpdater As Components.Controller.Database.LinkUpdater = New Components.Controller.Database.LinkUpdater(cntCvState.DatabaseFilePath)
            cntLinkUpdater.UpdateLinksFromVersion1ToVersion2()
        End Using
    End Sub

    ''' <summary>
    ''' Categories are loaded before videos because each written row reads its category title
    ''' through the video's CV_CategoriesRow, which looks up the parent category in this same
    ''' dataset.
    ''' </summary>
    Private Sub LoadHomeLinkList()
        Dim strDatabaseFilePath As String = CvState.GetCurrentState.DatabaseFilePath

        Using cntDb As Database = New Database(strDatabaseFilePath)
            Dim strSQL As String = Nothing

            ' load categories
            strSQL = "SELECT * FROM CV_Categories ORDER BY ID ASC"
            cntLibDs.CV_Categories.Clear()
            ' Clearing first matters because Fill adds rows to a table that already holds data
            ' from an earlier export.
            cntDb.Fill(cntLibDs, cntLibDs.CV_Categories.TableName, strSQL)

            ' load videos
            strSQL = "SELECT B.* FROM CV_Categories A, CV_Videos B WHERE A.ID = B.CategoryID AND ((B.HomeURL IS NOT NULL AND B.HomeURL <> '') OR (B.HomeEmbeddedLink IS NOT NULL AND B.HomeEmbeddedLink <> '')) AND ((B.HomeStatus \ {0}) MOD 2) = 1 "
            ' Jet's backslash is integer division, so "(HomeStatus \ 1) MOD 2 = 1" keeps videos
            ' whose lowest status bit is set: a status of 5 gives 5 MOD 2 = 1 and is kept, while 4
            ' gives 0 and is dropped. A video also needs a non-empty HomeURL or HomeEmbeddedLink,
            ' and the join drops videos whose CategoryID matches no category.
            strSQL = String.Format(strSQL, 1)
            cntLibDs.CV_Videos.Clear()
            cntDb.Fill(cntLibDs, cntLibDs.CV_Videos.TableName, strSQL)
        End Using
    End Sub

    ''' <summary>
    ''' Copies the embedded home template byte for byte to the target path; a missing resource
    ''' throws before any file is created.
    ''' </summary>
    Private Sub ExtractExcelTemplete(ByVal targetFilePath As String)
        Dim count As Int32 = 0
        ' In Visual Basic, New Byte(n) allocates n + 1 bytes, so each Read of
        ' MAX_WRITE_BUFFER_SIZE bytes always fits in the buffer.
        Dim buffer() As Byte = New Byte(MAX_WRITE_BUFFER_SIZE) {}
        Dim executingAssembly As System.Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
        Dim resName As String = "ElvaRia.Upload.Manager." + EXCEL_TEMPLET_RESOURCE_NAME
        Using resStream As Stream = executingAssembly.GetManifestResourceStream(resName)
            If (resStream Is Nothing) Then
                Throw New Exception("Cannot get templet resource.")
            End If

            ' FileMode.Create truncates an existing file, so stale rows from an earlier export
            ' never survive into the new workbook.
            Using targetStream As FileStream = New FileStream(targetFilePath, System.IO.FileMode.Create)
                ' Read may return fewer bytes than requested, so the loop runs until it returns 0;
                ' the final Write of 0 bytes has no effect.
                Do
                    count = resStream.Read(buffer, 0, MAX_WRITE_BUFFER_SIZE)
                    targetStream.Write(buffer, 0, count)
                Loop While count > 0
            End Using

        End Using
    End Sub

    ''' <summary>
    ''' Writes the loaded videos into the extracted workbook through Jet SQL. One row failing is
    ''' logged and skipped, but failing to set the data source or open the connection is logged and
    ''' rethrown; the connection is closed on every path.
    ''' </summary>
    Private Sub WriteDataToExcelFile(ByVal targetFilePath As String)
        Try
            ' there is a bug coming from the driver version to write to the excell file.
            ' [not working]"Microsoft.Jet.OLEDB.4.0"
            ' [   working]"Microsoft.Jet.OLEDB.4.0.8813"
            ' upgrate the MDAC to 2.8 may solve the problem. Not tested yet.
            ' so we encoded the file into the resources work around the bug by using an empty excell file in the resources.
            Me.DataSource = targetFilePath

            Me.cntDataConn.Open()
            ' updating the first record.
            Dim blIsFirstRow As Boolean = True
            ' With no videos the loop body never runs, so the template's marker row stays as the
            ' only data row.
            For countVideos As Int32 = 0 To Me.cntLibDs.CV_Videos.Rows.Count - 1
                Dim insertCommandText As String = Nothing
                Dim videoRow As ElvaRiaVideo.CV_VideosRow = Nothing
                Try
                    videoRow = CType(Me.cntLibDs.CV_Videos.Rows(countVideos), ElvaRiaVideo.CV_VideosRow)
                    ' The first video overwrites the template's marker row instead of inserting a
                    ' new one, because Jet's Excel driver cannot delete rows and the marker row
                    ' would otherwise remain in the output. If this UPDATE throws, the flag stays
                    ' True and the next video tries the UPDATE again.
                    If blIsFirstRow Then
                        ' OLE DB binds parameters by position, not by name: each bracketed lp name
                        ' matches no sheet column, so Jet treats it as a parameter, and the
                        ' Parameters.Add calls must keep the same order as the placeholders. LIKE
                        ' with no wildcard acts as an exact match on the marker text.
                        insertCommandText = "UPDATE [ElvariaHomeVideoLinks$] SET [Title] = [lpVideoTitle], [Time] = [lpVideoDuration], [Year] = [lpProdYear], [Category] = [lpVideoCategory], [Simple Link] = [lpVideoSimpleLink], [Html Link] = [lpVideoEmbeddedLink] WHERE [Title] LIKE '{D9FA80ED-ADAC-43d1-BEE6-3D6632B13A6C}'"
                        Using oleDbCmd As OleDbCommand = New OleDbCommand(insertCommandText, cntDataConn)
                            oleDbCmd.Parameters.Add(New OleDbParameter("lpVideoTitle", videoRow.VideoTitle))
                            oleDbCmd.Parameters.Add(New OleDbParameter("lpVideoDuration", videoRow.Duration))
                            oleDbCmd.Parameters.Add(New OleDbParameter("lpProdYear", videoRow.ProdYear))
                            ' The category title comes from the parent category row in the
                            ' dataset; if that lookup fails, the exception is logged for this
                            ' video and the loop moves on.
                            oleDbCmd.Parameters.Add(New OleDbParameter("lpVideoCategory", videoRow.CV_CategoriesRow.CategoryTitle))
                            oleDbCmd.Parameters.Add(New OleDbParameter("lpVideoSimpleLink", videoRow.HomeURL))
                            oleDbCmd.Parameters.Add(New OleDbParameter("lpVideoEmbeddedLink", videoRow.HomeEmbeddedLink))
                            oleDbCmd.ExecuteNonQuery()
                        End Using
                        blIsFirstRow = False
                        ' Skips the INSERT so the first video is written only once.
                        Continue For
                    End If

                    ' Each later video becomes a new row appended below the existing data in the
                    ' worksheet named by the $ suffix.
                    insertCommandText = "INSERT INTO [ElvariaHomeVideoLinks$]([Title], [Time], [Year], [Category], [Simple Link], [Html Link]) VALUES([lpVideoTitle], [lpVideoDuration], [lpProdYear], [lpVideoCategory], [lpVideoSimpleLink], [lpVideoEmbeddedLink])"
                    Using oleDbCmd As OleDbCommand = New OleDbCommand(insertCommandText, cntDataConn)
                        oleDbCmd.Parameters.Add(New OleDbParameter("lpVideoTitle", videoRow.VideoTitle))
                        oleDbCmd.Parameters.Add(New OleDbParameter("lpVideoDuration", videoRow.Duration))
                        oleDbCmd.Parameters.Add(New OleDbParameter("lpProdYear", videoRow.ProdYear))
                        oleDbCmd.Parameters.Add(New OleDbParameter("lpVideoCategory", videoRow.CV_CategoriesRow.CategoryTitle))
                        oleDbCmd.Parameters.Add(New OleDbParameter("lpVideoSimpleLink", videoRow.HomeURL))
                        oleDbCmd.Parameters.Add(New OleDbParameter("lpVideoEmbeddedLink", videoRow.HomeEmbeddedLink))
                        oleDbCmd.ExecuteNonQuery()
                    End Using
                Catch tae As ThreadAbortException
                    Throw tae
                Catch ex As Exception
                    ' A single bad row is logged with its video ID and the export continues, so
                    ' the workbook can end up missing rows without the caller being told.
                    Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, "Error occurred while exporting home links to excel. Video ID: " + CStr(videoRow.ID), "{1F0922D0-AADB-4396-AD2B-DA990F5F21C1}")
                End Try
            Next
        Catch ex As Exception
            Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, String.Format("Error occurred while inserting data. Data Source: {0}", Me.cntDataSource), "{D163C5B7-5A31-4697-AA4A-E1D0FE610E9F}")
            ' Rethrows so ExportHomeLinksToExcel fails as a whole when the connection cannot be
            ' set up or opened.
            Throw ex
        Finally
            ' Closes the connection but keeps the object, so a later DataSource assignment can
            ' still dispose it.
            If Me.cntDataConn IsNot Nothing Then Me.cntDataConn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Adapter-based way to write the home list: it reads the marker row into an ExcelHomeLink
    ''' table, edits it and appends rows in memory, then sends every change to the sheet in one
    ''' Update. It returns False after logging when the marker read, the Update or anything else
    ''' fails; a row that fails to copy is only logged.
    ''' </summary>
    Private Function WriteDataToExcelFileEx(ByVal lpFilePath As String) As Boolean
        Dim blState As Boolean = True
        Dim blIsFirstRow As Boolean = True

        Dim strSqlCommand As String = String.Empty
        Dim dbDataAdapter As OleDbDataAdapter = Nothing
        Dim olHomeLinks As ExcelHomeLink = Nothing

        Try
            ' The adapter opens and closes the connection itself when it finds it closed, so no
            ' explicit Open is needed here.
            Me.DataSource = lpFilePath
            olHomeLinks = New ExcelHomeLink()
            Try
                ' Selects only the marker row, so after Fill the table holds either that row or
                ' nothing.
                strSqlCommand = "SELECT * FROM [" + olHomeLinks._ElvariaHomeVideoLinks_.TableName + "] WHERE [Title] LIKE '{D9FA80ED-ADAC-43d1-BEE6-3D6632B13A6C}' "

                dbDataAdapter = New OleDbDataAdapter(strSqlCommand, cntDataConn)
                ' Fill also sets up the table's columns from the sheet headers, which the row
                ' edits below depend on.
                dbDataAdapter.Fill(olHomeLinks, olHomeLinks._ElvariaHomeVideoLinks_.TableName)
            Catch ex As Exception
                Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, "Error occurred while getting the first row's info from the Excel templet.", "{67694C80-83E4-4a1b-8C12-D4D1CA296BFF}")
                Return False
            End Try

            ' Each video is copied into the in-memory table; nothing is written to the workbook
            ' until Update runs after the loop.
            For Each row As ElvaRiaVideo.CV_VideosRow In Me.cntLibDs.CV_Videos.Rows
                Dim olRow As ExcelHomeLink._ElvariaHomeVideoLinks_Row = Nothing
                Try
                    ' updating the first record.
                    If blIsFirstRow Then
                        ' Without a marker row there is nothing to overwrite, so the loop stops
                        ' and the later Update has no changes to send; the method still returns
                        ' True in that case.
                        If olHomeLinks._ElvariaHomeVideoLinks_.Rows.Count = 0 Then Exit For
                        ' Editing the filled row marks it as modified, which makes Update emit an
                        ' UPDATE for it rather than an INSERT.
                        olRow = CType(olHomeLinks._ElvariaHomeVideoLinks_.Rows(0), ExcelHomeLink._ElvariaHomeVideoLinks_Row)
                        olRow.Title = row.VideoTitle
                        olRow.Time = row.Duration
                        olRow.Year = row.ProdYear
                        olRow.Category = row.CV_CategoriesRow.CategoryTitle
                        olRow.Simple_Link = row.HomeURL
                        olRow.Html_Link = row.HomeEmbeddedLink
                        blIsFirstRow = False
                        Continue For
                    End If

                    ' create a new row here
                    olRow = olHomeLinks._ElvariaHomeVideoLinks_.New_ElvariaHomeVideoLinks_Row()
                    ' A new row is marked as added, so Update emits an INSERT for it through the
                    ' builder's generated command.
                    olRow.Title = row.VideoTitle
                    olRow.Time = row.Duration
                    olRow.Year = row.ProdYear
                    olRow.Category = row.CV_CategoriesRow.CategoryTitle
                    olRow.Simple_Link = row.HomeURL
                    olRow.Html_Link = row.HomeEmbeddedLink
                    ' A row is only added after all its fields are set; if a field assignment
                    ' throws, the partly filled row is never added.
                    olHomeLinks._ElvariaHomeVideoLinks_.Add_ElvariaHomeVideoLinks_Row(olRow)
                Catch ex As Exception
                    Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, "Error occurred while updating row." + vbCrLf + "Video ID: " + CStr(row.ID) + vbCrLf + "Video Title: " + row.VideoTitle, "{3D140237-5C99-4382-AD74-051A1F5B0C11}")
                End Try
            Next
            Try
                ' The builder derives the INSERT and UPDATE commands from the adapter's SELECT;
                ' bracket quoting is required because column names such as "Simple Link" contain
                ' spaces.
                Dim cbBuilder As OleDbCommandBuilder = New OleDbCommandBuilder(dbDataAdapter)
                cbBuilder.QuotePrefix = "["
                cbBuilder.QuoteSuffix = "]"
                dbDataAdapter.Update(olHomeLinks, olHomeLinks._ElvariaHomeVideoLinks_.TableName)
            Catch ex As Exception
                Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, "Error occurred while updating the database records.", "{C59EFA58-07B7-44e4-84C1-774F1F6A2E0E}")
                blState = False
            End Try

            ' True means the Update succeeded, even when some videos were skipped after an error
            ' in the loop.
            Return blState
        Catch ex As Exception
            Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, "Error occurred while writing data to excel file." + vbCrLf + "Excel File Path: " + lpFilePath, "{723704E4-77A2-4b37-AE6F-36AA4C97B89D}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wireless export to a new timestamped temp file. It never throws: every failure is logged and
    ''' returns an empty string, and on success it returns the path written.
    ''' </summary>
    Public Function ExportWirelessLinksToExcel() As String
        Dim strExcelPath As String = String.Empty

        Try
            ' Loads only videos that have the wireless status bit set and a stored link, replacing
            ' any rows from an earlier export.
            If Me.GenerateWirelessLinkList() = False Then
                Log.LoggerManager(Of ManagerLogger).RecordMessage(Nothing, "Cannot generate home link list. Export to Excel fails.", "{BE47B3D8-1911-4d08-995C-57B7C77E41CC}")
                Return String.Empty
            End If

            strExcelPath = Me.ExtractWirelessExcelTemplate()
            ' The extractor returns an empty string on failure, and File.Exists returns False for
            ' an empty path, so this one check covers both a failed extraction and a missing file.
            If File.Exists(strExcelPath) = False Then
                Log.LoggerManager(Of ManagerLogger).RecordMessage(Nothing, "Cannot find the Excel template file. Export to Excel fails.", "{96B65C6F-CC20-4123-A33E-7AFCAFEE8833}")
                Return String.Empty
            End If

            ' False here means the data source or connection failed; row-level failures inside the
            ' writer do not change the result.
            If Me.WriteWirelessDataToExcelFile(strExcelPath) = False Then
                Log.LoggerManager(Of ManagerLogger).RecordMessage(Nothing, "Cannot write home link list to file. File: " + strExcelPath, "{E908B367-BFC1-42d3-8BF0-14590E3835AF}")
                Return String.Empty
            End If

            ' The caller owns the temp file; nothing in this class deletes it.
            Return strExcelPath
        Catch ex As Exception
            Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, "Error occurred while exporting home links to Excel.", "{CB8F26D0-04A7-4b13-BAB7-38BCF3B85362}")
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Same steps as the parameterless overload, but the template is copied to the caller's path,
    ''' overwriting any file there, and the rows are written into that same file.
    ''' </summary>
    Public Function ExportWirelessLinksToExcel(ByVal strFilePath As String) As String
        Dim strExcelPath As String = String.Empty

        Try
            If Me.GenerateWirelessLinkList() = False Then
                Log.LoggerManager(Of ManagerLogger).RecordMessage(Nothing, "Cannot generate home link list. Export to Excel fails.", "{BE47B3D8-1911-4d08-995C-57B7C77E41CC}")
                Return String.Empty
            End If

            ' On success the extractor returns the path it was given, so strExcelPath and
            ' strFilePath name the same file.
            strExcelPath = Me.ExtractWirelessExcelTemplate(strFilePath)
            If File.Exists(strExcelPath) = False Then
                Log.LoggerManager(Of ManagerLogger).RecordMessage(Nothing, "Cannot find the Excel template file. Export to Excel fails.", "{96B65C6F-CC20-4123-A33E-7AFCAFEE8833}")
                Return String.Empty
            End If

            If Me.WriteWirelessDataToExcelFile(strFilePath) = False Then
                Log.LoggerManager(Of ManagerLogger).RecordMessage(Nothing, "Cannot write home link list to file. File: " + strExcelPath, "{E908B367-BFC1-42d3-8BF0-14590E3835AF}")
                Return String.Empty
            End If

            Return strExcelPath
        Catch ex As Exception
            Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, "Error occurred while exporting home links to Excel.", "{CB8F26D0-04A7-4b13-BAB7-38BCF3B85362}")
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Variant that writes links pointing at a cache server. Videos are chosen by the wireless
    ''' status bit alone, and each row's links are built from strCacheServerAddress and the video ID
    ''' instead of the stored HomeURL and HomeEmbeddedLink.
    ''' </summary>
    Public Function ExportWirelessLinksToExcel(ByVal strFilePath As String, ByVal strCacheServerAddress As String) As String
        Dim strExcelPath As String = String.Empty

        Try
            ' Uses the list builder without the stored-link filter, since the links are generated
            ' rather than read from the video rows.
            If Me.GenerateCacheServerWirelessLinkList() = False Then
                Log.LoggerManager(Of ManagerLogger).RecordMessage(Nothing, "Cannot generate home link list. Export to Excel fails.", "{BE47B3D8-1911-4d08-995C-57B7C77E41CC}")
                Return String.Empty
            End If

            strExcelPath = Me.ExtractWirelessExcelTemplate(strFilePath)
            If File.Exists(strExcelPath) = False Then
                Log.LoggerManager(Of ManagerLogger).RecordMessage(Nothing, "Cannot find the Excel template file. Export to Excel fails.", "{96B65C6F-CC20-4123-A33E-7AFCAFEE8833}")
                Return String.Empty
            End If

            ' The server address is passed straight into link generation for every row.
            If Me.WriteWirelessDataToExcelFile(strFilePath, strCacheServerAddress) = False Then
                Log.LoggerManager(Of ManagerLogger).RecordMessage(Nothing, "Cannot write home link list to file. File: " + strExcelPath, "{E908B367-BFC1-42d3-8BF0-14590E3835AF}")
                Return String.Empty
            End If

            Return strExcelPath
        Catch ex As Exception
            Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, "Error occurred while exporting home links to Excel.", "{CB8F26D0-04A7-4b13-BAB7-38BCF3B85362}")
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Fills the dataset from the library server database for the wireless export. It returns
    ''' False, after logging, when the database file is missing, the database cannot be opened, or
    ''' the video query fails; the database object is disposed on every path by the Finally block.
    ''' </summary>
    Private Function GenerateWirelessLinkList() As Boolean
        Dim blState As Boolean = True
        Dim strSqlCommand As String = String.Empty
        Dim strDatabasePath As String = String.Empty
        Dim cntDatabase As Database = Nothing

        Try
            ' The database path comes from the library server rather than from the current state
            ' used by the home export.
            Dim cntCvNetEx As CvNetEx = New CvNetEx()
            strDatabasePath = cntCvNetEx.GetLibraryServerDatabasePath()

            If File.Exists(strDatabasePath) = False Then
                Log.LoggerManager(Of ManagerLogger).RecordMessage(Nothing, "Cannot find database path while trying to generate the home link list. File: " + strDatabasePath, "{4A5CCFF4-82BD-43b2-9894-B793C8EBEBF8}")
                Return False
            End If

            Try
                cntDatabase = New Database(strDatabasePath)
            Catch ex As Exception
                Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, "Cannot connect to the database while trying to generate the home link list.", "{5E595417-C890-43cd-9AD7-BB2D4677FB61}")
                Return False
            End Try

            ' A failure to load categories is only logged and the video query still runs; each
            ' video's category lookup can then fail, and that row is logged and skipped during
            ' writing.
            Me.cntLibDs.CV_Categories.Clear()
            strSqlCommand = "SELECT * FROM CV_Categories ORDER BY ID ASC"
            Try
                cntDatabase.Fill(Me.cntLibDs, Me.cntLibDs.CV_Categories.TableName, strSqlCommand)
            Catch ex As Exception
                Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, "Error occurred while getting categories from the database.", "{E98ECBBB-752F-47dc-A013-2AD09E77F2D8}")
            End Try

            Me.cntLibDs.CV_Videos.Clear()
            ' "(HomeStatus \ 32) MOD 2 = 1" tests bit 5: a status of 33 gives 33 \ 32 = 1, which
            ' is odd and so kept, while 31 gives 0 and is dropped. The query also excludes one
            ' fixed SourceURL value and requires a non-empty HomeURL or HomeEmbeddedLink. Because
            ' SQL treats a comparison with NULL as unknown, a NULL SourceURL also excludes the
            ' video.
            strSqlCommand = "SELECT B.* FROM CV_Categories A, CV_Videos B WHERE A.ID = B.CategoryID AND B.SourceURL <> 'http://links.example/' AND (B.HomeStatus \ " + CStr(32) + ") MOD 2 = 1 AND ((B.HomeURL IS NOT NULL AND B.HomeURL <> '') OR (B.HomeEmbeddedLink IS NOT NULL AND B.HomeEmbeddedLink <> '')) "
            Try
                cntDatabase.Fill(Me.cntLibDs, Me.cntLibDs.CV_Videos.TableName, strSqlCommand)
            Catch ex As Exception
                Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, "Error occurred while getting videos with any home link.", "{5CD9B722-EAB4-4abd-998E-0097116B4BFC}")
                Return False
            End Try

            ' Success means both tables were filled, or the category load failed and was logged;
            ' an empty video result still counts as success.
            Return blState
        Catch ex As Exception
            Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, "Error occurred while generating home link list.", "{BF82F354-8FC8-4b6d-9AFE-C3932A30F7E7}")
            Return False
        Finally
            ' Runs on the early-return paths as well, so the database is released whichever way
            ' the method leaves.
            If cntDatabase IsNot Nothing Then cntDatabase.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Same as GenerateWirelessLinkList except that the video query drops the non-empty link
    ''' condition, so videos with no stored link are also exported with generated cache-server
    ''' links.
    ''' </summary>
    Private Function GenerateCacheServerWirelessLinkList() As Boolean
        Dim blState As Boolean = True
        Dim strSqlCommand As String = String.Empty
        Dim strDatabasePath As String = String.Empty
        Dim cntDatabase As Database = Nothing

        Try
            Dim cntCvNetEx As CvNetEx = New CvNetEx()
            strDatabasePath = cntCvNetEx.GetLibraryServerDatabasePath()

            If File.Exists(strDatabasePath) = False Then
                Log.LoggerManager(Of ManagerLogger).RecordMessage(Nothing, "Cannot find database path while trying to generate the home link list. File: " + strDatabasePath, "{4A5CCFF4-82BD-43b2-9894-B793C8EBEBF8}")
                Return False
            End If

            Try
                cntDatabase = New Database(strDatabasePath)
            Catch ex As Exception
                Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, "Cannot connect to the database while trying to generate the home link list.", "{5E595417-C890-43cd-9AD7-BB2D4677FB61}")
                Return False
            End Try

            Me.cntLibDs.CV_Categories.Clear()
            strSqlCommand = "SELECT * FROM CV_Categories ORDER BY ID ASC"
            Try
                cntDatabase.Fill(Me.cntLibDs, Me.cntLibDs.CV_Categories.TableName, strSqlCommand)
            Catch ex As Exception
                Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, "Error occurred while getting categories from the database.", "{E98ECBBB-752F-47dc-A013-2AD09E77F2D8}")
            End Try

            Me.cntLibDs.CV_Videos.Clear()
            ' Only the SourceURL exclusion, the category join and the bit-5 status test remain,
            ' with the same NULL behaviour as the other wireless query.
            strSqlCommand = "SELECT B.* FROM CV_Categories A, CV_Videos B WHERE A.ID = B.CategoryID AND B.SourceURL <> 'http://links.example/' AND (B.HomeStatus \ " + CStr(32) + ") MOD 2 = 1 "
            Try
                cntDatabase.Fill(Me.cntLibDs, Me.cntLibDs.CV_Videos.TableName, strSqlCommand)
            Catch ex As Exception
                Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, "Error occurred while getting videos with any home link.", "{5CD9B722-EAB4-4abd-998E-0097116B4BFC}")
                Return False
            End Try

            Return blState
        Catch ex As Exception
            Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, "Error occurred while generating home link list.", "{BF82F354-8FC8-4b6d-9AFE-C3932A30F7E7}")
            Return False
        Finally
            If cntDatabase IsNot Nothing Then cntDatabase.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Copies the wireless template to a new temp path and returns that path, or an empty string
    ''' after logging when the resource is missing or copying fails.
    ''' </summary>
    Private Function ExtractWirelessExcelTemplate() As String
        Const intBufferSize As Integer = 4 * 1024 * 1024

        Dim intBytesRead As Integer = 0
        Dim strExcelPath As String = String.Empty
        Dim strTemplateResourceName As String = String.Empty
        Dim bytBuffer As Byte() = Nothing
        Dim srReader As Stream = Nothing
        Dim fsWriter As FileStream = Nothing
        Dim asmReadFrom As System.Reflection.Assembly = Nothing

        Try
            ' The name has one-second resolution, so two exports in the same second share one
            ' file, and FileMode.Create below overwrites it.
            strExcelPath = Me.GenerateWirelessExcelFileName()
            asmReadFrom = System.Reflection.Assembly.GetExecutingAssembly()
            strTemplateResourceName = "ElvaRia.Upload.Manager." + CvExcelExporter.WIRELESS_EXCEL_TEMPLATE_RESOURCE_NAME
            ' The buffer is sized from the local constant, but Read is given
            ' MAX_WRITE_BUFFER_SIZE; both are 4 MiB, and VB's New Byte(n) adds one extra byte, so
            ' the read always fits as long as the two sizes stay equal.
            bytBuffer = New Byte(intBufferSize) {}
            srReader = asmReadFrom.GetManifestResourceStream(strTemplateResourceName)
            ' Returning here still runs the Finally block, which closes the resource stream if it
            ' was opened.
            If srReader Is Nothing Then
                Log.LoggerManager(Of ManagerLogger).RecordMessage(Nothing, "Cannot get template resource.", "{E662A321-04AC-4504-9101-2CAC518D15BF}")
                Return String.Empty
            End If

            fsWriter = New FileStream(strExcelPath, FileMode.Create)
            ' Read is repeated until it returns 0, because one Read may return fewer bytes than
            ' the whole resource.
            Do
                intBytesRead = srReader.Read(bytBuffer, 0, CvExcelExporter.MAX_WRITE_BUFFER_SIZE)
                fsWriter.Write(bytBuffer, 0, intBytesRead)
            Loop While intBytesRead > 0
            ' Flushed before returning so the file is complete on disk before Jet opens it.
            fsWriter.Flush()
            Return strExcelPath

        Catch ex As Exception
            Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, "Error occurred while extracting excel template.", "{6B1A54C6-94E1-4041-9CE1-33633A65628E}")
            Return String.Empty
        Finally
            ' Both streams are closed on every path, so the file is released before the writer
            ' reopens it through OLE DB.
            If fsWriter IsNot Nothing Then fsWriter.Close()
            If srReader IsNot Nothing Then srReader.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same copy as the parameterless overload, written to the caller's path instead of a generated
    ''' one and overwriting any existing file there.
    ''' </summary>
    Private Function ExtractWirelessExcelTemplate(ByVal strFilePath As String) As String
        Const intBufferSize As Integer = 4 * 1024 * 1024

        Dim intBytesRead As Integer = 0
        Dim strExcelPath As String = String.Empty
        Dim strTemplateResourceName As String = String.Empty
        Dim bytBuffer As Byte() = Nothing
        Dim srReader As Stream = Nothing
        Dim fsWriter As FileStream = Nothing
        Dim asmReadFrom As System.Reflection.Assembly = Nothing

        Try
            ' The given path is used unchanged; an invalid path makes the FileStream constructor
            ' throw, which is logged and returns an empty string.
            strExcelPath = strFilePath
            asmReadFrom = System.Reflection.Assembly.GetExecutingAssembly()
            strTemplateResourceName = "ElvaRia.Upload.Manager." + CvExcelExporter.WIRELESS_EXCEL_TEMPLATE_RESOURCE_NAME
            bytBuffer = New Byte(intBufferSize) {}
            srReader = asmReadFrom.GetManifestResourceStream(strTemplateResourceName)
            If srReader Is Nothing Then
                Log.LoggerManager(Of ManagerLogger).RecordMessage(Nothing, "Cannot get template resource.", "{E662A321-04AC-4504-9101-2CAC518D15BF}")
                Return String.Empty
            End If

            fsWriter = New FileStream(strExcelPath, FileMode.Create)
            Do
                intBytesRead = srReader.Read(bytBuffer, 0, CvExcelExporter.MAX_WRITE_BUFFER_SIZE)
                fsWriter.Write(bytBuffer, 0, intBytesRead)
            Loop While intBytesRead > 0
            fsWriter.Flush()
            Return strExcelPath

        Catch ex As Exception
            Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, "Error occurred while extracting excel template.", "{6B1A54C6-94E1-4041-9CE1-33633A65628E}")
            Return String.Empty
        Finally
            If fsWriter IsNot Nothing Then fsWriter.Close()
            If srReader IsNot Nothing Then srReader.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same naming scheme as GenerateTempExcelFilePath but with the wireless prefix; a failure is
    ''' logged and gives an empty string, which the export then treats as a missing file.
    ''' </summary>
    Private Function GenerateWirelessExcelFileName() As String
        Dim strFileName As String = String.Empty

        Try
            Return Path.GetTempPath().TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar + CvExcelExporter.WIRELESS_EXCEL_FILES_PREFIX + Date.Now.ToString("yyyyMMddHHmmss") + ".xls"
        Catch ex As Exception
            Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, "Error occurred while generating excel file name.", "{D201C374-3966-482b-9F8C-F8019A609A40}")
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Writes the stored links of the loaded videos into the extracted wireless workbook. It
    ''' returns False only when the data source, the dataset or the connection fails; a single row's
    ''' error is logged and skipped, so True does not mean every video was written.
    ''' </summary>
    Private Function WriteWirelessDataToExcelFile(ByVal lpFilePath As String) As Boolean
        Dim blState As Boolean = True
        Dim blIsFirstRow As Boolean = True

        Try
            Try
                ' Fails when the file does not exist, and this is reported as False rather than
                ' thrown.
                Me.DataSource = lpFilePath
            Catch ex As Exception
                Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, "Error occurred while setting the data source. Data Source: " + lpFilePath, "{FAAB8D0A-8E5F-4464-A632-934F51DF7360}")
                Return False
            End Try
            Try
                ' Guards against a constructor that failed before creating the dataset; the
                ' Finally block below still closes the connection.
                If Me.cntLibDs Is Nothing Then Return False
                ' there is a bug coming from the driver version to write to the excell file.
                ' [not working]"Microsoft.Jet.OLEDB.4.0"
                ' [   working]"Microsoft.Jet.OLEDB.4.0.8813"
                ' upgrate the MDAC to 2.8 may solve the problem. Not tested yet.
                ' so we encoded the file into the resources work around the bug by using an empty excell file in the resources.
                Me.cntDataConn.Open()
                ' updating the first record.
                For countVideos As Int32 = 0 To Me.cntLibDs.CV_Videos.Rows.Count - 1
                    ' Each pass builds and disposes its own command, so a failed row does not
                    ' leave a command open for the next one.
                    Dim strSqlCommand As String = ""
                    Dim cntRow As ElvaRiaVideo.CV_VideosRow = Nothing
                    Dim cntOleDbCmd As OleDbCommand = Nothing
                    Try
                        cntRow = CType(Me.cntLibDs.CV_Videos.Rows(countVideos), ElvaRiaVideo.CV_VideosRow)
                        ' The first video replaces the placeholder row so the "No Available Videos
                        ' Found" line does not stay above the real rows; the flag is cleared only
                        ' after the UPDATE succeeds, so a failure makes the next video retry it.
                        If blIsFirstRow Then
                            ' The table name has no $ suffix, so Jet resolves it as a defined name
                            ' in the workbook, not as a worksheet; the positional parameters must
                            ' keep the order of the placeholders, as in the home export.
                            strSqlCommand = "UPDATE [ElvariaWirelessVideoLinksTable] SET [Title] = [lpVideoTitle], [Time] = [lpVideoDuration], [Year] = [lpProdYear], [Category] = [lpVideoCategory], [Simple Link] = [lpVideoSimpleLink], [Html Link] = [lpVideoEmbeddedLink] WHERE [Title] LIKE 'No Available Videos Found'"
                            cntOleDbCmd = New OleDbCommand(strSqlCommand, cntDataConn)
                            cntOleDbCmd.Parameters.Add(New OleDbParameter("lpVideoTitle", cntRow.VideoTitle))
                            cntOleDbCmd.Parameters.Add(New OleDbParameter("lpVideoDuration", cntRow.Duration))
                            cntOleDbCmd.Parameters.Add(New OleDbParameter("lpProdYear", cntRow.ProdYear))
                            cntOleDbCmd.Parameters.Add(New OleDbParameter("lpVideoCategory", cntRow.CV_CategoriesRow.CategoryTitle))
                            cntOleDbCmd.Parameters.Add(New OleDbParameter("lpVideoSimpleLink", cntRow.HomeURL))
                            cntOleDbCmd.Parameters.Add(New OleDbParameter("lpVideoEmbeddedLink", cntRow.HomeEmbeddedLink))
                            cntOleDbCmd.ExecuteNonQuery()
                            blIsFirstRow = False
                        Else
                            ' Inserts go into the same defined name, so each new row lands
                            ' directly below the existing data.
                            strSqlCommand = "INSERT INTO [ElvaRiaWirelessVideoLinksTable]([Title], [Time], [Year], [Category], [Simple Link], [Html Link]) VALUES([lpVideoTitle], [lpVideoDuration], [lpProdYear], [lpVideoCategory], [lpVideoSimpleLink], [lpVideoEmbeddedLink])"
                            cntOleDbCmd = New OleDbCommand(strSqlCommand, cntDataConn)
                            cntOleDbCmd.Parameters.Add(New OleDbParameter("lpVideoTitle", cntRow.VideoTitle))
                            cntOleDbCmd.Parameters.Add(New OleDbParameter("lpVideoDuration", cntRow.Duration))
                            cntOleDbCmd.Parameters.Add(New OleDbParameter("lpProdYear", cntRow.ProdYear))
                            cntOleDbCmd.Parameters.Add(New OleDbParameter("lpVideoCategory", cntRow.CV_CategoriesRow.CategoryTitle))
                            cntOleDbCmd.Parameters.Add(New OleDbParameter("lpVideoSimpleLink", cntRow.HomeURL))
                            cntOleDbCmd.Parameters.Add(New OleDbParameter("lpVideoEmbeddedLink", cntRow.HomeEmbeddedLink))
                            cntOleDbCmd.ExecuteNonQuery()
                        End If
                    Catch tae As ThreadAbortException
                        Throw tae
                    Catch ex As Exception
                        Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, "Error occurred while exporting wireless links to excel. Video ID: " + CStr(cntRow.ID), "{1F0922D0-AADB-4396-AD2B-DA990F5F21C1}")
                    Finally
                        ' The Finally block disposes the command whether or not the row succeeded.
                        If cntOleDbCmd IsNot Nothing Then cntOleDbCmd.Dispose()
                    End Try
                Next
            Catch ex As Exception
                Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, "Error occurred while inserting data. Data Source: " + Me.cntDataSource, "{D163C5B7-5A31-4697-AA4A-E1D0FE610E9F}")
                Return False
            Finally
                ' Closed here so the workbook file is released before the caller gets the path.
                If Me.cntDataConn IsNot Nothing Then Me.cntDataConn.Close()
            End Try

            ' Reached only when the loop completed; blState is never set to False, so this always
            ' returns True.
            Return blState
        Catch ex As Exception
            Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, "Error occurred while inserting data. Data Source: " + Me.cntDataSource, "{7D47BB76-49C6-4fbf-8A79-500CFC3B65BB}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same flow as the single-path writer, but both link columns come from the cache server
    ''' address and the video ID rather than from the stored links.
    ''' </summary>
    Private Function WriteWirelessDataToExcelFile(ByVal lpFilePath As String, ByVal strCacheServerAddress As String) As Boolean
        Dim blState As Boolean = True
        Dim blIsFirstRow As Boolean = True

        Try
            Try
                Me.DataSource = lpFilePath
            Catch ex As Exception
                Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, "Error occurred while setting the data source. Data Source: " + lpFilePath, "{FAAB8D0A-8E5F-4464-A632-934F51DF7360}")
                Return False
            End Try
            Try
                If Me.cntLibDs Is Nothing Then Return False
                ' there is a bug coming from the driver version to write to the excell file.
                ' [not working]"Microsoft.Jet.OLEDB.4.0"
                ' [   working]"Microsoft.Jet.OLEDB.4.0.8813"
                ' upgrate the MDAC to 2.8 may solve the problem. Not tested yet.
                ' so we encoded the file into the resources work around the bug by using an empty excell file in the resources.
                Me.cntDataConn.Open()
                ' updating the first record.
                For countVideos As Int32 = 0 To Me.cntLibDs.CV_Videos.Rows.Count - 1
                    Dim strSqlCommand As String = ""
                    Dim cntRow As ElvaRiaVideo.CV_VideosRow = Nothing
                    Dim cntOleDbCmd As OleDbCommand = Nothing
                    Try
                        cntRow = CType(Me.cntLibDs.CV_Videos.Rows(countVideos), ElvaRiaVideo.CV_VideosRow)
                        ' The flag is cleared before the command runs, so if the placeholder
                        ' UPDATE fails, the later videos are inserted and the placeholder row
                        ' stays in the sheet.
                        If blIsFirstRow Then
                            strSqlCommand = "UPDATE [ElvariaWirelessVideoLinksTable] SET [Title] = [lpVideoTitle], [Time] = [lpVideoDuration], [Year] = [lpProdYear], [Category] = [lpVideoCategory], [Simple Link] = [lpVideoSimpleLink], [Html Link] = [lpVideoEmbeddedLink] WHERE [Title] LIKE 'No Available Videos Found'"
                            blIsFirstRow = False
                        Else
                            strSqlCommand = "INSERT INTO [ElvaRiaWirelessVideoLinksTable]([Title], [Time], [Year], [Category], [Simple Link], [Html Link]) VALUES([lpVideoTitle], [lpVideoDuration], [lpProdYear], [lpVideoCategory], [lpVideoSimpleLink], [lpVideoEmbeddedLink])"
                        End If

                        ' One shared parameter list serves both statements, because the UPDATE and
                        ' the INSERT use the same six placeholders in the same order.
                        cntOleDbCmd = New OleDbCommand(strSqlCommand, cntDataConn)
                        ' The ID is converted to text and appended to the link as its query
                        ' string; the address is inserted as given, with no encoding.
                        Dim strSimpleLink As String = CvExcelExporter.GenerateWirelessSimpleLink(strCacheServerAddress, cntRow.ID.ToString())
                        Dim strEmbeddedLink As String = CvExcelExporter.GenerateWirelessEmbeddedLink(strCacheServerAddress, cntRow.ID.ToString())
                        cntOleDbCmd.Parameters.Add(New OleDbParameter("lpVideoTitle", cntRow.VideoTitle))
                        cntOleDbCmd.Parameters.Add(New OleDbParameter("lpVideoDuration", cntRow.Duration))
                        cntOleDbCmd.Parameters.Add(New OleDbParameter("lpProdYear", cntRow.ProdYear))
                        cntOleDbCmd.Parameters.Add(New OleDbParameter("lpVideoCategory", cntRow.CV_CategoriesRow.CategoryTitle))
                        cntOleDbCmd.Parameters.Add(New OleDbParameter("lpVideoSimpleLink", strSimpleLink))
                        cntOleDbCmd.Parameters.Add(New OleDbParameter("lpVideoEmbeddedLink", strEmbeddedLink))
                        cntOleDbCmd.ExecuteNonQuery()
                    Catch tae As ThreadAbortException
                        ' Rethrown for the same reason as in the other writers: an abort must not
                        ' be logged and skipped like an ordinary row error.
                        Throw tae
                    Catch ex As Exception
                        Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, "Error occurred while exporting wireless links to excel. Video ID: " + CStr(cntRow.ID), "{1F0922D0-AADB-4396-AD2B-DA990F5F21C1}")
                    Finally
                        If cntOleDbCmd IsNot Nothing Then cntOleDbCmd.Dispose()
                    End Try
                Next
            Catch ex As Exception
                Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, "Error occurred while inserting data. Data Source: " + Me.cntDataSource, "{D163C5B7-5A31-4697-AA4A-E1D0FE610E9F}")
                Return False
            Finally
                If Me.cntDataConn IsNot Nothing Then Me.cntDataConn.Close()
            End Try

            ' As in the other writer, reaching this point returns True even when some rows were
            ' skipped.
            Return blState
        Catch ex As Exception
            Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, "Error occurred while inserting data. Data Source: " + Me.cntDataSource, "{7D47BB76-49C6-4fbf-8A79-500CFC3B65BB}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the player link from the server address and the video ID: the address is followed by
    ''' the fixed port 9053, the path Player.htm, and the ID as the whole query string.
    ''' </summary>
    Private Shared Function GenerateWirelessSimpleLink(ByVal strCacheServerAddress As String, ByVal strVideoId As String) As String
        Return "http://" + strCacheServerAddress + ":9053/Player.htm?" + strVideoId
    End Function

    ''' <summary>
    ''' Builds an HTML script tag whose src loads e.js from the same host and port as the player
    ''' link, with the video ID as the query string.
    ''' </summary>
    Private Shared Function GenerateWirelessEmbeddedLink(ByVal strCacheServerAddress As String, ByVal strVideoId As String) As String
        ' The doubled quotes produce the literal quote marks around the src value.
        Return "<script src=""http://" + strCacheServerAddress + ":9053/e.js?" + strVideoId + """></script>"
    End Function

End Class
