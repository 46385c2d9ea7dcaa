Imports System
Imports System.IO
Imports System.Threading
Imports System.Xml.Linq
Imports ElvaRiaPackageUtil

''' -----------------------------------------------------------------------------
''' Project	 : ElvaRia.CvIO
''' Class	 : CvExtractor
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Controller of the Record Extraction Facility. It analyses the library into
''' CvState.RootCategory and extracts the selected records, each on a worker thread.
''' The worker reports through Progress and SignalHandle and ends with one of the
''' Finished or Aborted events, whose EventArgs is a CvEventArgs; the events are
''' raised on the worker thread.
''' </summary>
''' -----------------------------------------------------------------------------
Friend Class CvExtractor
    Inherits CvController

#Region " Member Variable"

    ' worker thread of the running process
    Private thdProc As Thread
    ' progress shared with the wait callback; the same object for the life of the extractor
    Private ReadOnly cntProgress As New CvProgress()
    ' library the records are read from
    Private cntDataSource As CvLibraryDataSource
    ' a stop the caller waits for reports no Aborted event
    Private blSilentStop As Boolean
    ' the process has reported its end (its worker may still run the handlers of that event)
    Private blProcEnded As Boolean = True

#End Region

#Region " Events"

    Public Event AnalyseAborted As EventHandler
    Public Event AnalyseFinished As EventHandler
    Public Event ExtractionAborted As EventHandler
    Public Event ExtractionFinished As EventHandler

#End Region

#Region " Public Property"

    Friend ReadOnly Property Progress() As CvProgress
        Get
            Return cntProgress
        End Get
    End Property

    ''' <summary>
    ''' The state of the worker thread; Unstarted before any process ran.
    ''' </summary>
    Public ReadOnly Property ProcessState() As ThreadState
        Get
            If thdProc Is Nothing Then Return ThreadState.Unstarted
            Return thdProc.ThreadState
        End Get
    End Property

    ''' <summary>
    ''' The library the records are read from. When none is given, the analysis loads the
    ''' library database of the library settings (CvState.DatabasePath, BinaryPath).
    ''' </summary>
    Friend Property DataSource() As CvLibraryDataSource
        Get
            Return cntDataSource
        End Get
        Set(ByVal Value As CvLibraryDataSource)
            cntDataSource = Value
        End Set
    End Property

#End Region

#Region " Public Method"

    Public Sub StartAnalyseNonCvVideoDetailsProcess()
        Call Me.StartProcess(AddressOf Me.AnalyseNonCvVideoDetails)
    End Sub

    ''' <summary>
    ''' Sets the destination (CvState.DestinationPath creates the folder) and starts the
    ''' extraction of the selected records into it.
    ''' </summary>
    Public Sub StartExtractVideoProcess(ByVal lpStrDestination As String)
        If String.IsNullOrEmpty(lpStrDestination) Then Throw New ArgumentException("No destination folder is given.")
        CvState.GetCurrentState().DestinationPath = lpStrDestination
        Call Me.StartProcess(AddressOf Me.ExtractVideos)
    End Sub

    Public Sub StopProcess()
        Call Me.StopProcess(True)
    End Sub

    ''' <summary>
    ''' Aborts the running process. blWaitForExit: wait until the worker has ended; such a
    ''' caller knows the process is over, so no Aborted event follows. Otherwise the Aborted
    ''' event reports the stop (its Exception a ThreadAbortException).
    ''' </summary>
    Public Sub StopProcess(ByVal blWaitForExit As Boolean)
        Dim thdRunning As Thread = thdProc
        If thdRunning Is Nothing OrElse Not thdRunning.IsAlive Then Exit Sub
        blSilentStop = blWaitForExit
        thdRunning.Abort()
        If blWaitForExit Then thdRunning.Join()
    End Sub

    ''' <summary>
    ''' Removes characters that a file or folder name cannot hold and trims the result.
    ''' </summary>
    Public Shared Function FilterIllegalCharacters(ByVal lpStrName As String) As String
        If lpStrName Is Nothing Then Return String.Empty
        Dim sb As New System.Text.StringBuilder(lpStrName.Length)
        For Each c As Char In lpStrName
            If "\/:*?""<>|".IndexOf(c) < 0 AndAlso Array.IndexOf(Path.GetInvalidFileNameChars(), c) < 0 Then sb.Append(c)
        Next
        Return sb.ToString().Trim().TrimEnd("."c)
    End Function

#End Region

#Region " Process"

    Private Sub StartProcess(ByVal lpProc As ThreadStart)
        If Not blProcEnded AndAlso (Me.ProcessState And (ThreadState.Unstarted Or ThreadState.Stopped Or ThreadState.Aborted)) = 0 Then
            Throw New InvalidOperationException("Another process is still running.")
        End If
        blSilentStop = False
        blProcEnded = False
        cntProgress.Initialize()
        thdProc = New Thread(lpProc)
        thdProc.IsBackground = True
        thdProc.Start()
    End Sub

    Private Sub UpdateProgress(ByVal dblProgress As Double, ByVal lpStrMessage As String)
        cntProgress.Progress = dblProgress
        cntProgress.Message = lpStrMessage
        Me.SignalHandle.Set()
    End Sub

    ''' <summary>
    ''' Builds CvState.RootCategory: every category of the library under its parent, and the
    ''' records that do not carry ElvaRia's content licence (licensed records are not extracted),
    ''' each under its category (the root when the category is unknown).
    ''' </summary>
    Private Sub AnalyseNonCvVideoDetails()
        Dim lpState As CvState = CvState.GetCurrentState()
        Try
            lpState.Initialize()
            Call Me.UpdateProgress(0, "Loading library...")
            If cntDataSource Is Nothing Then
                Dim net As New CvNetEx()
                lpState.DatabasePath = net.GetLibraryServerDatabasePath()
                lpState.BinaryPath = net.GetLibraryServerDataPath()
                Dim ds As New CvLibraryDataSource()
                ds.BinaryDirPath = lpState.BinaryPath
                ds.LoadLibraryContent(lpState.DatabasePath)
                cntDataSource = ds
            End If

            Dim dsLib As ElvaRiaVideo = cntDataSource.RawData
            Dim categories As New Dictionary(Of Integer, LibraryCategory)
            Dim childParent As New Dictionary(Of Integer, Integer)
            For Each row As ElvaRiaVideo.CV_CategoriesRow In dsLib.CV_Categories
                Dim cat As LibraryCategory = CvdbReader.TransformCategoryInfo(Of LibraryCategory)(row, Nothing, childParent)
                If cat.ID > 0 Then categories(cat.ID) = cat
            Next
            For Each cat As LibraryCategory In categories.Values
                Dim parent As LibraryCategory = Nothing
                If Not categories.TryGetValue(childParent(cat.ID), parent) OrElse parent Is cat Then parent = lpState.RootCategory
                cat.Parent = parent
                parent.Children.Add(cat)
            Next

            Dim intCount As Integer = dsLib.CV_Videos.Count
            Dim intIndex As Integer = 0
            For Each row As ElvaRiaVideo.CV_VideosRow In dsLib.CV_Videos
                intIndex += 1
                Using info As New ClkPackage()
                    CvdbReader.LoadCvDbRecordMainInfo(row, info)
                    If info.ID > 0 AndAlso Not info.LicensedByElvaRia Then
                        Call Me.UpdateProgress(intIndex / intCount, "Analysing " & info.Title & "...")
                        Dim rec As New CvRecord(info.ID, cntDataSource)
                        Dim cat As LibraryCategory = Nothing
                        If Not categories.TryGetValue(info.CategoryID, cat) Then cat = lpState.RootCategory
                        rec.Category = cat
                        cat.Videos.Add(rec)
                    End If
                End Using
            Next

            Call Me.UpdateProgress(1, "Analysis finished.")
            blProcEnded = True
            RaiseEvent AnalyseFinished(Me, New CvEventArgs())
        Catch lpEx As ThreadAbortException
            blProcEnded = True
            If Not blSilentStop Then RaiseEvent AnalyseAborted(Me, New CvEventArgs(Nothing, lpEx))
        Catch lpEx As Exception
            ElvaRiaPackageUtil.Log.LoggerManager(Of CvLogger).RecordMessage(lpEx, "Library analysis failed.", "{6C1F7C53-2B8E-4F0B-9D51-0E7B61F3A2D4}")
            blProcEnded = True
            RaiseEvent AnalyseAborted(Me, New CvEventArgs("The library could not be analysed.", lpEx))
        End Try
    End Sub

    ''' <summary>
    ''' Extracts every selected record into its own folder under the destination, laid out
    ''' as the category tree, with the parts that CvState's options choose.
    ''' </summary>
    Private Sub ExtractVideos()
        Dim lpState As CvState = CvState.GetCurrentState()
        Dim lpCurrent As CvRecord = Nothing
        Try
            lpState.NumExtractedVideos = 0
            Dim records As New List(Of CvRecord)
            Call CollectSelectedRecords(lpState.RootCategory, records)
            Dim dblTotal As Double = Math.Max(1, lpState.RootCategory.GetSelectedRecordSize())
            Dim dblDone As Double = 0

            For Each lpCurrent In records
                Call Me.UpdateProgress(dblDone / dblTotal, String.Format("Extracting {0} ({1} of {2})...", lpCurrent.Title, lpState.NumExtractedVideos + 1, records.Count))
                Call Me.ExtractRecord(lpCurrent, lpState)
                dblDone += lpCurrent.TotalSize
                lpState.NumExtractedVideos += 1
            Next
            lpCurrent = Nothing

            Call Me.UpdateProgress(1, String.Format("{0} videos extracted.", lpState.NumExtractedVideos))
            blProcEnded = True
            RaiseEvent ExtractionFinished(Me, New CvEventArgs())
        Catch lpEx As ThreadAbortException
            blProcEnded = True
            If Not blSilentStop Then RaiseEvent ExtractionAborted(Me, New CvEventArgs(Nothing, lpEx))
        Catch lpEx As Exception
            Dim sMessage As String = "The videos could not be extracted."
            If lpCurrent IsNot Nothing Then sMessage = String.Format("The video '{0}' could not be extracted.", lpCurrent.Title)
            ElvaRiaPackageUtil.Log.LoggerManager(Of CvLogger).RecordMessage(lpEx, sMessage, "{0D4B7E8A-5C2F-4A61-8E3B-7F9A1C6D2E05}")
            blProcEnded = True
            RaiseEvent ExtractionAborted(Me, New CvEventArgs(sMessage, lpEx))
        End Try
    End Sub

    Private Shared Sub CollectSelectedRecords(ByVal lpCategory As LibraryCategory, ByVal lpList As List(Of CvRecord))
        For Each child As LibraryCategory In lpCategory.Children
            Call CollectSelectedRecords(child, lpList)
        Next
        For Each rec As CvRecord In lpCategory.Videos
            If rec.Selected Then lpList.Add(rec)
        Next
    End Sub

    Private Sub ExtractRecord(ByVal lpRecord As CvRecord, ByVal lpState As CvState)
        Dim sDir As String = lpState.DestinationPath & lpRecord.CreateDirectoryIfNotExists(lpState.DestinationPath)
        Directory.CreateDirectory(sDir)
        Dim sName As String = FilterIllegalCharacters(lpRecord.Title)

        Using pkg As New ClkPackage()
            pkg.ReadLibraryRecord(lpRecord.ID, cntDataSource)

            If lpState.ExtractClkFile Then Call WriteClkFile(pkg, sDir & sName & ".clk")

            If lpState.ExtractCover AndAlso pkg.CoverImage IsNot Nothing AndAlso File.Exists(pkg.CoverImage.Path) Then
                File.Copy(pkg.CoverImage.Path, sDir & Path.GetFileName(pkg.CoverImage.Path), True)
            End If

            For Each chapter As ClkPackage.Chapter In pkg.Chapters
                Dim sChapter As String = FilterIllegalCharacters(String.Format("{0} - Chapter {1}", sName, chapter.Number))
                If lpState.ExtractChapter Then Call SaveExtracted(chapter, sDir & sChapter & chapter.Extension)
                If lpState.ExtractSubtitle AndAlso chapter.SubtitleFile IsNot Nothing AndAlso File.Exists(chapter.SubtitleFile.Path) Then
                    chapter.SubtitleFile.CopyTo(sDir & sChapter & ".srt")
                End If
            Next

            If lpState.ExtractResource Then
                For Each res As ClkPackage.Resource In pkg.Resources
                    Dim sRes As String = FilterIllegalCharacters(res.Title)
                    If sRes.Length = 0 Then sRes = "Resource " & res.Number
                    Call SaveExtracted(res, sDir & sRes & res.Extension)
                Next
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Writes the plain bytes of a library file (media files are stored encrypted) to the target.
    ''' </summary>
    Private Shared Sub SaveExtracted(ByVal lpFile As ClkPackage.AttachedFile, ByVal lpStrTarget As String)
        Dim sTemp As String = lpFile.Extract()
        Try
            File.Copy(sTemp, lpStrTarget, True)
        Finally
            File.Delete(sTemp)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the record as a .clk package in ClkFormat's layout: "CLK1", the header length, the
    ''' XML header, then the stored bytes of each file (media stay encrypted:
    ''' PackageDataEncrypted). The header is built until the file offsets it names fit its length.
    ''' </summary>
    Private Shared Sub WriteClkFile(ByVal pkg As ClkPackage, ByVal lpStrTarget As String)
        Dim files As New List(Of KeyValuePair(Of String, ClkPackage.AttachedFile))
        If pkg.CoverImage IsNot Nothing Then files.Add(New KeyValuePair(Of String, ClkPackage.AttachedFile)("CoverImage", pkg.CoverImage))
        For Each f As ClkPackage.AttachedFile In pkg.Chapters : files.Add(New KeyValuePair(Of String, ClkPackage.AttachedFile)("Chapter", f)) : Next
        For Each f As ClkPackage.AttachedFile In pkg.Audios : files.Add(New KeyValuePair(Of String, ClkPackage.AttachedFile)("Audio", f)) : Next
        For Each f As ClkPackage.AttachedFile In pkg.Images : files.Add(New KeyValuePair(Of String, ClkPackage.AttachedFile)("Image", f)) : Next
        For Each f As ClkPackage.AttachedFile In pkg.LearningObjects : files.Add(New KeyValuePair(Of String, ClkPackage.AttachedFile)("LearningObject", f)) : Next
        For Each f As ClkPackage.AttachedFile In pkg.Resources : files.Add(New KeyValuePair(Of String, ClkPackage.AttachedFile)("Resource", f)) : Next

        Dim sizes As New List(Of Long)
        Dim sums As New List(Of String)
        For Each f In files
            Using md5 = System.Security.Cryptography.MD5.Create(), data As New FileStream(f.Value.Path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                sizes.Add(data.Length)
                sums.Add(BitConverter.ToString(md5.ComputeHash(data)).Replace("-", String.Empty))
            End Using
        Next

        Dim inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        Dim header As Byte() = New Byte() {}
        Dim intLength As Integer = 0
        Do
            Dim root As New XElement("ClkPackage")
            For Each prop As Reflection.PropertyInfo In GetType(ClkPackage).GetProperties()
                If prop.GetSetMethod() Is Nothing OrElse prop.GetIndexParameters().Length > 0 Then Continue For
                Dim value As Object = prop.GetValue(pkg, Nothing)
                If value Is Nothing OrElse prop.Name = "DatabasePath" Then Continue For
                If TypeOf value Is DateTime Then
                    root.SetAttributeValue(prop.Name, CDate(value).ToString("o", inv))
                ElseIf TypeOf value Is [Enum] Then
                    root.SetAttributeValue(prop.Name, Convert.ToInt32(value, inv).ToString(inv))
                ElseIf TypeOf value Is String OrElse TypeOf value Is Integer OrElse TypeOf value Is Long OrElse TypeOf value Is Boolean Then
                    root.SetAttributeValue(prop.Name, Convert.ToString(value, inv))
                End If
            Next
            root.SetAttributeValue("PackageDataEncrypted", "True")
            If pkg.Category IsNot Nothing Then root.Add(New XElement("Category", New XAttribute("ID", pkg.Category.ID), New XAttribute("Title", If(pkg.Category.Title, ""))))
            If pkg.Series IsNot Nothing Then root.Add(New XElement("Series", New XAttribute("ID", pkg.Series.ID), New XAttribute("Name", If(pkg.Series.Name, ""))))
            For Each tag As CvTag In pkg.Tags
                root.Add(New XElement("Tag", New XAttribute("ID", tag.ID), New XAttribute("Name", If(tag.Name, ""))))
            Next
            Dim lngLocation As Long = 8 + intLength
            For i As Integer = 0 To files.Count - 1
                Dim f As ClkPackage.AttachedFile = files(i).Value
                Dim el As New XElement(files(i).Key, New XAttribute("ID", f.ID), New XAttribute("Number", f.Number),
                    New XAttribute("Title", If(f.Title, "")), New XAttribute("Extension", If(f.Extension, "")),
                    New XAttribute("Checksum", sums(i)), New XAttribute("Location", lngLocation), New XAttribute("Size", sizes(i)))
                If TypeOf f Is ClkPackage.Chapter Then el.Add(New XAttribute("Time", CType(f, ClkPackage.Chapter).Time))
                If TypeOf f Is ClkPackage.Audio Then el.Add(New XAttribute("Time", CType(f, ClkPackage.Audio).Time))
                root.Add(el)
                lngLocation += sizes(i)
            Next
            header = Text.Encoding.UTF8.GetBytes(root.ToString(SaveOptions.DisableFormatting))
            If header.Length <= intLength Then Exit Do
            intLength = header.Length
        Loop

        Using output As New FileStream(lpStrTarget, FileMode.Create, FileAccess.Write)
            Dim writer As New BinaryWriter(output)
            writer.Write(Text.Encoding.ASCII.GetBytes(ClkFormat.Signature))
            writer.Write(intLength)
            writer.Write(header)
            ' trailing spaces fill the header to the length the offsets were counted with
            For i As Integer = header.Length To intLength - 1 : writer.Write(CByte(32)) : Next
            writer.Flush()
            For Each f In files
                Using data As New FileStream(f.Value.Path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    data.CopyTo(output)
                End Using
            Next
        End Using
    End Sub

#End Region

#Region " Dispose"

    ''' <summary>
    ''' A running process is stopped (and waited for) before the signal handle is closed.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso Not blDisposed Then Call Me.StopProcess(True)
        MyBase.Dispose(disposing)
    End Sub

#End Region

End Class 'END CLASS DEFINITION CvExtractor
