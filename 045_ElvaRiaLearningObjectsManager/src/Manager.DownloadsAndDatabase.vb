' Runs the manager's download queue and writes downloaded learning objects into the library
' database. Items enter through populateDownloadList, which appends to the shared downloadList and
' adds an lvDownloads row at the same position; startDownload polls until shutdown and, while
' blDownload is set, walks the queue and hands each item to processDownloadItem until the item
' runs out of retries. processDownloadItem fetches ServerName/ID.zip into the item's status
' directory, checks the received size and then calls updateDatabase, which inserts CV_Videos and
' CV_LearningObjectFiles rows and copies the zip into the library data folder. Every status change
' goes through updateDownloadList, which addresses rows by index, so downloadList and lvDownloads
' must stay in the same order. The remaining helpers look up new row ids and category permissions,
' and add or delete categories and objects in the Jet database.
Imports System
Imports System.IO
Imports System.Data
Imports System.Data.OleDb
Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Threading
Imports C1.C1Zip
Imports CvControls
Imports ElvaRia.CvControls.Shell
Imports ElvaRia.CvControls.CSS
Imports ElvaRia.LearningObjects
Imports ElvaRiaPackageUtil
Imports ElvaRiaPackageUtil.Log
Imports ElvaRia.LearningObjects.Manager.Classes
Imports ElvaRia.LearningObjects.Manager.Forms
Imports ElvaRia.LearningObjects.Manager.Controls
Imports ElvaRia.LearningObjects.Manager.ErrorMessages
''' -----------------------------------------------------------------------------
''' <summary>
''' Main window for the Learning Objects Manager application
''' </summary>
''' <remarks>
''' This class contains all the main users interface and GUI interactions
''' </remarks>
''' -----------------------------------------------------------------------------
Partial Public Class Manager
    Inherits Form

#Region "Variable Declarations"

#Region "Class variables"

#Region "Public page level variables"

#End Region

#Region "Private page level variables"



#End Region

#End Region

#Region "GUI objects"

#Region "Form controls"
#End Region

#End Region

#Region "Form Enumerations"

#End Region

#End Region

#Region "METHODS"

#Region "Population methods"

    ''' <summary>
    ''' Depth-first search below ParentNode for the object node whose id equals loraxid and whose
    ''' enclosing category node has CategoryID equal to categoryID. Only category children are
    ''' examined or descended into. Each category's direct object children are checked before its
    ''' subcategories are searched, and the first match is returned. Returns Nothing when no
    ''' category at any depth holds a match.
    ''' </summary>
    Private Function findNodeByLoraxId(ByVal ParentNode As CVTreeNode, ByVal loraxid As String, ByVal categoryID As String) As CVTreeNode
        'return values
        Dim rtnNode As CVTreeNode
        Dim currentNode As CVTreeNode

        'code
        For Each currentNode In ParentNode.Nodes
            If currentNode.GetNodeType = CVNodeType.CVCategory Then
                For Each rtnNode In currentNode.Nodes
                    If rtnNode.GetNodeType = CVNodeType.CVObject Then
                        ' Both the category and the object must match. The same object id under a
                        ' different category is skipped, so one object filed in two categories is
                        ' told apart by categoryID.
                        If categoryID = currentNode.CVCategory.CategoryID And loraxid = rtnNode.CVObject.id Then
                            Return rtnNode

                        End If

                    End If
                Next

                ' Recursion descends into every category, not only the one with the wanted
                ' CategoryID, because that category may sit at any depth. rtnNode is reused here
                ' to carry the recursive result.
                rtnNode = findNodeByLoraxId(currentNode, loraxid, categoryID)
                If rtnNode IsNot Nothing Then
                    Return rtnNode

                End If

            End If

        Next

        'default return
        Return Nothing

    End Function


    '''<summary>
    '''Delete a node form the Treeview
    '''</summary>
    Public Sub removeNodeObject(ByRef node As TreeNode)
        If node IsNot Nothing Then
            ' A Nothing node is ignored. Remove takes the node, together with its child nodes, out
            ' of whatever tree holds it.
            node.Remove()
        End If

    End Sub

    ''' <summary>
    ''' Queues one item for download and shows it in lvDownloads. A Nothing item is ignored. The
    ''' item is added to downloadList and its row is added to lvDownloads while the downloadList
    ''' lock is held. The row therefore lands at the same index as the item, which the index-based
    ''' updates in updateDownloadList depend on.
    ''' </summary>
    Private Sub populateDownloadList(ByVal objItem As ObjectItemDownload)
        Dim lvItem As ListViewItem
        If objItem Is Nothing Then Exit Sub

        ' Every item starts in the waiting state, whatever state it had before, so startDownload
        ' treats it as not yet attempted.
        objItem.Status = ObjectItemDownload.statusCode.cvDownloadWaiting
        SyncLock downloadList
            downloadList.Add(objItem)
            ' BytesToRead accumulates the expected size of every queued item on the connection
            ' details. processDownloadItem later adds bytes read against this total to work out
            ' overall progress.
            objItem.WebAddressDetails.BytesToRead += objItem.FileSize


            ' downloadList is locked first and lvDownloads second. This is the same order as the
            ' outer lock above, so the pair is always taken the same way round.
            SyncLock lvDownloads
                ' Columns are added in a fixed order: ID, name, server, category, size, status,
                ' attempts. Status and attempts therefore sit at sub-item indexes 5 and 6, which
                ' updateDownloadList overwrites.
                lvItem = lvDownloads.Items.Add(objItem.ID)
                lvItem.SubItems.Add(objItem.Name)
                lvItem.SubItems.Add(objItem.WebAddressDetails.ServerName)
                If objItem.DestinationCategory.Initalised Then
                    lvItem.SubItems.Add(objItem.DestinationCategory.CategoryName())
                Else
                    ' An item without an initialised destination category shows "Select" in the
                    ' category column.
                    lvItem.SubItems.Add("Select")
                End If

                ' The size is shown in megabytes with two decimals. For example, 3145728 bytes
                ' gives 3145728 / 1024 / 1024 = 3, shown as "3.00 MB".
                lvItem.SubItems.Add(Format(objItem.FileSize / 1024 / 1024, "0.00") & " MB")
                lvItem.SubItems.Add(objItem.StatusText)
                lvItem.SubItems.Add(objItem.DownloadAttempts)
            End SyncLock
        End SyncLock
    End Sub


    ''' <summary>
    ''' Refreshes every queued row from its item. Offline items are removed from both downloadList
    ''' and lvDownloads, and the other rows get new status and attempt text.
    ''' </summary>
    Private Sub updateDownloadList()

        Dim objItem As ObjectItemDownload
        Dim i As Integer
        Dim lvItem As ListViewItem
        Dim arraySize As Integer

        SyncLock downloadList
            arraySize = downloadList.Count

            ' The walk runs from the last index down to 0. Removing entry i then only shifts
            ' entries already visited, so the rows still to be checked keep their indexes.
            For i = arraySize - 1 To 0 Step -1
                objItem = downloadList.GetObject(i)
                'if the objItem is downloading then update it to reflect its current status
                If objItem IsNot Nothing Then
                    If False And objItem.Status = ObjectItemDownload.statusCode.cvDownloadSuccess Then
                        'add the completed item to the completed list
                        lvItem = lvCompleted.Items.Add(objItem.ID)
                        lvItem.SubItems.Add(objItem.Name)
                        lvItem.SubItems.Add(objItem.WebAddressDetails.ServerName)
                        lvItem.SubItems.Add(objItem.DestinationCategory.CategoryName())
                        lvItem.SubItems.Add(Format(objItem.FileSize / 1024 / 1024, "0.00") & " MB")
                        lvItem.SubItems.Add(objItem.StatusText())
                        lvItem.SubItems.Add(objItem.DownloadAttempts)
                    ElseIf objItem.Status = ObjectItemDownload.statusCode.cvDownloadOffline Then
                        ' The item and its row are removed together at the same index so the list
                        ' and the view stay aligned.
                        downloadList.Remove(objItem)
                        lvDownloads.Items(i).Remove()
                    Else
                        'otherwise update the downloading item
                        Try

                            ' Sub-items 5 and 6 are the status and attempts columns set up in
                            ' populateDownloadList. Any exception here, such as a row that is not
                            ' there, is swallowed and the row is left unchanged.
                            lvDownloads.Items(i).SubItems(5).Text = objItem.StatusText
                            lvDownloads.Items(i).SubItems(6).Text = objItem.DownloadAttempts
                        Catch
                        End Try
                    End If

                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Updates the single row at index for objItem. index must be the item's position in both
    ''' downloadList and lvDownloads, as passed in by processDownloadItem from startDownload's queue
    ''' index.
    ''' </summary>
    Private Sub updateDownloadList(ByVal objItem As ObjectItemDownload, ByVal index As Integer)

        Dim lvItem As ListViewItem

        SyncLock downloadList

            ' A successful item leaves the queue and its row moves to lvCompleted. Every later
            ' item shifts down one place, which is why startDownload does not advance its index
            ' after a success.
            If objItem.Status = ObjectItemDownload.statusCode.cvDownloadSuccess Then
                downloadList.Remove(objItem)
                lvDownloads.Items(index).Remove()

                'add the completed item to the completed list
                lvItem = lvCompleted.Items.Add(objItem.ID)
                lvItem.SubItems.Add(objItem.Name)
                lvItem.SubItems.Add(objItem.WebAddressDetails.ServerName)
                lvItem.SubItems.Add(objItem.DestinationCategory.CategoryName())
                lvItem.SubItems.Add(Format(objItem.FileSize / 1024 / 1024, "0.00") & " MB")
                lvItem.SubItems.Add(objItem.StatusText())
                lvItem.SubItems.Add(objItem.DownloadAttempts)

            ElseIf objItem.Status = ObjectItemDownload.statusCode.cvDownloadOffline Then
                downloadList.Remove(objItem)
                lvDownloads.Items(index).Remove()
            Else
                'otherwise update the downloading item
                Try
                    ' Any state other than success or offline only rewrites the status and
                    ' attempts columns. An exception, such as an index with no row, is swallowed.
                    lvDownloads.Items(index).SubItems(5).Text = objItem.StatusText
                    lvDownloads.Items(index).SubItems(6).Text = objItem.DownloadAttempts
                Catch
                End Try

            End If

        End SyncLock
    End Sub
#End Region

#Region "download functions"

    ''' <summary>
    ''' Polling loop that runs until blShutdown is set. While blDownload is clear it only refreshes
    ''' the button image and the waiting count every 500 ms. Once blDownload is set it makes a pass
    ''' over the queue, one item per 100 ms tick, until the pass ends and clears the flag again.
    ''' </summary>
    Private Sub startDownload()
        Dim arraySize As Integer
        Dim failCount As Integer
        Dim cmpltCount As Integer
        Dim objItem As ObjectItemDownload
        Dim node As TreeNode
        Dim inode As TreeNode
        Dim intNodeIndex As Integer

        objItem = Nothing

        Do Until blShutdown
            'if the manager is not downloading then do the looping thing
            If Not blDownload Then
                ' Image 0 is shown while idle and image 1 while a pass runs.
                btnDownload.ImageIndex = 0
                Thread.Sleep(500)
                SyncLock downloadList
                    arraySize = downloadList.Count
                End SyncLock
                ' Example labels: a count of 1 shows "1 item waiting", 3 shows "3 items waiting",
                ' and 0 shows "No Downloads".
                If arraySize = 1 Then
                    lblDownloadStatus.Text = arraySize & " item waiting"
                ElseIf arraySize > 1 Then
                    lblDownloadStatus.Text = arraySize & " items waiting"
                Else
                    lblDownloadStatus.Text = "No Downloads"
                End If

            Else
                btnDownload.ImageIndex = 1
                SyncLock downloadList
                    arraySize = downloadList.Count
                End SyncLock

                'reset the download control variables
                failCount = 0
                cmpltCount = 0
                'loop through the download process while downloading is allowed
                Do While blDownload
                    ' The count is re-read on every tick because successful items are removed
                    ' during the pass and other code may queue new ones.
                    Thread.Sleep(100)
                    'update the array size
                    SyncLock downloadList
                        arraySize = downloadList.Count
                    End SyncLock
                    ' These checks end the pass after this iteration. With an empty queue both
                    ' counts are 0 >= 0, so the pass stops on its first check. Both counts are
                    ' reset when a new pass starts and whenever the index wraps to the start.
                    If (failCount >= arraySize) Or (cmpltCount >= arraySize) Then
                        'if the end of the array has been reached then reset
                        intNodeIndex = 0
                        blDownload = False
                    End If

                    lblDownloadStatus.Text = arraySize & " downloading"

                    'if the index number has reached the array size then reset the array pointer
                    If intNodeIndex >= arraySize Then
                        ' When the index runs past the end, the walk restarts at the first item.
                        ' Items that failed below their retry limit are then tried again.
                        intNodeIndex = 0
                        failCount = 0
                        cmpltCount = 0
                    End If
                    'if there are elements in the download array then loop through them.
                    If arraySize > 0 Then
                        SyncLock downloadList
                            objItem = downloadList.GetObject(intNodeIndex)
                        End SyncLock
                        ' txtRetry.Text is converted to a number for the comparison. For example,
                        ' with "3", items with 0, 1 or 2 attempts are tried again.
                        ' processDownloadItem adds one attempt before each real download, so an
                        ' item gets at most three downloads.
                        If objItem.DownloadAttempts < txtRetry.Text Then
                            If objItem.Status = ObjectItemDownload.statusCode.cvDownloadSuccess Then
                                ' An item already marked as success counts as complete and the
                                ' index is not advanced. Repeated ticks on it keep raising
                                ' cmpltCount until the end-of-pass check fires.
                                cmpltCount += 1
                            Else
                                ' node and inode are the tree nodes for the object and for its
                                ' category (both looked up from the root node). Either may be
                                ' Nothing, so every icon change is guarded.
                                node = findNode(tvCVCategories.Nodes.Item(0), objItem)
                                inode = findNodeByCategoryName(tvCVCategories.Nodes.Item(0), objItem, True)
                                If inode IsNot Nothing Then
                                    inode.SelectedImageIndex = nodeState.unttSearch
                                    inode.ImageIndex = nodeState.unttSearch
                                End If
                                If node IsNot Nothing Then
                                    node.SelectedImageIndex = nodeState.unttSearch
                                    node.ImageIndex = nodeState.unttSearch
                                End If
                                'then try to download the object
                                If Not processDownloadItem(objItem, intNodeIndex) Then
                                    ' On failure the item stays in the queue, so the index moves
                                    ' on to the next one and the nodes go back to the queued icon.
                                    intNodeIndex += 1

                                    If inode IsNot Nothing Then
                                        inode.SelectedImageIndex = nodeState.unttQueued
                                        inode.ImageIndex = nodeState.unttQueued
                                    End If
                                    If node IsNot Nothing Then
                                        node.SelectedImageIndex = nodeState.unttQueued
                                        node.ImageIndex = nodeState.unttQueued
                                    End If
                                Else
                                    ' On success the index is not advanced: updateDownloadList has
                                    ' removed the item, so the next item now sits at the same
                                    ' index.
                                    If inode IsNot Nothing Then
                                        inode.SelectedImageIndex = nodeState.unttDownloaded
                                        inode.ImageIndex = nodeState.unttDownloaded
                                    End If
                                    If node IsNot Nothing Then
                                        node.SelectedImageIndex = nodeState.unttDownloaded
                                        node.ImageIndex = nodeState.unttDownloaded
                                    End If

                                End If
                            End If
                        Else
                            'if the item has used all its attempts then count it as failed
                            failCount += 1
                            ' An item out of attempts is skipped and counted as failed. Once
                            ' failCount reaches the queue size, the check at the top of the loop
                            ' ends the pass.
                            intNodeIndex += 1
                        End If
                    End If

                Loop
                ' When the pass ends with an empty queue, the shared byte counters of the last
                ' processed item's connection are cleared and the bar is shown full, ready for the
                ' next batch.
                If arraySize = 0 Then
                    If Not (objItem Is Nothing) Then
                        objItem.WebAddressDetails.BytesToRead = 0
                        objItem.WebAddressDetails.AddBytesRead = 0
                        prgDownload.Value = 100
                    End If
                End If
                'set the download flag to false. This is important as it prevents the code from looping around again if no 
                ' objects were present at the start of the method.
                blDownload = False

            End If
        Loop

    End Sub

    ''' <summary>
    ''' Function to control the downloading of items in the download queue
    ''' </summary>
    ''' <param name="objItem">
    ''' An <see cref="ObjectItemDownload">ObjectItemDownload</see> object containing all the data required to downoad and process the learning object
    ''' </param>
    ''' <param name="index">
    ''' Specifies the index number of the <seealso cref="ObjectItemDownload">ObjectItemDownload</seealso> in the download array list
    ''' </param>
    ''' <returns>boolean: specify whether an item was successfully downloaded</returns>
    Private Function processDownloadItem(ByVal objItem As ObjectItemDownload, ByVal index As Integer) As Boolean
        'initalise objects
        Dim success As Boolean

        'prempt the function status
        success = False
        ' The connection is built from the item's WebAddressDetails, whose BytesToRead total was
        ' grown in populateDownloadList. Its TotalProgress therefore reflects all items queued for
        ' that server, not only this one.
        Dim objWReq As New WebAddressConnection(objItem.WebAddressDetails)

        'start the download
        Dim fileSizeOriginal As Long
        Dim calcCompleteFileSize As Long
        Dim downloadProgress As Integer
        Dim ServerName As String = objWReq.ServerName

        ' An item flagged as already downloaded skips the network. Its stored FileSize is used as
        ' both the expected and received size, so the size checks below pass and the item goes
        ' straight to the database step.
        If objItem.HasDownloaded Then
            'if the object has already been downloaded then skip it
            fileSizeOriginal = objItem.FileSize
            calcCompleteFileSize = fileSizeOriginal
            objItem.DownloadAttempts = 0
            objItem.Status = ObjectItemDownload.statusCode.cvDownloadComplete
            updateDownloadList(objItem, index)
            ' The skipped item's bytes still count as read, so overall progress advances as if it
            ' had been downloaded.
            objWReq.AddBytesRead += objItem.FileSize
            downloadProgress = objWReq.TotalProgress()
            prgDownload.Value = downloadProgress
        Else
            'if not then download it
            objItem.DownloadAttempts += 1
            ' The attempt was counted just above, before any network work, so a request that is
            ' aborted, times out or fails still uses up one retry.
            objItem.Status = ObjectItemDownload.statusCode.cvDownloading
            updateDownloadList(objItem, index)

            'start the download
            objWReq.getWebRequest((objWReq.ServerName & "/" & objItem.ID & ".zip"), Nothing, Nothing, CInt(txtTimeOut.Text), True)

            'periodically update the progress bar
            Do While objWReq.IsConnecting

                'if the shutdown of the download required then send it an update to close the connections etc.
                If blDownload = False Then objWReq.Abort()

                'pause
                Thread.Sleep(100)
                'update the downloaded value if a download is occuring
                prgDownload.Value = objWReq.TotalProgress()

            Loop


            '*****************************************************************************************
            'Check for errors
            '*****************************************************************************************
            fileSizeOriginal = objWReq.ContentLength
            ' A negative ContentLength reports a failure: -1 maps to no file, and -2 and -4 (the
            ' server's 403 answer) to no permission.
            If fileSizeOriginal = -1 Then
                ' Error exits save the status and return False without reaching the common
                ' SaveStatus at the end. startDownload then moves past the item and retries it on
                ' a later pass.
                objItem.Status = ObjectItemDownload.statusCode.cvNoFileError
                updateDownloadList(objItem, index)
                objItem.SaveStatus()
                Return success
            ElseIf fileSizeOriginal = -2 OrElse fileSizeOriginal = -4 Then
                objItem.Status = ObjectItemDownload.statusCode.cvNoFilepermissions
                updateDownloadList(objItem, index)
                objItem.SaveStatus()
                Return success
            ElseIf fileSizeOriginal = -3 Then

            End If

            'if all if ok then download it
            objItem.Status = ObjectItemDownload.statusCode.cvWriteToStream
            ' Any ContentLength of -3 or zero and above reaches this point. The response body is
            ' written to StatusDirectory\ID.zip, which is the path every later check, delete and
            ' updateDatabase use.
            updateDownloadList(objItem, index)
            objWReq.writeToStream(objItem.StatusDirectory & "\" & objItem.ID & ".zip", True)


            'periodically update the progress bar
            Do While objWReq.IsDownloading

                'if the shutdown of the download required then send it an update to close the connections etc.
                If blDownload = False Then objWReq.Abort()

                'pause
                Thread.Sleep(100)
                'update the downloaded value if a download is occuring
                prgDownload.Value = objWReq.TotalProgress()

            Loop

            'check to see if the remote file has been successfully downloaded
            calcCompleteFileSize = objWReq.ReceivedBytes
        End If

        ' A received count of -1 is reported with this status, and any partly written zip is
        ' deleted so a retry starts from nothing. A failed delete is ignored.
        If calcCompleteFileSize = -1 Then
            objItem.Status = ObjectItemDownload.statusCode.zalroNexError
            updateDownloadList(objItem, index)
            If File.Exists(objItem.StatusDirectory & "\" & objItem.ID & ".zip") Then
                Try
                    File.Delete(objItem.StatusDirectory & "\" & objItem.ID & ".zip")
                Catch ex As Exception

                End Try
            End If

        ElseIf calcCompleteFileSize = 0 Then
            ' Zero bytes received is treated as a timeout, and any empty or partial file is
            ' removed.
            objItem.Status = ObjectItemDownload.statusCode.cvDownloadTimeOut
            updateDownloadList(objItem, index)

            If File.Exists(objItem.StatusDirectory & "\" & objItem.ID & ".zip") Then
                Try
                    File.Delete(objItem.StatusDirectory & "\" & objItem.ID & ".zip")
                Catch ex As Exception

                End Try
            End If

        ElseIf (calcCompleteFileSize <> fileSizeOriginal) And calcCompleteFileSize > 0 Then
            'if a full file was not downloaded then remove the file
            If totalBytesRead > ((calcCompleteFileSize / prgDownload.Tag) * 100) Then
                ' The partial download's share of progress is taken off totalBytesRead, scaled by
                ' prgDownload.Tag. For example, 512000 bytes received with a Tag of 1024000 gives
                ' 512000 / 1024000 * 100 = 50; a total of 80 drops to 30, and a total of 40 is
                ' clamped to 0.
                totalBytesRead -= ((calcCompleteFileSize / prgDownload.Tag) * 100)
            Else
                totalBytesRead = 0
            End If
            objItem.Status = ObjectItemDownload.statusCode.cvDownloadNoData
            updateDownloadList(objItem, index)

            If File.Exists(objItem.StatusDirectory & "\" & objItem.ID & ".zip") Then
                Try
                    File.Delete(objItem.StatusDirectory & "\" & objItem.ID & ".zip")
                Catch ex As Exception

                End Try
            End If

        Else
            ' Reached when the received count equals the expected size, or is a negative value
            ' other than -1. The received count is stored as the item's size before the database
            ' insert.
            objItem.FileSize = calcCompleteFileSize

            'then insert the data into the database
            objItem.Status = ObjectItemDownload.statusCode.cvDownloadSaveToDatabase
            updateDownloadList(objItem, index)

            ' updateDatabase returns 0 for success and 1 after it has undone its own inserts. Only
            ' success resets the attempts and returns True; the other codes leave the item to be
            ' retried.
            Select Case updateDatabase(objItem)
                Case 0
                    objItem.Status = ObjectItemDownload.statusCode.cvDownloadSuccess
                    updateDownloadList(objItem, index)
                    objItem.DownloadAttempts = 0
                    success = True

                Case 1
                    ' On a database failure the downloaded zip is also deleted, so the next
                    ' attempt downloads it again instead of reusing a file that failed to import.
                    objItem.Status = ObjectItemDownload.statusCode.cvDownloadDatabaseError
                    updateDownloadList(objItem, index)

                    If File.Exists(objItem.StatusDirectory & "\" & objItem.ID & ".zip") Then
                        Try
                            File.Delete(objItem.StatusDirectory & "\" & objItem.ID & ".zip")
                        Catch ex As Exception

                        End Try
                    End If

                Case 2
                    'if an error occured then mark the download as an error
                    objItem.Status = ObjectItemDownload.statusCode.cvDownloadZipAttributesError
                    updateDownloadList(objItem, index)

                Case 3
                    'if an error occured then mark the download as an error
                    objItem.Status = ObjectItemDownload.statusCode.cvXMLDatabaseError
                    updateDownloadList(objItem, index)

            End Select
        End If

        'update the object status
        objItem.SaveStatus()

        ' The final status is saved by SaveStatus just above before returning, on success and on
        ' every post-download failure.
        Return success
    End Function


#End Region

    Private Function updateDatabase(ByVal objItem As ObjectItemDownload) As Integer
        Dim dtrNewObject As DataRow

        Dim strObjectId As String = String.Empty
        Dim strIndexPageName As String = String.Empty
        Dim strSqlQuery As String = String.Empty
        Dim fiZipFile As FileInfo = Nothing
        Dim fiTarget As FileInfo = Nothing
        Dim zipFile As C1ZipFile = Nothing
        Dim slDb As Database = Nothing
        Dim intPermissionValue As Integer = 0

        Try
            ' The path must match the one processDownloadItem wrote to: StatusDirectory\ID.zip.
            fiZipFile = New FileInfo(Path.Combine(objItem.StatusDirectory, String.Concat(objItem.ID, ".zip")))
            If Not fiZipFile.Exists Then
                Throw New FileNotFoundException(String.Concat("Cannot find the target learning object file. File: ", fiZipFile.FullName))
            End If

            'check the file whether is zip format
            zipFile = New C1ZipFile
            ' A missing file or a non-zip file is raised as an exception so that the single outer
            ' Catch turns it into return code 1.
            If Not C1ZipFile.IsZipFile(fiZipFile.FullName) Then
                Throw New FormatException(String.Concat("The target learning object file is not in Zip format. File: ", fiZipFile.FullName))
            End If

            zipFile.Open(fiZipFile.FullName)
            ' Entries are scanned in archive order, and the first one whose name ends with any of
            ' the four page names wins. For example, entries "a/default.htm" then "index.html"
            ' give "a/default.htm". If none match, the entry point is stored as an empty string.
            For Each entry As C1ZipEntry In zipFile.Entries
                If entry.FileName.EndsWith("index.html") Then
                    strIndexPageName = entry.FileName
                    Exit For
                ElseIf entry.FileName.EndsWith("index.htm") Then
                    strIndexPageName = entry.FileName
                    Exit For
                ElseIf entry.FileName.EndsWith("default.htm") Then
                    strIndexPageName = entry.FileName
                    Exit For
                ElseIf entry.FileName.EndsWith("default.html") Then
                    strIndexPageName = entry.FileName
                    Exit For
                End If
            Next

            'update the database
            dtrNewObject = globalDataset.Tables("Videos").NewRow
            slDb = New Database(LibraryDatabasePath)

            Try
                ' A failed permission lookup is logged and the insert goes ahead with permission
                ' 0.
                intPermissionValue = GetCategoryPermission(objItem.DestinationCategory.CategoryID)
            Catch ex As Exception
                LoggerManager(Of ElvaRiaPackageUtil.CvLogger).RecordMessage(ex, "Error occurs while retrieving the category's permission value", "{7A2A310C-CEA3-4C45-85CB-BCDAD379E66A}")
            End Try

            'Update information into Videos table
            Try
                ' ObjectTypeID is fixed at 5 for these rows. Single quotes in the text values are
                ' doubled so they stay inside the SQL string literals.
                strSqlQuery = String.Format("INSERT INTO CV_Videos (CategoryID, VideoTitle, Producer, ItemCode, Description, ObjectTypeID, PermissionValue) VALUES ({0}, '{1}', '{2}', '{3}', '{4}', 5, {5})" _
                                            , objItem.DestinationCategory.CategoryID _
                                            , objItem.Name.Replace("'", "''") _
                                            , "Le@rning Federation" _
                                            , objItem.ID.Replace("'", "''") _
                                            , objItem.Description.Replace("'", "''") _
                                            , intPermissionValue)

                slDb.ExecuteNonQuery(strSqlQuery)
            Catch ex As Exception
                Throw ex
            End Try

            'Update information into LearningObjectfiles table
            Try
                ' The new video's ID is read back as the highest ID with this title. A title
                ' shared with older rows still resolves to this insert, the newest one. -1 means
                ' the row could not be found and aborts the import.
                strObjectId = CStr(getLastID(objItem.Name))
                If strObjectId = "-1" Then
                    Throw New InvalidOperationException(String.Concat("Cannot find the new video row. Title: ", objItem.Name))
                End If

                ' FileSize is stored in kilobytes, rounded by CInt. For example, 1500000 bytes /
                ' 1024 = 1464.84, stored as 1465.
                strSqlQuery = String.Format("INSERT INTO CV_LearningObjectFiles (LearningObjectID, FileExtension, FileSize, EntryPoint, LORAXID, VersionID, PermissionValue) VALUES ({0}, '.zip', {1}, '{2}', '{3}', {4}, {5})" _
                                           , CInt(strObjectId) _
                                           , CInt(fiZipFile.Length / 1024) _
                                           , strIndexPageName.Replace("'", "''") _
                                           , objItem.ID.Replace("'", "''") _
                                           , CInt(objItem.VersionID) _
                                           , intPermissionValue)

                slDb.ExecuteNonQuery(strSqlQuery)
            Catch ex As Exception
                Throw ex
            End Try

            'put Zip file into ElvaRia Data folder
            Try
                ' The target name is the ID of the newest CV_LearningObjectFiles row for this
                ' video, that is, the row inserted just above. The LearningObjects folder is
                ' created if needed, and an existing file of that name is overwritten.
                fiTarget = New FileInfo(Path.Combine(LibraryDataPath, "LearningObjects\" & getLastObjectID(strObjectId) & ".zip"))
                If Not fiTarget.Directory.Exists Then
                    fiTarget.Directory.Create()
                End If
                File.Copy(fiZipFile.FullName, fiTarget.FullName, True)
            Catch ex As Exception
                Throw ex
            End Try

            Return 0

        Catch ex As Exception
            ' Cleanup runs only once a positive video ID has been read back. A failure before that
            ' point, or a "-1" ID, skips it.
            Console.WriteLine(ex.ToString)
            ' Rows already inserted for this object are removed so a later attempt starts clean.
            If slDb IsNot Nothing AndAlso strObjectId <> String.Empty AndAlso CInt(strObjectId) > 0 Then
                Try
                    Using cnn As OleDbConnection = slDb.GetConnection()
                        cnn.Open()
                        ' File rows are deleted before the video row they refer to. Both commands
                        ' bind the same ID.
                        For Each deleteQuery As String In {"DELETE FROM CV_LearningObjectFiles WHERE LearningObjectID = ?", "DELETE FROM CV_Videos WHERE ID = ?"}
                            Using cmd As New OleDbCommand(deleteQuery, cnn)
                                ' OleDb binds parameters by position, so the name given here does
                                ' not matter; it fills the single ? in each command.
                                cmd.Parameters.AddWithValue("@ID", CInt(strObjectId))
                                cmd.ExecuteNonQuery()
                            End Using
                        Next
                    End Using
                Catch
                End Try
            End If
            ' Errors raised while cleaning up are swallowed, so the caller still gets code 1.
            Return 1

        Finally
            ' Runs on every path, including the returns above, so the database object is disposed
            ' and the zip archive closed after both success and failure.
            If slDb IsNot Nothing Then slDb.Dispose()
            If zipFile IsNot Nothing Then zipFile.Close()
        End Try

    End Function


    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Function name: getLastID()
    'Top Level Function
    ''
    'Purpose: find the id of the last video inserted with the given title
    'Parameters: video title
    'Return value: video id, -1 if not found
    'History: created 20070424
    ''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Function getLastID(ByVal videoTitleId As String) As Integer
        Dim Cmd As OleDbCommand
        Dim Cnn As OleDbConnection = Nothing
        Dim Dtr As OleDbDataReader = Nothing
        ' -1 is returned when no row matches or when the query fails.
        Dim lastId As Integer = -1

        Try
            ' A Jet OLE DB connection is opened directly on LibraryDatabasePath, separate from the
            ' Database helper used by the callers.
            Cnn = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & LibraryDatabasePath & ";Persist Security Info=False")
            Cnn.Open()

            ' TOP 1 with ORDER BY id DESC returns the largest ID among rows with this title. The
            ' @VideoTitle name is matched by position, because OleDb parameters are positional.
            Cmd = New OleDbCommand("SELECT top 1 id FROM CV_Videos WHERE VideoTitle = @VideoTitle order by id desc", Cnn)
            Cmd.Parameters.Add(New OleDbParameter("@VideoTitle", OleDbType.VarChar))
            Cmd.Parameters("@VideoTitle").Value = videoTitleId
            Dtr = Cmd.ExecuteReader()
            If Dtr.Read Then
                lastId = CInt(Dtr("ID"))
            End If

            Dtr.Close()
            Cnn.Close()
        Catch ex As Exception
            Dim msg As String = ex.ToString
            ' Errors are shown in a message box and the function still returns -1, which
            ' updateDatabase treats as a failed lookup.
            MsgBox(msg)
        Finally
            ' These repeat the closes from the Try block so that they also happen after an
            ' exception; closing an already closed reader or connection is allowed.
            If Dtr IsNot Nothing Then Dtr.Close()
            If Cnn IsNot Nothing Then Cnn.Close()
        End Try
        Return lastId
    End Function

    ''' <summary>
    ''' Returns the largest CV_LearningObjectFiles ID for the given video ID, or -1 when none is
    ''' found or the query fails. updateDatabase uses it to name the copied zip file.
    ''' </summary>
    Private Function getLastObjectID(ByVal objectId As String) As Integer
        Dim Cmd As OleDbCommand
        Dim Cnn As OleDbConnection = Nothing
        Dim Dtr As OleDbDataReader = Nothing
        Dim lastId As Integer = -1

        Try
            Cnn = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & LibraryDatabasePath & ";Persist Security Info=False")
            Cnn.Open()

            Cmd = New OleDbCommand("SELECT top 1 id FROM CV_LearningObjectFiles WHERE LearningObjectID = @objectId order by id desc", Cnn)
            Cmd.Parameters.Add(New OleDbParameter("@objectId", OleDbType.Integer))
            ' The string ID is assigned to an integer parameter, and the provider converts it when
            ' the command runs.
            Cmd.Parameters("@objectId").Value = objectId
            Dtr = Cmd.ExecuteReader()
            If Dtr.Read Then
                lastId = CInt(Dtr("ID"))
            End If

            Dtr.Close()
            Cnn.Close()
        Catch ex As Exception
            Dim msg As String = ex.ToString
            MsgBox(msg)
        Finally
            If Dtr IsNot Nothing Then Dtr.Close()
            If Cnn IsNot Nothing Then Cnn.Close()
        End Try
        Return lastId

    End Function
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Function name: AddCategoryFolderToDB()
    'Top Level Function
    ''
    'Purpose: insert a new category into the database
    'Parameters: Category name, parent category ID
    'Return value: new category ID, -1 on error
    'History: created 20070424
    ''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Function AddCategoryFolderToDB(ByVal lpStrCateTitle As String, ByVal intParentCateId As Integer) As Integer
        Dim cvVideo As ElvaRiaPackageUtil.ElvaRiaVideo = Nothing
        Dim cateRow As ElvaRiaPackageUtil.ElvaRiaVideo.CV_CategoriesRow = Nothing
        Dim dbEngine As Database = Nothing
        Try
            cvVideo = New ElvaRiaPackageUtil.ElvaRiaVideo
            ' Constraints are turned off so a lone category row can be added without the related
            ' tables of the typed dataset being loaded.
            cvVideo.EnforceConstraints = False

            dbEngine = New Database(LibraryDatabasePath)

            cateRow = cvVideo.CV_Categories.NewCV_CategoriesRow

            With cateRow
                .ParentID = intParentCateId
                .CategoryTitle = lpStrCateTitle
            End With

            cvVideo.CV_Categories.AddCV_CategoriesRow(cateRow)

            ' Update sends the pending insert for the CV_Categories table through the Database
            ' helper.
            dbEngine.Update(cvVideo, cvVideo.CV_Categories.TableName)
            ' The row's ID is read after Update, so the caller gets whatever value the row holds
            ' once Database.Update has run.
            Return cateRow.ID
        Catch ex As ThreadAbortException
            ' A thread abort is passed on unchanged instead of being turned into -1 by the general
            ' handler below.
            Throw ex
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
            Return -1
        Finally
            If dbEngine IsNot Nothing Then dbEngine.Dispose()
            If cvVideo IsNot Nothing Then cvVideo.Dispose()
        End Try
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Function name: RemoveCategoryFromDB()
    'Top Level Function
    ''
    'Purpose: delete a category from the database
    'Parameters: category ID
    'Return value: number of deleted rows, -1 on error
    'History: created 20070926 
    ''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Function RemoveCategoryFromDB(ByVal intCateId As Integer) As Integer
        ' The default is 0, which is also returned when no row has the given ID.
        RemoveCategoryFromDB = 0
        Dim strSqlQuery As String = String.Empty
        Dim dbEngine As Database = Nothing
        Try
            ' Only the category row itself is deleted. Its subcategories and learning objects are
            ' left untouched.
            strSqlQuery = String.Format("DELETE FROM CV_Categories WHERE ID = {0};", intCateId)

            dbEngine = New Database(LibraryDatabasePath)
            ' The result is the affected row count from ExecuteNonQuery, so 1 means the category
            ' was deleted. Errors give -1.
            RemoveCategoryFromDB = dbEngine.ExecuteNonQuery(strSqlQuery)

        Catch ex As ThreadAbortException
            Throw ex
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
            RemoveCategoryFromDB = -1
        Finally
            If dbEngine IsNot Nothing Then dbEngine.Dispose()
        End Try
    End Function


    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Function name: RemoveLearningObjectFromDB()
    'Top Level Function
    ''
    'Purpose: delete a learning object and its files from the database
    'Parameters: learning object ID, category ID
    'Return value: success
    'History: created 20070926 
    ''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Function RemoveLearningObjectFromDB(ByVal lpStrObjId As String, ByVal intCateId As Integer) As Boolean
        Dim strSqlQuery As String = String.Empty
        Dim lngAffectedRows As Integer
        Dim cvVideo As ElvaRiaPackageUtil.ElvaRiaVideo = Nothing
        Dim slDb As Database = Nothing

        Try
            cvVideo = New ElvaRiaPackageUtil.ElvaRiaVideo
            cvVideo.EnforceConstraints = False
            slDb = New Database(LibraryDatabasePath)
            ' LIKE is used without added wildcards, so an ID without % or _ matches ItemCode
            ' exactly. The ID's quotes are doubled. Only video rows in the given category are
            ' loaded.
            strSqlQuery = String.Format("SELECT * FROM CV_Videos WHERE CategoryID = {0} AND ItemCode LIKE '{1}';", intCateId, lpStrObjId.Replace("'", "''"))
            slDb.Fill(cvVideo, cvVideo.CV_Videos.TableName, strSqlQuery)

            ' For each matching video, its file rows are deleted at once and the video row is only
            ' marked for deletion in the dataset.
            For Each row As ElvaRiaPackageUtil.ElvaRiaVideo.CV_VideosRow In cvVideo.CV_Videos.Rows
                lngAffectedRows = 0
                Try
                    'deleted data from database
                    'delete LOF
                    strSqlQuery = String.Format("DELETE FROM CV_LearningObjectFiles WHERE LearningObjectID = {0};", row.ID)
                    lngAffectedRows = slDb.ExecuteNonQuery(strSqlQuery)

                    ' If deleting the file rows throws, this line is skipped, the video row stays
                    ' unmarked, and the loop goes on to the next row.
                    row.Delete()

                Catch ex As ThreadAbortException
                    Throw ex
                Catch ex As Exception
                    Console.WriteLine(ex.ToString)
                End Try
            Next

            ' All video rows marked above are deleted from the database in this one Update call.
            slDb.Update(cvVideo, cvVideo.CV_Videos.TableName)
            ' True is also returned when no row matched or a row's deletion was skipped. Only an
            ' exception outside the loop gives False.
            Return True

        Catch ex As ThreadAbortException
            Throw ex
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
            Return False
        Finally
            If slDb IsNot Nothing Then slDb.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the PermissionValue of the category with categoryId. A missing category or any error
    ''' other than a thread abort gives 0, which updateDatabase stores as the permission of new
    ''' rows.
    ''' </summary>
    Private Function GetCategoryPermission(ByVal categoryId As Integer) As Integer
        Dim intPermissionValue As Integer = 0
        Dim strSqlQuery As String = String.Empty
        Dim cvVideo As ElvaRiaPackageUtil.ElvaRiaVideo = Nothing
        Dim slDb As Database = Nothing

        Try
            cvVideo = New ElvaRiaPackageUtil.ElvaRiaVideo
            cvVideo.EnforceConstraints = False
            slDb = New Database(LibraryDatabasePath)
            strSqlQuery = String.Format("SELECT * FROM CV_Categories WHERE ID = {0};", categoryId)
            ' The typed CV_Categories table is filled with at most the one row whose ID matches.
            slDb.Fill(cvVideo, cvVideo.CV_Categories.TableName, strSqlQuery)

            ' FirstOrDefault gives Nothing when the category was not found, which leaves the
            ' default of 0.
            Dim category As ElvaRiaPackageUtil.ElvaRiaVideo.CV_CategoriesRow = _
                cvVideo.CV_Categories.FirstOrDefault

            If category IsNot Nothing Then
                intPermissionValue = category.PermissionValue
            End If

        Catch ex As ThreadAbortException
            Throw ex
        Catch ex As Exception
            ' The error is logged, not raised, so callers get 0 instead of an exception.
            LoggerManager(Of ElvaRiaPackageUtil.CvLogger).RecordMessage(ex, "Error occurs while retrieving the category's permission value", "{6836C39F-3DB1-4FD1-B6CD-51F5D4C4C568}")
        Finally
            If slDb IsNot Nothing Then
                slDb.Dispose()
            End If
        End Try


        Return intPermissionValue
    End Function

#End Region

    ''' <summary>
    ''' Delegate type for a method that takes a parent node, a node and an expand flag, letting such
    ''' a tree refresh be passed or invoked as a delegate.
    ''' </summary>
    Private Delegate Sub refreshTree(ByVal parentNode As CVTreeNode, ByVal Node As CVTreeNode, ByVal ExpandParent As Boolean)

End Class
