' Imports one recording, made of one or more video files, into the library database and its data
' folder. The constructor only stores the inputs. ImportVideo then works in two stages: first it
' sums the files' durations and creates and fills one CV_Videos row; then, for each file in order,
' it inserts a numbered CV_VideoChapters row, copies the file to the data folder under that row's
' ID, encrypts the copy and deletes the source. Local flags and a file index survive each retry of
' its loop, so no row is inserted twice. getBroadcastDate repeats the .edit log lookup that
' ImportVideo does inline.
Option Explicit On

Imports System.Drawing.Text
Imports System.Data.OleDb
Imports System.Xml
Imports System.IO
Imports System.Data.SqlClient


Imports ElvaRia.Components.DVRUtility
Imports ElvaRia.Components.MediaEditor
Imports ElvaRia.DVDRIP.Base
Imports ElvaRia.Base
Imports ElvaRia.Components.CommonFolder
Imports ElvaRia.Components.Configuration
Imports ElvaRia.Upload.Components
Imports ElvaRia.CvControls


Public Class SplitObjectForMultipleCaptureDevices
    Private title As String
    Private filename As String
    ''' <summary>
    ''' Source video files in chapter order, one chapter per file; ImportVideo deletes each one once
    ''' its copy is encrypted.
    ''' </summary>
    Private fileNames() As String
    Private categoryID As Integer
    Private itemID As String
    Private dataPath As String
    Private databasePath As String
    Private videoSource As String
    ''' <summary>
    ''' Optional chapter titles indexed like fileNames. Nothing gives "Chapter N" names, and a
    ''' shorter array throws while indexing, which ends in the retry prompt.
    ''' </summary>
    Private chapterNames() As String


    ''' <summary>
    ''' Only stores the arguments; nothing is read or written until ImportVideo runs.
    ''' </summary>
    Public Sub New(ByVal inputTitle As String, ByVal catID As Integer, ByVal dataPath As String, ByVal databasePath As String, ByVal sourceFile As String, ByVal fileNames() As String, ByVal chapterNames() As String, ByVal videoSource As String)

        Me.filename = sourceFile
        Me.title = inputTitle
        Me.categoryID = catID
        Me.itemID = itemID
        Me.dataPath = dataPath
        Me.databasePath = databasePath
        Me.fileNames = fileNames
        Me.chapterNames = chapterNames
        Me.videoSource = videoSource

    End Sub

    ''' <summary>
    ''' Finds the recorder's .edit log beside the source file: the extension becomes .edit, a
    ''' leading DVR_ is dropped from the name and the result is joined with "/", e.g.
    ''' D:\Rec\DVR_News.mpg gives D:\Rec/News.edit. Returns the BroadcastDate text parsed with the
    ''' current culture, or Nothing (DateTime.MinValue for a DateTime) when the file, the node or
    ''' its text is missing.
    ''' </summary>
    Private Function getBroadcastDate() As DateTime
        Dim xmlFilePath As String = System.IO.Path.ChangeExtension(Me.filename, "edit")
        Dim fiXmlFile As New FileInfo(xmlFilePath)
        If (fiXmlFile.Name.StartsWith("DVR_")) Then
            xmlFilePath = fiXmlFile.Directory.FullName & "/" & fiXmlFile.Name.Substring(4)
            fiXmlFile = New FileInfo(xmlFilePath)
        End If

        If (fiXmlFile.Exists) Then
            Dim oXmlDoc As New Xml.XmlDocument()
            ' Loading then resolves no external resources such as DTDs or entities.
            oXmlDoc.XmlResolver = Nothing
            Dim oXmlNode As Xml.XmlNode = Nothing

            oXmlDoc.Load(xmlFilePath)
            oXmlNode = oXmlDoc.SelectSingleNode("/VideoRecorderLog/EditQueue/BroadcastDate")

            If (oXmlNode IsNot Nothing AndAlso oXmlNode.InnerText <> String.Empty) Then
                ' Text that does not parse throws a FormatException, which is not caught here.
                Return DateTime.Parse(oXmlNode.InnerText)
            ElseIf (oXmlNode IsNot Nothing) Then
                Return Nothing
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Two stages: database records first, then chapter rows with file copies. Any exception in
    ''' either stage asks the user to retry. A retry inserts no second video row, skips the first
    ''' stage once it has finished, and goes on with the file that failed. Duration or copy
    ''' failures return False at once with no retry offered.
    ''' </summary>
    Public Function ImportVideo(ByRef videoId As Integer) As Boolean
        ' Each pass of the loop below runs both stages; it ends when a pass succeeds or the user
        ' answers No to the retry prompt.
        Dim repeatOperationQuestion As Boolean = True
        Dim errorHasHappened As Boolean = False
        Dim categoryDefaultPermissionValue As Integer = 0
        Dim maxRedoCount As Integer = 3
        Dim currentRedoCount As Integer = 0
        ' Set once the INSERT into CV_Videos has run, so a later pass reads that row back instead
        ' of inserting another.
        Dim videoRowInserted As Boolean = False
        ' Set after the UPDATE of the video row; later passes then skip stage one entirely.
        Dim videoRowWritten As Boolean = False
        ' Index of the next file to import, kept across passes so a retry resumes at the file that
        ' failed.
        Dim fileCounter As Integer = 0
        ' True while the current file's chapter row exists but its copy has not finished; cleared
        ' when moving to the next file.
        Dim chapterRowInserted As Boolean = False

        While repeatOperationQuestion = True
            ' Reset each pass, so the final return reflects only the last pass.
            errorHasHappened = False

            Dim db As Database = Nothing
            Dim sqlConnection As OleDbConnection = Nothing

            Try
                ' The source files of chapters already imported are gone, so a retry after this
                ' stage has finished goes straight on to the chapters.
                If videoRowWritten Then Exit Try

                Dim totalDuration As TimeSpan
                Dim db2sql As String, dbcmd As OleDbCommand
                Dim ds2 As DataSet, fullScreen As DataTable, dr As DataRow
                Dim dtValue As String


                For Each videoFile As String In fileNames
                    Dim videoDuration As Double = 0
                    videoDuration = VideoUtility.GetVideoDuration(videoFile, False)
                    ' CInt rounds each file's seconds to the nearest even number on a tie before
                    ' summing, e.g. 59.5 s and 60.5 s both give 60, 120 in total. A duration error
                    ' here lands in the Catch below and leads to the retry prompt.
                    totalDuration = totalDuration.Add(TimeSpan.FromSeconds(CInt(videoDuration)))
                Next

                'we purposely use VB code to insert Video record, not stored procedure ( Too Troublesome) 
                'but better way should use stored procedure
                db = New Database(databasePath)
                ' Commands run through a data adapter use this connection, which Fill opens and
                ' closes itself. The scalar and non-query commands are switched to a fresh
                ' connection built from the same connection string and disposed by its Using
                ' block.
                sqlConnection = db.getConnection()


                db2sql = "SELECT PermissionValue FROM CV_Categories WHERE ID=@ID"
                Dim dbcmd2 = New OleDbCommand(db2sql, sqlConnection)
                dbcmd2.Parameters.Add(New OleDbParameter("@ID", OleDbType.Integer))
                dbcmd2.Parameters("@ID").Value = categoryID
                Using permissionConnection As New OleDbConnection(db.getConnectionString)
                    dbcmd2.Connection = permissionConnection
                    dbcmd2.Connection.Open()
                    ' An unknown category gives no row, ExecuteScalar returns Nothing and
                    ' Convert.ToInt32 turns that into 0; a NULL PermissionValue throws instead and
                    ' ends in the retry prompt.
                    categoryDefaultPermissionValue = Convert.ToInt32(dbcmd2.ExecuteScalar())
                    dbcmd2.Connection.Close()
                End Using
                dbcmd2.Dispose()

                'Checks if the category chosen exists:
                db2sql = "SELECT ID FROM CV_Categories WHERE ID = " & categoryID & ";"
                dbcmd = New OleDbCommand(db2sql, sqlConnection)
                dbcmd.CommandTimeout = 30
                Dim da = New OleDbDataAdapter()
                da.SelectCommand = dbcmd
                ds2 = New DataSet()
                da.Fill(ds2, "Table1")
                ' An unknown category is stored as 0, together with the permission value 0 read
                ' above.
                If (ds2.Tables(0).Rows.Count = 0) Then
                    categoryID = 0
                End If
                ds2.Dispose()
                da.Dispose()
                dbcmd.Dispose()

                'Starting SQL process for Video record:

                db2sql = "INSERT INTO CV_Videos (CategoryID, VideoTitle, ObjectTypeID, PermissionValue) VALUES (" & categoryID & ", '" & title.Replace("'", "''") & "', 1," & categoryDefaultPermissionValue & ");"
                Dim dbCmdInsert = New OleDbCommand(db2sql, sqlConnection)
                Using insertConnection As New OleDbConnection(db.getConnectionString)
                    dbCmdInsert.Connection = insertConnection
                    dbCmdInsert.Connection.Open()
                    ' A retry reads back the row that the earlier pass inserted.
                    If Not videoRowInserted Then dbCmdInsert.ExecuteNonQuery()
                    videoRowInserted = True
                    dbCmdInsert.Connection.Close()
                End Using
                dbCmdInsert.Dispose()

                ' Reads the new ID back by category, title and type, highest ID first, so among
                ' equal titles in the same category the newest row is taken.
                db2sql = "SELECT ID FROM CV_Videos WHERE CategoryID = " & categoryID & " AND VideoTitle = '" & title.Replace("'", "''") & "' AND ObjectTypeID=1 ORDER BY ID DESC;"
                dbcmd = New OleDbCommand(db2sql, sqlConnection)
                dbcmd.CommandTimeout = 30
                da = New OleDbDataAdapter()
                da.SelectCommand = dbcmd
                ds2 = New DataSet()
                da.Fill(ds2, "ChapterID")
                fullScreen = ds2.Tables("ChapterID")
                ' An empty result throws here and ends in the retry prompt. Otherwise the ByRef
                ' videoId keeps this ID even if the import later returns False.
                videoId = fullScreen.Rows(0)("ID")
                dbcmd.Connection.Close()
                fullScreen.Dispose()
                ds2.Dispose()
                da.Dispose()
                dbcmd.Dispose()

                ' NULL stays unless the log has a date. That date is written as a #...# literal in
                ' month/day/year form whatever the culture. This follows the same lookup as
                ' getBroadcastDate, so keep both in step.
                dtValue = "NULL"
                Dim xmlFilePath As String = System.IO.Path.ChangeExtension(Me.filename, "edit")
                Dim fiXmlFile As New FileInfo(xmlFilePath)
                If (fiXmlFile.Name.StartsWith("DVR_")) Then
                    xmlFilePath = fiXmlFile.Directory.FullName & "/" & fiXmlFile.Name.Substring(4)
                    fiXmlFile = New FileInfo(xmlFilePath)
                End If

                If (fiXmlFile.Exists) Then
                    Dim oXmlDoc As New Xml.XmlDocument()
                    oXmlDoc.XmlResolver = Nothing
                    Dim oXmlNode As Xml.XmlNode = Nothing

                    oXmlDoc.Load(xmlFilePath)
                    oXmlNode = oXmlDoc.SelectSingleNode("/VideoRecorderLog/EditQueue/BroadcastDate")

                    If (oXmlNode IsNot Nothing AndAlso oXmlNode.InnerText <> String.Empty) Then
                        ' Parse reads the log text with the current culture; an unparsable value
                        ' throws and ends in the retry prompt.
                        Dim broadcastDate As DateTime = DateTime.Parse(oXmlNode.InnerText)
                        dtValue = "#" & broadcastDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "#"
                    End If
                End If

                'Adds extra video record parameters
                Dim videoExtraParameters As String = "UPDATE CV_Videos SET CoverImageFile = '', Duration       = '" & DurationUtils.ToReadableDuration(CInt(totalDuration.TotalSeconds)) & "', ProdYear       = '', Producer       = '', ItemCode       = '', Distributor    = '', Description    = '', GradeLevel     = '', [Exists]       = 0, Source = '" & videoSource.Replace("'", "''") & "', LocationRef    = '" & CLng(10 * Rnd() + 1) * 8379L * videoId & "', Attributes     = 1, Protected      = 0, BroadcastDateTime = " & dtValue & " WHERE ID = " & videoId & ";"
                Dim dbCmdExtraParameters = New OleDbCommand(videoExtraParameters, sqlConnection)
                Using extraConnection As New OleDbConnection(db.getConnectionString)
                    dbCmdExtraParameters.Connection = extraConnection
                    dbCmdExtraParameters.Connection.Open()
                    dbCmdExtraParameters.ExecuteNonQuery()
                    dbCmdExtraParameters.Connection.Close()
                End Using
                dbCmdExtraParameters.Dispose()
                videoRowWritten = True

            Catch ex As Exception
                ' Any exception in stage one lands here, and the chapter stage is skipped for this
                ' pass.
                errorHasHappened = True

                'This error has happened
                'The user will be provided with the option to try again, or abort operation
                repeatOperationQuestion = True

            Finally

                'Dispose of SQL connection once the task has terminated:
                If (Not IsNothing(sqlConnection)) Then
                    sqlConnection.Close()
                    sqlConnection.Dispose()
                End If


                'Close database object if opened
                If (Not IsNothing(db)) Then
                    db.CloseDB()
                End If
            End Try

            ' Only the chapter stage fills this, so a stage-one failure shows the prompt with no
            ' error text.
            Dim sqlErrorString As String = ""

            If (errorHasHappened = False) Then

                Try

                    'New database object definition
                    db = New Database(databasePath)
                    ' A new Database and connection for each pass, since stage one's were closed
                    ' in its Finally.
                    sqlConnection = db.getConnection()


                    If (Not IsNothing(Me.fileNames)) Then
                        ' Starts at fileCounter, not 0, so on a retry the files already imported,
                        ' whose sources are gone, are skipped.
                        While (fileCounter < Me.fileNames.Length)
                            ' Lets pending window messages run between files so the interface
                            ' stays responsive during a long import.
                            System.Windows.Forms.Application.DoEvents()

                            Dim ext As String = System.IO.Path.GetExtension(Me.fileNames(fileCounter))
                            ' The next chapter number is one above the video's highest, e.g.
                            ' chapters 1 and 2 already stored give 3; with none, Max returns NULL
                            ' and the number stays 1.
                            Dim db2sql As String = "SELECT Max(ChapterNumber) as HighestChapterNumber FROM CV_VideoChapters WHERE VideoID = " & videoId.ToString() & ";"
                            ' Opened explicitly, so Fill leaves it open. It is closed again
                            ' through the chapter command's Connection, which is this same object.
                            sqlConnection.Open()
                            Dim dNewChapter = New OleDbCommand(db2sql, sqlConnection)
                            dNewChapter.CommandTimeout = 30
                            Dim da2 = New OleDbDataAdapter()
                            da2.SelectCommand = dNewChapter
                            Dim ds4 = New DataSet()
                            da2.Fill(ds4, "Chapters")
                            Dim fullscreen2 = ds4.Tables("Chapters")
                            Dim ChapterNumber As Integer = 1

                            Try
                                If (fullscreen2.Rows.Count > 0) AndAlso (fullscreen2.Rows(0).ItemArray.Count > 0) Then
                                    Dim firstRowFirstValue = fullscreen2.Rows(0).Item(0)
                                    If (firstRowFirstValue IsNot Nothing) AndAlso (Not (TypeOf firstRowFirstValue Is DBNull)) Then
                                        ChapterNumber = CInt(firstRowFirstValue) + 1
                                    End If
                                End If
                            Catch ex As Exception
                                ChapterNumber = 1
                            End Try

                            ' A retry of this file reuses the chapter row that the earlier pass inserted.
                            If chapterRowInserted Then ChapterNumber = ChapterNumber - 1
                            fullscreen2.Dispose()
                            ds4.Dispose()
                            da2.Dispose()
                            dNewChapter.Connection.Close()
                            dNewChapter.Dispose()

                            Dim videoChapterName As String
                            If ((Me.chapterNames Is Nothing)) Then
                                videoChapterName = "Chapter " & ChapterNumber
                            Else
                                videoChapterName = Me.chapterNames(fileCounter)
                            End If

                            Dim duration As String = String.Empty
                            Try
                                ' Stored as whole seconds in text, rounded by CInt, e.g. 95.4 s
                                ' gives "95".
                                duration = CInt(VideoUtility.GetVideoDuration(fileNames(fileCounter), False)).ToString()
                            Catch ex As Exception
                                MsgBox("Could not detect video length." & vbCrLf & vbCrLf & "[" & Me.fileNames(fileCounter) & "] may contain unrecognised video stream." & vbCrLf & vbCrLf & ex.Message)
                                ' Returns without the retry prompt. Files already imported by this
                                ' call stay in the database and data folder, and their sources are
                                ' already deleted.
                                Return False
                            End Try


                            Dim fiChapterFile As New FileInfo(Me.fileNames(fileCounter))

                            ' FileSize is in KB rounded by CInt, e.g. 1536 bytes gives 1.5 and so
                            ' 2, and 2560 bytes gives 2.5 and so 2. The title is bound to the
                            ' single ? placeholder; OLE DB binds by position, not by the name
                            ' given.
                            db2sql = "INSERT INTO CV_VideoChapters (VideoID, ChapterTitle, ChapterNumber, ChapterTime, FileExtension, FileSize, PermissionValue) VALUES (" & videoId & ", ?, " & ChapterNumber & ",'" & duration & "','" & ext.Replace("'", "''") & "', " & CInt(fiChapterFile.Length / 1024) & "," & categoryDefaultPermissionValue & ");"
                            Dim dCVChapters = New OleDbCommand(db2sql, sqlConnection)
                            dCVChapters.Parameters.AddWithValue("@ChapterTitle", If(videoChapterName, String.Empty))
                            Using chapterConnection As New OleDbConnection(db.getConnectionString)
                                dCVChapters.Connection = chapterConnection
                                dCVChapters.Connection.Open()
                                ' Inserts at most one chapter row per file, even when the file is
                                ' retried.
                                If Not chapterRowInserted Then dCVChapters.ExecuteNonQuery()
                                chapterRowInserted = True
                                dCVChapters.Connection.Close()
                            End Using
                            dCVChapters.Dispose()

                            ' Found by video and chapter number, which is why a retry must reuse
                            ' the number of the row already inserted.
                            db2sql = "SELECT ID FROM CV_VideoChapters WHERE VideoID =" & videoId & " AND ChapterNumber = " & ChapterNumber & ";"
                            Dim dbcmd = New OleDbCommand(db2sql, sqlConnection)
                            dbcmd.CommandTimeout = 30
                            Dim da = New OleDbDataAdapter()
                            da.SelectCommand = dbcmd
                            Dim ds2 = New DataSet()
                            da.Fill(ds2, "ChapterID")
                            Dim chapterIdTable As DataTable = ds2.Tables("ChapterID")
                            Dim fullScreenRow As DataRow()
                            ' No matching row leaves the array empty, and the assignment below
                            ' then throws, which ends in the retry prompt.
                            fullScreenRow = chapterIdTable.Select()
                            fullScreenRow(0) = chapterIdTable.Rows(0)
                            chapterIdTable.Dispose()
                            ds2.Dispose()
                            da.Dispose()
                            dbcmd.Connection.Close()
                            dbcmd.Dispose()

                            'Copy video chapter to main data folder on server
                            'At that point we also encrypt the file within the server
                            Dim path = String.Format("{0}Files\{1}{2}", Me.dataPath, fullScreenRow(0).Item("ID"), ext)

                            'Let's delete the output file in case it already exists.
                            'It will otherwise throw an "UnauthorizedAccessException" error when copying the file to the Data directory.
                            If File.Exists(path) Then
                                ' Clears attributes such as read-only so the delete succeeds.
                                File.SetAttributes(path, IO.FileAttributes.Normal)
                                File.Delete(path)
                            End If

                            Try
                                System.IO.File.Copy(Me.fileNames(fileCounter), path, True)
                                File.SetAttributes(path, IO.FileAttributes.Normal)
                            Catch uaEx As UnauthorizedAccessException
                                MsgBox("The current user account does not have permission to write to the ElvaRia Library Server video folder:" & vbCrLf & vbCrLf & Me.dataPath & "Files\" & vbCrLf & vbCrLf & "Please ensure that the current user can read and write to this folder and then try again.", MsgBoxStyle.Exclamation, "ElvaRia Library")
                                ' Each copy failure returns False at once; the chapter row for
                                ' this file stays in the database and the source file is kept.
                                Return False
                            Catch dnfEx As DirectoryNotFoundException
                                MsgBox("The ElvaRia Library Server binary data directory could not be located at the following path:" & vbCrLf & vbCrLf & Me.dataPath & "Files\" & vbCrLf & vbCrLf & "Please ensure that this folder can be accessed and then try again.", MsgBoxStyle.Exclamation, "ElvaRia Library")
                                Return False
                            Catch fnfEx As FileNotFoundException
                                MsgBox("An error has occurred whilst trying to locate the following video file:" & vbCrLf & vbCrLf & fnfEx.FileName, MsgBoxStyle.Exclamation, "ElvaRia Library")
                                Return False
                            Catch ioEx As IOException
                                'An I/O error has happened while transferring the video to the ElvaRia Library Server file system.
                                MsgBox(String.Format("An I/O error has occurred whilst transferring the compressed video to the ElvaRia Library Server file system. Error: -1511{0}" & Chr(13) & Chr(10) & "Input video file path: {1}" & Chr(13) & Chr(10) & "Output video file path: {2}{3}" & Chr(13) & Chr(10) & "Please try again.{4}{5}For more information please visit the ElvaRia Support website", New Object() {Chr(13), Me.fileNames(fileCounter), path, Chr(13) & Chr(10), Chr(13), Chr(13)}), MsgBoxStyle.Critical, "ElvaRia Library")
                                Return False
                            Catch ex As Exception
                                'The user has run out of disk space and will therefore not be provided with the option to repeat the operation.
                                MsgBox("ElvaRia has detected that there is not enough hard drive space to add this video to the ElvaRia Library Server." & _
                                        "Please make sure there is enough disk space on the server before trying again.", MsgBoxStyle.Critical, "ElvaRia Library")
                                Return False

                            End Try


                            'Encrypt the file contained in the ElvaRia Folder
                            Dim encryption As Encryption = New Encryption()

                            ' Encrypts the copy at path. The source is deleted only after the copy
                            ' and this step have finished, so a failure earlier keeps it for a
                            ' retry.
                            encryption.EncryptFile(path)

                            If File.Exists(Me.fileNames(fileCounter)) Then
                                File.SetAttributes(Me.fileNames(fileCounter), IO.FileAttributes.Normal)

                                'Once the video file has been copied into the ElvaRia server directory, delete the source file.
                                File.Delete(Me.fileNames(fileCounter))
                            End If

                            ' Moves to the next file and clears the flag, so that file inserts its
                            ' own chapter row.
                            fileCounter = fileCounter + 1
                            chapterRowInserted = False


                            System.Windows.Forms.Application.DoEvents()
                        End While

                    End If

                    ' Sets the process-wide current directory to the root of dataPath, e.g. D:\
                    ' for D:\Lib\; a relative dataPath gives an empty root, which
                    ' SetCurrentDirectory rejects.
                    System.IO.Directory.SetCurrentDirectory(System.IO.Path.GetPathRoot(Me.dataPath))

                    ' Success ends the loop, and the prompt below is skipped.
                    repeatOperationQuestion = False

                Catch ex As Exception
                    ' The message is shown in the retry prompt below.
                    sqlErrorString = ex.Message + vbCrLf + vbCrLf

                    System.IO.Directory.SetCurrentDirectory(System.IO.Path.GetPathRoot(Me.dataPath))

                    'This error has occured. The user will be provided with an option to abort the import or try again
                    errorHasHappened = True
                    ' A Yes answer reruns this stage from fileCounter, with chapterRowInserted
                    ' telling whether the failed file already has its row.
                    repeatOperationQuestion = True

                Finally


                    'Dispose of SQL connection once the task has terminated:
                    If (Not IsNothing(sqlConnection)) Then
                        sqlConnection.Close()
                        sqlConnection.Dispose()
                    End If


                    'Close database object if opened
                    If (Not IsNothing(db)) Then
                        db.CloseDB()
                    End If
                End Try
            End If

            ' Yes restarts the whole import. No leaves the loop and returns False.
            If (repeatOperationQuestion = True) Then
                Dim servicesStillRunningQuestion As MsgBoxResult
                servicesStillRunningQuestion = MsgBox("The ElvaRia Digital Video Recorder was not able to import the selected video to your ElvaRia Library Server." & vbCrLf & vbCrLf + sqlErrorString + "Please check your connection to the ElvaRia Library Server." & vbCrLf & vbCrLf & "Try again?", (MsgBoxStyle.YesNo + (MsgBoxStyle.Question + MsgBoxStyle.Critical)), "ElvaRia Digital Video Recorder")

                If servicesStillRunningQuestion = MsgBoxResult.Yes Then
                    repeatOperationQuestion = True
                Else
                    repeatOperationQuestion = False
                End If
            End If

        End While

        ' Also reached when the user declined a retry, and then False is returned because the
        ' video was not imported.
        Return Not errorHasHappened
    End Function

End Class
