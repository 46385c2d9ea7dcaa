' Builds the manager's two views of learning objects: a category tree read from the library's
' Access database and an object tree filled from downloaded source indexes. Library paths, the
' cache folder and the server address come from the library component or the registry, with a temp
' folder and a built-in server name as fallbacks. LoraxConnect starts startLoraxConnection on a
' worker thread, which tests the server, downloads its summary into the cache folder and streams
' the parsed objects into the tree through loadFromSource. The shared flag blLoraxConnect lets
' LoraxDisconnect stop the download polling loops.
Imports System.Threading
Imports System.IO
Imports Microsoft.Win32
Imports System.Data

Partial Public Class Manager
    Inherits System.Windows.Forms.Form

    Private Const DEFAULT_LORAX_SERVER_ADDRESS As String = "objectserver.example"

#Region " Variables "

#End Region


    ''' <summary>
    ''' Rebuilds sourceList from scratch, so any source lists held from earlier calls are dropped.
    ''' Only a file named exactly local.resp in the top level of the cache folder is picked up. Its
    ''' objects go under localNode.
    ''' </summary>
    Public Sub firstlocalload()
        sourceList = New ObjectSourceList

        Dim diTempLO As New DirectoryInfo(TempLOFilesPath)
        'Find local
        For Each fiLORESP As FileInfo In diTempLO.GetFiles("local.resp")
            Dim objList As New ObjectList(fiLORESP.DirectoryName, fiLORESP.Name)
            objList.ObjectType = "Local Source"
            objList.WebAddressDetails = New WebAddressDetails(fiLORESP.Name.Replace(".resp", ""))
            objList.ServerName = fiLORESP.Name.Replace(".resp", "")
            sourceList.Add(objList)
            objList.Found = 0
            objList.NotFound = 0
            ' Found and NotFound are zeroed just before loading because loadFromSource adds its
            ' counts to these stored values.
            objList.Load(False, True)
            'Clear any current nodes.
            If (localNode.GetNodeCount(False) > 0) Then
                localNode.Nodes.Clear()
            End If


            ' Blocks the calling thread, polling every 10 ms, until the list reports its download
            ' finished; only then are all LoadedCount items passed to loadFromSource in one call.
            While objList.IsDownloaded = False
                Thread.Sleep(10)
            End While

            loadFromSource(objList, 0, objList.LoadedCount - 1, True, False)
            prgLocalProgress.Value = 100
        Next
    End Sub

#Region " private functions "

    ''' <summary>
    ''' Fills globalDataset with four tables: Categories, Videos (object type 5 only),
    ''' LearningObjects, and LearningObjectsVideos, a join that pairs each video's CategoryID and
    ''' title with its LORAX ID for the category tree. Returns True even when a fill fails, because
    ''' the inner handler only shows the message; False comes only from a failure outside it.
    ''' </summary>
    Private Function loadDataset() As Boolean
        Try
            Dim conn As OleDb.OleDbConnection = _
                 New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;" _
                 & "Data Source=" & LibraryDatabasePath & ";" _
                 & "Persist Security Info=False")
            ' An open failure is ignored here, so it surfaces as an error in the first Fill and is
            ' reported with the -5638 message.
            Try
                conn.Open()
            Catch ex As Exception
            End Try

            ' DataSet.Clear empties the rows of every existing table, so calling this again
            ' refills the tables instead of appending duplicate rows.
            Try
                ' -----------------------------------------
                globalDataset.Clear()
                'Refresh the categories, notes,
                ' -----------------------------------------

                Dim cmdCategorySelect As OleDb.OleDbCommand = _
                    New OleDb.OleDbCommand("SELECT * From CV_Categories order by CategoryTitle asc", conn)
                cmdDACategories.SelectCommand = cmdCategorySelect
                cmdDACategories.Fill(globalDataset, "Categories")


                Dim cmdVideosSelect As OleDb.OleDbCommand = _
                    New OleDb.OleDbCommand("SELECT * From CV_Videos WHERE ObjectTypeID = 5", conn)
                cmdDAVideos.SelectCommand = cmdVideosSelect
                cmdDAVideos.UpdateCommand = New OleDb.OleDbCommand("SELECT * From CV_Videos WHERE ObjectTypeID = 5", conn)
                cmdDAVideos.Fill(globalDataset, "Videos")


                Dim cmdMaterialNotes As OleDb.OleDbCommand = _
                    New OleDb.OleDbCommand("SELECT * FROM CV_LearningObjectFiles", conn)
                cmdDALearningObjectFiles.SelectCommand = cmdMaterialNotes
                cmdDALearningObjectFiles.Fill(globalDataset, "LearningObjects")


                ' The Videos adapter is reused for the join, so after this its SelectCommand is
                ' the join query, not the Videos query.
                cmdMaterialNotes = _
                    New OleDb.OleDbCommand("SELECT CV_Videos.CategoryID as CategoryID, CV_Videos.VideoTitle as Name, CV_LearningObjectFiles.LORAXID as LoraxID FROM CV_Videos INNER JOIN CV_LearningObjectFiles ON CV_Videos.ID = CV_LearningObjectFiles.LearningObjectID", conn)
                cmdDAVideos.SelectCommand = cmdMaterialNotes
                cmdDAVideos.Fill(globalDataset, "LearningObjectsVideos")

            Catch ex As Exception
                MsgBox("Learning Object Manager encountered an error while reading from the database, Error Code : -5638" & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical, "Learning Object Manager")
            End Try
            conn.Close()
            conn.Dispose()

            Return True
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Learning Object Manager")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The synthetic root has category ID 0, so the top level of the tree is every category row
    ''' whose ParentID is 0.
    ''' </summary>
    Private Function refreshCVCategories() As Boolean
        tvCVCategories.Nodes.Clear()
        Dim treeNode As CVTreeNode = New CVTreeNode(New CVCategory(0, "ElvaRia Publisher"))
        treeNode.ImageIndex = 2
        treeNode.SelectedImageIndex = 2
        tvCVCategories.Nodes.Add(treeNode)
        Dim res As Boolean = addSubCategory(globalDataset, treeNode, 0)
        treeNode.Expand()
        Return res
    End Function

    ''' <summary>
    ''' Builds the tree depth first: for each category row whose ParentID equals parentId it adds a
    ''' node, recurses to fill that node's subcategories, then appends the category's videos after
    ''' them. Every level rescans the whole table, and Tables(0) is Categories because loadDataset
    ''' fills that table first.
    ''' </summary>
    Private Function addSubCategory(ByVal ds As System.Data.DataSet, ByVal nd As System.Windows.Forms.TreeNode, ByVal parentId As Integer, Optional ByVal blShowObjects As Boolean = True) As Boolean
        ' A library that could not be read (loadDataset has shown why) leaves the root without categories.
        If Not ds.Tables.Contains("LearningObjectsVideos") Then Return False
        For Each row As System.Data.DataRow In ds.Tables(0).Rows
            ' Compares the database value with the Integer through late binding. A top-level
            ' category with ParentID 0 matches the first call from refreshCVCategories.
            If row.Item("ParentID") = parentId Then
                Dim treeNode As CVTreeNode = New CVTreeNode(New CVCategory(CInt(row.Item("ID")), CStr(row.Item("CategoryTitle"))))
                treeNode.ImageIndex = 3
                treeNode.SelectedImageIndex = 3

                nd.Nodes.Add(treeNode)
                addSubCategory(ds, treeNode, CInt(row.Item("ID")), blShowObjects)
                'Show Items

                If blShowObjects Then
                    ' Items (videos)
                    For Each rowLO As System.Data.DataRow In ds.Tables("LearningObjectsVideos").Rows
                        ' Matches a joined video row to this category by CategoryID; a category
                        ' with no rows keeps only its subcategory nodes.
                        If rowLO.Item("CategoryID") = row.Item("ID") Then
                            Dim mn As New ObjectItem
                            mn.ID = CStr(rowLO.Item("LoraxID"))
                            mn.Name = CStr(rowLO.Item("Name"))
                            Dim nodeLO As New CVTreeNode(mn)
                            nodeLO.ImageIndex = 0
                            nodeLO.SelectedImageIndex = 0
                            treeNode.Nodes.Add(nodeLO)
                        End If

                    Next
                End If

            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Walks the whole tree and, under every category node whose ID has a LearningObjectsVideos row
    ''' with this LORAX ID, adds a new object node. It does not check for an existing node, so
    ''' calling it twice adds the object twice. Children are visited before the node itself.
    ''' </summary>
    Private Function addObject(ByVal ds As System.Data.DataSet, ByVal nd As System.Windows.Forms.TreeNode, ByVal objectID As String) As Boolean
        Dim node As CVTreeNode
        For Each node In nd.Nodes
            addObject(ds, node, objectID)
            If node.GetNodeType() = ElvaRia.LearningObjects.Manager.CVNodeType.CVCategory Then
                ' Items (videos)
                For Each rowLO As System.Data.DataRow In ds.Tables("LearningObjectsVideos").Rows
                    If (rowLO.Item("CategoryID") = node.CVCategory().CategoryID) And (rowLO.Item("LoraxID") = objectID) Then
                        Dim mn As New ObjectItem
                        mn.ID = CStr(rowLO.Item("LoraxID"))
                        mn.Name = CStr(rowLO.Item("Name"))
                        Dim nodeLO As New CVTreeNode(mn)
                        nodeLO.ImageIndex = 0
                        nodeLO.SelectedImageIndex = 0
                        node.Nodes.Add(nodeLO)
                    End If

                Next

            End If

        Next
        Return True
    End Function

    ''' <summary>
    ''' Any failure is only written to the console, leaving LibraryDatabasePath and LibraryDataPath
    ''' as they were. A thread abort is rethrown so an aborting thread still ends. The library
    ''' object is disposed in every case.
    ''' </summary>
    Private Sub LoadLibraryPaths()
        Dim library As ElvaRiaPackageUtil.CvNetEx = Nothing
        Try
            library = New ElvaRiaPackageUtil.CvNetEx()
            LibraryDatabasePath = library.GetLibraryServerDatabasePath()
            LibraryDataPath = library.GetLibraryServerDataPath()
        Catch ex As System.Threading.ThreadAbortException
            Throw ex 'Do nothing (rethrow)
        Catch ex As Exception
            System.Console.WriteLine(ex.ToString())
        Finally
            If library IsNot Nothing Then
                library.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Resolves the cache folder for downloaded object files: the registry value if set, else
    ''' ElvaRia\LOManager under the user's temp folder. The folder is created if missing.
    ''' </summary>
    Private Sub LoadTempLoDataPath()
        Dim path As String = Nothing

        Using regKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\ElvaRia\ElvaRia Library", False)
            If (regKey IsNot Nothing) Then
                path = CType(regKey.GetValue("LearningObjectsDatapath"), String)
            End If
        End Using

        If (String.IsNullOrEmpty(path)) Then
            'Use the OS's temp folder.
            path = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "ElvaRia\LOManager\")
        Else
            ' Normalises to exactly one trailing separator, e.g. "D:\LO\\" or "D:\LO" both become
            ' "D:\LO\", so file names can be appended directly.
            path = path.TrimEnd(System.IO.Path.DirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
        End If

        ' A relative registry value is resolved against the process's current directory.
        TempLOFilesPath = System.IO.Path.GetFullPath(path) 'Will resolve relative paths.

        If (Not System.IO.Directory.Exists(TempLOFilesPath)) Then
            System.IO.Directory.CreateDirectory(TempLOFilesPath)

        End If
    End Sub

    ''' <summary>
    ''' Returns the registry value, or the default server constant when the key or value is missing,
    ''' blank or only spaces, or when reading fails for any reason other than a thread abort.
    ''' </summary>
    Private Function GetLoraxServerAddress() As String
        Dim serverName As String = String.Empty
        Dim regKey As RegistryKey = Nothing

        Try
            regKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\ElvaRia\ElvaRia Library", False)
            If (regKey IsNot Nothing) Then
                serverName = CType(regKey.GetValue("LoraxServer", String.Empty), String)
            End If

            If (serverName.Trim().Length = 0) Then
                serverName = DEFAULT_LORAX_SERVER_ADDRESS
            End If

            Return serverName
        Catch ex As System.Threading.ThreadAbortException
            Throw ex 'Do nothing (rethrow)
        Catch ex As Exception
            'Weird Exception.
            System.Console.WriteLine(ex.ToString())
            Return DEFAULT_LORAX_SERVER_ADDRESS
        Finally
            If (regKey IsNot Nothing) Then
                regKey.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Runs on the UI thread. With the first source selected and an empty server box, the user may
    ''' accept the default server or cancel the connect.
    ''' </summary>
    Private Sub LoraxConnect()


        If sourceComboBox.SelectedIndex = 0 And txtServer.Text = "" Then
            Dim blLoraxServer As MsgBoxResult = MsgBox("No Server Address specified. Would you like to use the default server objectserver.example?", MsgBoxStyle.YesNo)
            If blLoraxServer = MsgBoxResult.Yes Then
                If txtServer.Text = "" Then
                    txtServer.Text = DEFAULT_LORAX_SERVER_ADDRESS
                End If
            Else
                Return
            End If
        End If

        lblStatus.Text = "Connecting"
        btnLoraxConnect.ImageIndex = 1
        ' Only one connect thread runs at a time; a previous one is aborted and any error from
        ' that abort is ignored.
        If thdConnect IsNot Nothing Then
            Try
                thdConnect.Abort()
            Catch
            End Try
        End If
        ' Set before the thread starts because getLoraxSummary's polling loops abort the download
        ' as soon as this flag is False.
        blLoraxConnect = True
        thdConnect = New Threading.Thread(AddressOf startLoraxConnection)
        thdConnect.Start()
    End Sub

    ''' <summary>
    ''' Clears the flag first so any running download loop stops itself, then aborts every source
    ''' list's transfer and the connect thread. thdConnect is set to Nothing only when the abort
    ''' throws.
    ''' </summary>
    Private Sub LoraxDisconnect()
        blLoraxConnect = False
        For ic As Integer = 0 To sourceList.NumberOfObjectLists - 1
            Dim objList As ObjectList = sourceList.GetObjectList(ic)
            If objList IsNot Nothing Then
                objList.Abort()
            End If
        Next
        If thdConnect IsNot Nothing Then
            Try
                thdConnect.Abort()
            Catch ex As Exception
                thdConnect = Nothing
            End Try

        End If
        btnLoraxConnect.ImageIndex = 0
        lblStatus.Text = "Disconnected"
    End Sub

    ''' <summary>
    ''' Runs on the connect thread. The server text is read through Me.Invoke because controls
    ''' belong to the UI thread. Every early exit clears blLoraxConnect and resets the button
    ''' through Invoke.
    ''' </summary>
    Public Sub startLoraxConnection()

        Dim source As String = CStr(Me.Invoke(New Func(Of String)(Function() txtServer.Text)))
        Dim parentNode As CVTreeNode = tvObjects.Nodes(0)
        Dim dtls As New WebAddressDetails(source)

        If dtls.TestConnection() = False Then
            blLoraxConnect = False
            Me.Invoke(New System.Windows.Forms.MethodInvoker(AddressOf ResetConnectButton))
            MsgBox("Could not establish a connection to the server " & source)
            Return
        End If

        'Connect to source
        If getLoraxSummary(source, TempLOFilesPath) = False Then
            blLoraxConnect = False
            Me.Invoke(New System.Windows.Forms.MethodInvoker(AddressOf ResetConnectButton))
            Return
        End If
        'Save details to registry
        Try

            Dim regKey As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\\ElvaRia\\ElvaRia Library", True)
            If regKey Is Nothing Then
                regKey = Registry.LocalMachine.CreateSubKey("Software\\ElvaRia\\ElvaRia Library")
            End If
            Try
                regKey.SetValue("LoraxServer", source)
            Catch ex As Exception

            End Try
            regKey.Close()

        Catch ex As Exception
        End Try

        'Load objects from source
        Dim objList As ObjectList = sourceList.GetObjectList(source.Trim)
        If objList Is Nothing Then
            objList = New ObjectList(TempLOFilesPath, dtls.ServerName & ".resp")
            dtls.UserName = ""
            dtls.Password = ""
            objList.ObjectType = "LORAX Proxy Server"
            objList.ServerName = dtls.ServerName

            objList.WebAddressDetails = dtls
            sourceList.Add(objList)
        Else
            objList.WebAddressDetails.ServerName = source
        End If
        ' Save reads the summary just downloaded, fetches each object's metadata and rebuilds the
        ' source's index (Load would only read the index kept from an earlier connection).
        objList.Save(True, True)
        ' Counters are reset so progress for this connection counts from zero.
        objList.Found = 0
        objList.NotFound = 0

        'Clear any current nodes.
        If (loraxNode.GetNodeCount(False) > 0) Then
            loraxNode.Nodes.Clear()
        End If

        ' startIndex starts at 0. Every 100 ms the items loaded since the last pass are added,
        ' e.g. LoadedCount 7 then 12 gives passes over 0..6 and 7..11; with no new items the range
        ' is empty and the loop body adds nothing.
        Dim startIndex As Integer
        While objList.IsDownloaded = False
            Thread.Sleep(100)
            Dim endIndex As Integer = objList.LoadedCount
            loadFromSource(objList, startIndex, endIndex - 1, False, True)
            startIndex = endIndex
        End While
        ' After the download ends, a final pass covers items loaded after the last poll, up to
        ' NumberOfObjectItems.
        loadFromSource(objList, startIndex, objList.NumberOfObjectItems - 1, False, True)



        blLoraxConnect = False
        Me.Invoke(New System.Windows.Forms.MethodInvoker(AddressOf ResetConnectButton))
    End Sub

    ''' <summary>
    ''' Image 0 is the idle connect image; LoraxConnect shows image 1 while connecting.
    ''' </summary>
    Private Sub ResetConnectButton()
        btnLoraxConnect.ImageIndex = 0
    End Sub

    ''' <summary>
    ''' Requests summary.asp from the server with the typed credentials and timeout, polling every
    ''' 100 ms and mirroring the connection's progress in both bars. Returns False when
    ''' ContentLength reports an error code or the byte count differs.
    ''' </summary>
    Private Function getLoraxSummary(ByVal source As String, ByVal destination As String) As Boolean
        Dim index As Integer
        Dim contentLength As Long
        Dim currentReceived As Long
        Dim totalReceived As Long
        prgLorax.Value = 0
        prgOverallProgress.Value = 0

        Dim dtls As New WebAddressDetails(source)
        Dim connection As New WebAddressConnection(dtls)

        lblStatus.Text = "Connecting"
        connection.getWebRequest(connection.ServerName & "/" & "summary.asp", usernameTextBox.Text.Trim, passwordTextBox.Text.Trim, CInt(txtTimeOut.Text), True)
        While connection.IsConnecting()
            If (blLoraxConnect = False) Then
                prgLorax.Value = 100
                prgOverallProgress.Value = 100
                connection.Abort()
            End If
            Thread.Sleep(100)
            prgLorax.Value = connection.Progress()
            prgOverallProgress.Value = connection.Progress()
        End While


        contentLength = connection.ContentLength()
        ' Negative content lengths are the connection's error codes; -1 shows its LastError text,
        ' -2 a timeout, -4 a 403 and -5 a 407 reply.
        If contentLength = -1 Then
            lblStatus.Text = connection.LastError()
            Return False
        End If
        If contentLength = -2 Then
            lblStatus.Text = "Time out connecting to server"
            Return False
        End If
        If contentLength = -3 Then
            lblStatus.Text = "The connection was closed."
            MsgBox(connection.LastError(), MsgBoxStyle.Exclamation, "Learning Object Manager")
        ElseIf contentLength = -4 Then
            lblStatus.Text = "Error 403 (Forbidden Access)"
            MsgBox(connection.LastError(), MsgBoxStyle.Exclamation, "Learning Object Manager")
            Return False
        ElseIf contentLength = -5 Then
            lblStatus.Text = "Error 407 (Proxy Authentication Required)"
            MsgBox(connection.LastError(), MsgBoxStyle.Exclamation, "Learning Object Manager")
            Return False
        End If
        totalBytesRead = 0


        prgLorax.Tag = contentLength
        lblStatus.Text = "Retrieving summary"

        currentReceived = 1

        ' The summary is stored in the cache folder as a .resp file named after the server, the
        ' same naming startLoraxConnection uses when it creates an ObjectList for this source.
        connection.writeToStream(destination & "\" & connection.ServerName & ".resp", True)
        While (connection.IsDownloading())
            If (blLoraxConnect = False) Then
                prgLorax.Value = 100
                prgOverallProgress.Value = 100
                connection.Abort()
            End If

            Thread.Sleep(100)
            prgLorax.Value = connection.Progress()
            prgOverallProgress.Value = connection.Progress()
        End While

        totalReceived = connection.ReceivedBytes()

        ' The summary is accepted only when the bytes received equal the announced content length,
        ' so a transfer aborted by LoraxDisconnect fails here.
        If (totalReceived <> contentLength) Then
            lblStatus.Text = "Error receiving summary information"
            Return False
        End If

        Return True
    End Function


    ''' <summary>
    ''' Adds items startIndex to endIndex of objList to the object tree, under localNode for local
    ''' sources and loraxNode otherwise, and updates the found counter and progress display. An
    ''' empty range (endIndex below startIndex) adds nothing but still stores the counters.
    ''' </summary>
    Private Sub loadFromSource(ByVal objList As ObjectList, ByVal startIndex As Integer, ByVal endIndex As Integer, ByVal blLocal As Boolean, ByVal download As Boolean)
        ' This function is called from refresh source button, load Local button and Lorax connect
        Dim blShowAll As Boolean = True
        If objList Is Nothing Then Return
        Dim objState As Object
        Dim objNode As CVTreeNode
        Dim catNode As CVTreeNode
        Dim parentCatNode As CVTreeNode
        ' Local sourcelist variables extracted using lock, unsafe to acccess outside locked code.
        Dim found As Integer
        Dim notFound As Integer
        Dim status As String = ""
        ' loaded variables
        Dim obj As ObjectItem
        Dim pc As Integer

        'Create a default category for all the resources to stay in
        Dim sourcecat = New CVTreeNode(New CVCategory(0, "Learning Objects"))
        sourcecat.SelectedImageIndex = 2
        sourcecat.ImageIndex = 2

        If blLocal = True Then
            parentCatNode = localNode
        Else
            parentCatNode = loraxNode
        End If
        Try
            parentCatNode.Expand()
        Catch ex As Exception
        End Try


        ' Status and the counters are copied under the list's lock because the list may be updated
        ' by its own download while this runs.
        SyncLock objList
            status = objList.Status()

            found = objList.Found
            notFound = objList.NotFound
        End SyncLock


        For ic As Integer = startIndex To endIndex
            SyncLock objList
                obj = objList.GetObject(ic)
            End SyncLock
            If obj Is Nothing Then Continue For
            If blLocal = True Then
            Else
                If download = True Then
                    lblStatus.Text = ("Loading " & obj.ID & " metadata")
                End If
            End If


            found = found + 1


            ' blShowAll is always True here, so every object gets a node whether or not it has
            ' metadata.
            If obj.HasMetadata() Or blShowAll Then
                objNode = New CVTreeNode(obj)
                If obj.HasDownloaded Then
                    objNode.SelectedImageIndex = 0
                    objNode.ImageIndex = 0
                Else
                    objNode.SelectedImageIndex = 1
                    objNode.ImageIndex = 1
                End If


                ' An object with no category is assigned "Local Resource" on the object itself, so
                ' later lookups by category name see that value.
                If obj.Category Is Nothing Then obj.Category = "Local Resource"

                ' Each object is wrapped in its own category node with ID 1; addtvNode then merges
                ' it into an existing category of the same name.
                catNode = New CVTreeNode(New CVCategory(1, obj.Category))
                catNode.Nodes.Add(objNode)
                catNode.SelectedImageIndex = 3
                catNode.ImageIndex = 3

                ' With neither local nor download set, nodes are gathered in the off-screen
                ' sourcecat and added in one call at the end; otherwise each is sent straight to
                ' the UI thread.
                If download = False And blLocal = False Then
                    addtvNode(sourcecat, catNode, False)
                Else
                    Dim state As Object() = New Object() {parentCatNode, catNode, False}
                    objState = state
                    Try
                        RefreshTreeNodes(parentCatNode, catNode, False)
                    Catch ex As Exception
                    End Try

                End If
            End If

            ' Status is read as text with the available count after the first "|". For example
            ' found 5, notFound 0 and "...|20" give pc = 5 / 20 * 100 = 25.
            If status.IndexOf("|") > 0 Then
                pc = (found + notFound) / (status.Split("|"c)(1)) * 100
                ' Without download, labels refresh only on even percentages to limit UI updates;
                ' pc is capped at 100.
                If pc Mod 2 = 0 Or download = True Then

                    If pc > 100 Then pc = 100
                    If blLocal Then ' Local
                        lblLocalStatus.Text = "Loaded: " & found + 0 & "   Available: " & status.Split("|"c)(1) & "   Not Found: " & notFound & "   "
                        prgLocalProgress.Value = pc
                    Else
                        lblCompleted.Text = "Loaded: " & found + 0 & "   Available: " & status.Split("|"c)(1) & "   Not Found: " & notFound & "   "
                        prgOverallProgress.Value = pc
                    End If
                End If
            End If
        Next


        ' update the local source list
        SyncLock objList
            objList.Found = found
            objList.NotFound = notFound
        End SyncLock

        ' Hands the gathered category tree to the UI thread with a Nothing parent, so addtvNode
        ' adds it as the root or merges its categories into the existing root.
        If download = False And blLocal = False Then
            Dim state As Object() = New Object() {Nothing, sourcecat, True}
            objState = state
            RefreshTreeNodes(Nothing, sourcecat, True)
        Else
            If tvObjects.TopNode IsNot Nothing Then tvObjects.TopNode.Expand()
        End If
    End Sub

    ''' <summary>
    ''' Calls the refreshTreeMarshall delegate on the tree view's thread with the parent, the new
    ''' node and the expand flag, in that order. A thread abort is rethrown so LoraxDisconnect can
    ''' end the worker; other errors are swallowed.
    ''' </summary>
    Private Sub RefreshTreeNodes(ByVal lpHdlParentNode As CVTreeNode, ByVal lpHdlNewNode As CVTreeNode, ByVal blExpandParent As Boolean)
        Dim objArray() As Object = New Object() {lpHdlParentNode, lpHdlNewNode, blExpandParent}
        Try
            tvObjects.Invoke(refreshTreeMarshall, objArray)
        Catch ex As ThreadAbortException
            Throw ex 'Do nothing (rethrow)
        Catch ex As Exception
            'Weird Exception.
        End Try
    End Sub

    ''' <summary>
    ''' With no parent, fromCatNode becomes the root, or its children move under the existing root.
    ''' Otherwise a category whose name matches ignoring case, e.g. "science" and "Science",
    ''' receives only fromCatNode's first child, which is the single object loadFromSource put in
    ''' it. Without a match the whole category node is added.
    ''' </summary>
    Friend Sub addtvNode(ByVal parentCatNode As CVTreeNode, ByVal fromCatNode As CVTreeNode, ByVal ExpandParent As Boolean)
        Dim parentCatNode2 As CVTreeNode
        Dim tempNode As CVTreeNode

        If (parentCatNode Is Nothing) Then
            'There are no nodes in the treeview control. Add the root.
            If (tvObjects.GetNodeCount(False) > 0) Then
                For Each tempNode In fromCatNode.Nodes
                    tvObjects.Nodes(0).Nodes.Add(tempNode)
                Next
            Else
                tvObjects.Nodes.Add(fromCatNode)
            End If
            If ExpandParent Then tvObjects.Nodes(0).Expand()
            Exit Sub
        End If

        For Each parentCatNode2 In parentCatNode.Nodes
            If (parentCatNode2.GetNodeType() = CVNodeType.CVCategory) Then
                If parentCatNode2.CVCategory.CategoryName.ToLower = fromCatNode.CVCategory.CategoryName.ToLower Then
                    parentCatNode2.Nodes.Add(fromCatNode.FirstNode())
                    Exit Sub
                End If
            End If
        Next
        parentCatNode.Nodes.Add(fromCatNode)
    End Sub

#Region "Functions for finding nodes in a tree"
    ''' <summary>
    ''' Depth-first search for an object node whose ID matches and whose direct parent category ID
    ''' equals the download's destination category; returns Nothing when absent or when obj is
    ''' Nothing.
    ''' </summary>
    Private Function findNode(ByVal ParentNode As CVTreeNode, ByVal obj As ObjectItemDownload) As CVTreeNode
        If obj Is Nothing Then
            Return Nothing
        End If

        Dim objNode As CVTreeNode
        For Each catNode As CVTreeNode In ParentNode.Nodes
            If (catNode.GetNodeType() = CVNodeType.CVCategory) Then
                objNode = findNode(catNode, obj)
                If objNode IsNot Nothing Then
                    Return objNode
                End If
            Else
                If catNode.CVObject.ID = obj.ID Then
                    If ParentNode.CVCategory().CategoryID = obj.DestinationCategory().CategoryID Then
                        Return catNode
                    End If
                End If
            End If

        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Same search but matches the parent category by exact, case-sensitive name against
    ''' obj.Category. With blRecursive False, only direct children of ParentNode are examined.
    ''' </summary>
    Private Function findNodeByCategoryName(ByVal ParentNode As CVTreeNode, ByVal obj As ObjectItem, Optional ByVal blRecursive As Boolean = True) As CVTreeNode
        If obj Is Nothing Then
            Return Nothing
        End If

        Dim objNode As CVTreeNode
        For Each catNode As CVTreeNode In ParentNode.Nodes
            If (catNode.GetNodeType = CVNodeType.CVCategory) And blRecursive = True Then
                objNode = findNodeByCategoryName(catNode, obj, True)
                If (objNode IsNot Nothing) Then
                    Return objNode
                End If
            Else
                If catNode.CVObject.ID = obj.ID Then
                    If ParentNode.CVCategory().CategoryName = obj.Category Then
                        Return catNode
                    End If
                End If
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Always recursive form of findNodeByCategoryName: an object node is returned only when its ID
    ''' matches and its immediate parent's name equals obj.Category exactly.
    ''' </summary>
    Private Function findNodeByCategoryNameRecursive(ByVal ParentNode As CVTreeNode, ByVal obj As ObjectItem) As CVTreeNode
        If obj Is Nothing Then
            Return Nothing
        End If

        Dim objNode As CVTreeNode
        For Each catNode As CVTreeNode In ParentNode.Nodes
            If (catNode.GetNodeType() = CVNodeType.CVCategory) Then
                objNode = findNodeByCategoryNameRecursive(catNode, obj)
                If objNode IsNot Nothing Then
                    Return objNode
                End If
            Else
                If catNode.CVObject.ID = obj.ID Then
                    If ParentNode.CVCategory().CategoryName = obj.Category Then
                        Return catNode
                    End If
                End If
            End If
        Next

        Return Nothing
    End Function

#End Region

#End Region

End Class
