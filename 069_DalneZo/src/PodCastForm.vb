' Implements a Windows Forms window that subscribes to RSS podcast feeds, lists the MP3 enclosures
' of the selected feed, downloads queued episodes into a local cache folder, and imports cached
' episodes into category nodes of a Jet OLE DB library database. Subscriptions and downloaded
' episodes persist as two DataSet XML files in the cache directory, Channels.xml and
' Downloadedepisodes.xml. Most refresh methods reread these files and write an empty schema back
' when the file is missing or unreadable. A background thread running downloadQueue polls the
' shared episodeQueue every second and passes its head to downloadPodCast, which reports progress
' through Me.Invoke. A download is cancelled by clearing continueDownload while rows of queueView
' are selected. Imports, by drag and drop or AssignButton, go through InsertIntoDatabase, which
' writes two rows in one transaction and then copies and encrypts the cached file under the new
' identity number.
Imports System.io
Imports System.text
Imports System.data
Imports System.data.OleDb
Imports System.threading
Imports System.Timers
Imports System.Windows.Forms
Imports System.Xml
Imports System.Net
Imports ElvaRia.CvControls
Imports TreeViewMS
Imports ZalroNex
Imports System.Drawing.Drawing2D
Imports ElvaRiaPackageUtil
Imports ElvaRia.Components.MediaEditor
Imports CaptureAndConvert

Partial Public Class PodCastForm

    ''' <summary>
    ''' Lets downloadQueue, which runs on a worker thread, marshal refreshChannelTree onto the UI
    ''' thread through Me.Invoke.
    ''' </summary>
    Delegate Sub refreshChannelTreeMarshall()
    ''' <summary>
    ''' channelView_MouseDown wraps refreshEpisodeView in this delegate to call it synchronously
    ''' through Me.Invoke.
    ''' </summary>
    Private Delegate Sub refreshEpisodeMarshall()

    ''' <summary>
    ''' Set to the Link column, SubItems(1), of the clicked or arrowed channel each time a new
    ''' episode refresh thread is started.
    ''' </summary>
    Dim selectedChannelURL As String = ""
    ''' <summary>
    ''' Holds the most recently started episode refresh thread. Before starting another, the channel
    ''' handlers Interrupt it and Join it, so at most one of these threads is left running.
    ''' </summary>
    Dim refreshEpisodeThread As System.Threading.Thread
    ''' <summary>
    ''' Started once in PodCast_Load as a lowest-priority background thread, so it does not keep the
    ''' process alive. FormClose interrupts it when the user quits with items still queued.
    ''' </summary>
    Dim downloadQueueThread As System.Threading.Thread
    ''' <summary>
    ''' The download work list, kept parallel to queueView: entry i belongs to queueView row i, and
    ''' the two lists are only ever added to or removed from together. The entries are the
    ''' episodeView items themselves, while queueView shows clones. Sub-item layout: 0 title, 1 size
    ''' text, 2 enclosure URL, 3 channel URL, 4 status. Tag holds the enclosure length in bytes.
    ''' </summary>
    Dim episodeQueue As New ArrayList()

    ''' <summary>
    ''' Byte count at the previous timer tick. TimerFired subtracts it from totalBytesRead to get
    ''' the bytes moved in the last second.
    ''' </summary>
    Dim lastBytesRead As Integer
    ''' <summary>
    ''' Bytes written so far for the current download. downloadPodCast writes it on the queue thread
    ''' and TimerFired reads it on a timer thread; both are reset at the start of each download.
    ''' </summary>
    Dim totalBytesRead As Integer
    ''' <summary>
    ''' Data Source for every Jet connection string in this form. The constructor overload replaces
    ''' the value that InitializePaths reads.
    ''' </summary>
    Dim databaseFilePath As String
    Dim binaryDirPath As String
    ''' <summary>
    ''' Target directory for imported episodes, which are stored there as &lt;identity&gt;.mp3 and
    ''' then encrypted in place.
    ''' </summary>
    Dim audioFileDirPath As String
    ''' <summary>
    ''' Holds Channels.xml, Downloadedepisodes.xml and every downloaded episode under the file name
    ''' that Encryption.MD5Encrypt returns for its URL, plus .mp3.
    ''' </summary>
    Dim cacheDirectory As String
    ''' <summary>
    ''' Cancellation signal. While a download runs, each chunk checks this flag. When it is False,
    ''' every selected queueView row and its episodeQueue entry is removed, and the running download
    ''' stops only if it was among them. The flag is then set back to True.
    ''' </summary>
    Dim continueDownload As Boolean = True
    Dim managerLog As New Log

    ''' <summary>
    ''' Tick count since the current download started. TimerFired divides the accumulated rate by it
    ''' to get an average.
    ''' </summary>
    Dim secondsPassed As Integer
    ''' <summary>
    ''' Running sum of the KB moved in each one-second tick, not an average. It is divided by
    ''' secondsPassed before it is shown.
    ''' </summary>
    Dim lastTransferRate As Double
    Dim loadingChannelXML As Boolean
    Dim stopRefreshingEpisodes As Boolean
    ''' <summary>
    ''' Consecutive failed attempts for the item at the head of episodeQueue. downloadQueue stops
    ''' retrying the item once this reaches 3, and resets the count whenever the head changes.
    ''' </summary>
    Dim retryCount As Integer

    'Manager to manage new files to upload
    Sub New()

        ' Paths are set before InitializeComponent, so the cache and data directories exist before
        ' any designer-created control or event handler can use them.
        InitializePaths()
        InitializeComponent()
        InitializeUI()

    End Sub
    ''' <summary>
    ''' Starts from the defaults that InitializePaths creates, then overrides them. The database
    ''' path is always taken from the argument, but the audio and cache directories change only when
    ''' the given directory exists. The default directories are still created even when they are
    ''' overridden.
    ''' </summary>
    Sub New(ByVal audioDataDirPath As String, ByVal libraryDatabaseFilePath As String, ByVal existingCacheDirectory As String)

        ' Runs first so that any argument rejected by the Exists checks below leaves a usable
        ' default path.
        InitializePaths()

        databaseFilePath = libraryDatabaseFilePath
        If System.IO.Directory.Exists(audioDataDirPath) Then
            audioFileDirPath = audioDataDirPath
        End If
        If System.IO.Directory.Exists(existingCacheDirectory) Then
            cacheDirectory = existingCacheDirectory
        End If

        InitializeComponent()
        InitializeUI()

    End Sub

    ''' <summary>
    ''' The database file path and the binary data path come from CvNetEx, which the Using block
    ''' disposes. The cache and audio directories are fixed subfolders of the executable's folder,
    ''' &lt;startup&gt;\PodcastCache and &lt;startup&gt;\Data, and are created when absent, so later
    ''' file writes can assume they exist.
    ''' </summary>
    Private Sub InitializePaths()
        Using cvNet As New ElvaRiaPackageUtil.CvNetEx
            'Gets the paths to Elvaria Databaase
            databaseFilePath = cvNet.GetLibraryServerDatabasePath()
            binaryDirPath = cvNet.GetLibraryServerDataPath()
        End Using
        'Get the Paths to the Cache and Data dir, which are in the same dir as the podcast Manager
        cacheDirectory = [String].Format("{0}\PodcastCache", Application.StartupPath)

        ' CreateDirectory would also succeed on an existing folder. The check only avoids the
        ' call.
        If Not System.IO.Directory.Exists(cacheDirectory) Then
            System.IO.Directory.CreateDirectory(cacheDirectory)
        End If

        audioFileDirPath = [String].Format("{0}\Data", Application.StartupPath)

        If Not System.IO.Directory.Exists(audioFileDirPath) Then
            System.IO.Directory.CreateDirectory(audioFileDirPath)
        End If
    End Sub

    'Initializes UI elements only - separated from form load in order to streamline unit tests.
    Private Sub InitializeUI()
        ' Keeps the caption text out of form load, so the form can be built without running
        ' PodCast_Load.
        Me.lblChannelList.Text = "Channel List"
        Me.lblAvailableEpisodes.Text = "Available Episodes"
        Me.lblTransferQueue.Text = "Transfer Queue"
        Me.lblDownloadedEpisodes.Text = "Downloaded Episodes"
        Me.lblDownloadedEpisodesTree.Text = "Downloaded Episodes"
        Me.lblLibraryCategoryTree.Text = "My Library"
    End Sub

    '*********************************************
    ' ****Main Form Event Handlers**********
    '*********************************************
    Private Sub PodCast_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Runs once when the form loads. It builds the list view columns, creates the two XML
        ' files if they are missing, fills every view, and then starts the download thread. The
        ' thread is started in its own Try block, so the queue still runs even if the UI setup
        ' above throws.
        Try
            ' Inner Try around each XML file: a failure to create one file is reported, but the
            ' remaining views are still filled.
            Dim ithChannel As New XmlDocument()
            Dim downloadingItem As New ListViewItem()

            episodeView.Activation = ItemActivation.Standard

            'Clears both views
            episodeView.Items.Clear()
            ' episodeView, queueView and downloadedEpisodeView share this five-column order,
            ' because items are cloned between them and the code everywhere addresses URL, channel
            ' URL and status as SubItems 2, 3 and 4.
            episodeView.Columns.Add("Episode", 200, HorizontalAlignment.Left)
            episodeView.Columns.Add("Size", 60, HorizontalAlignment.Left)
            episodeView.Columns.Add("Location", 240, HorizontalAlignment.Left)
            episodeView.Columns.Add("Channel URL", 240, HorizontalAlignment.Left)
            episodeView.Columns.Add("Status", 200, HorizontalAlignment.Left)

            channelView.Items.Clear()
            ' channelView has only title and link. SubItems(1) holds the feed URL that the other
            ' handlers read.
            channelView.Columns.Add("Channel", 300, HorizontalAlignment.Left)
            channelView.Columns.Add("Location", 640, HorizontalAlignment.Left)

            'Sets the column headers for the queue and channel view and clears them
            queueView.Items.Clear()
            ' queueView needs the same column order as episodeView, because its rows are clones of
            ' episodeView items.
            queueView.Columns.Add("Episode", 200, HorizontalAlignment.Left)
            queueView.Columns.Add("Size", 60, HorizontalAlignment.Left)
            queueView.Columns.Add("Location", 240, HorizontalAlignment.Left)
            queueView.Columns.Add("Channel URL", 240, HorizontalAlignment.Left)
            queueView.Columns.Add("Status", 200, HorizontalAlignment.Left)

            ' Columns match what refreshDownloadedEpisodeList adds per row: Title, FileSize text,
            ' Link, ChannelURL and the fixed status Downloaded.
            downloadedEpisodeView.Columns.Add("Episode", 200, HorizontalAlignment.Left)
            downloadedEpisodeView.Columns.Add("Size", 60, HorizontalAlignment.Left)
            downloadedEpisodeView.Columns.Add("Location", 240, HorizontalAlignment.Left)
            downloadedEpisodeView.Columns.Add("Channel URL", 240, HorizontalAlignment.Left)
            downloadedEpisodeView.Columns.Add("Status", 200, HorizontalAlignment.Left)

            'Initializes the channels XML file
            Dim channelsDataSet As New DataSet("Channels")
            Dim channelsDataTable As New DataTable
            Try
                ' Writes a DataSet named Channels with one table, Channels, holding Title and Link
                ' columns. Every later ReadXml looks the table up by that name, so the table and
                ' column names must stay in step with the other methods.
                If Not (System.IO.File.Exists(cacheDirectory & "\Channels.xml")) Then
                    Log.WriteInfo("Writing empty channels xml")
                    channelsDataSet.Tables.Add("Channels")
                    channelsDataTable = channelsDataSet.Tables("Channels")
                    channelsDataTable.Columns.Add("Title")
                    channelsDataTable.Columns.Add("Link")
                    channelsDataSet.WriteXml(cacheDirectory & "\Channels.xml")
                End If
            Catch ex As Exception
                MsgBox("Podcast Manager could not write channel list to file" & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Critical, Me.Text)
            End Try

            'Initializes the downloaded episodes XML list
            Dim downloadedEpisodesDataSet As New DataSet("downloadedEpisodesList")
            Dim downloadedEpisodesDataTable As New DataTable
            Try
                ' Schema for the downloaded list: table downloadedEpisodes with Title, FileSize as
                ' text such as 3.4 MB, Link as the enclosure URL, and ChannelURL. The same four
                ' columns are recreated in several methods below.
                If Not (System.IO.File.Exists(cacheDirectory & "\Downloadedepisodes.xml")) Then
                    downloadedEpisodesDataSet.Tables.Add("downloadedEpisodes")
                    downloadedEpisodesDataTable = downloadedEpisodesDataSet.Tables("downloadedEpisodes")
                    downloadedEpisodesDataTable.Columns.Add("Title")
                    downloadedEpisodesDataTable.Columns.Add("FileSize")
                    downloadedEpisodesDataTable.Columns.Add("Link")
                    downloadedEpisodesDataTable.Columns.Add("ChannelURL")
                    downloadedEpisodesDataSet.WriteXml(cacheDirectory & "\Downloadedepisodes.xml")
                End If
            Catch ex As Exception
                MsgBox("Podcast Manager could not write downloaded episode list to file. Error Code : -5789" & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Critical, Me.Text)
                Log.WriteInfo("Form_load Error Code : -5789" & ex.Message + vbNewLine + ex.StackTrace)
            End Try

            ' Fills the channel list first, then the channel tree, which nests downloaded episodes
            ' under each channel. Next comes the category tree from the database, then the
            ' downloaded episode list, which also drops records whose cache file is gone.
            refreshChannelList()
            refreshChannelTree()
            refreshCategoryTree()
            refreshDownloadedEpisodeList()

            ManifestFileWriter.WriteManifest()
        Catch ex As Exception
            Log.WriteInfo("Podcast Load : " & ex.ToString())
        End Try
        'Creates the download queue thread
        Try
            ' The thread runs downloadQueue's endless polling loop. Marking it as a background
            ' thread lets the process exit while the loop is still sleeping.
            downloadQueueThread = New System.Threading.Thread(AddressOf downloadQueue)
            downloadQueueThread.IsBackground = True
            downloadQueueThread.Priority = ThreadPriority.Lowest
            downloadQueueThread.Start()
        Catch ex As Exception
            Log.WriteInfo("Could not start download queue " & ex.ToString())
        End Try
    End Sub
    ''' <summary>
    ''' Prompts only when items are still queued. On Yes, selecting queue row 0 and clearing
    ''' continueDownload makes the running download treat the head item as cancelled at its next
    ''' chunk; Interrupt wakes the thread if it is sleeping. On No, setting e.Cancel keeps the form
    ''' open.
    ''' </summary>
    Private Sub FormClose(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Try
            If (episodeQueue.Count > 0) Then
                If (MsgBox("There are downloads still in progress, do you still want to exit the Podcast Manager?", MsgBoxStyle.YesNo, Me.Text) = MsgBoxResult.Yes) Then
                    Cursor.Current = Cursors.WaitCursor
                    queueView.Items.Item(0).Selected = True
                    continueDownload = False
                    downloadQueueThread.Interrupt()
                Else
                    e.Cancel = True
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, Me.Text)
            Log.WriteInfo("Closing form : " & ex.ToString())
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds elvariaCategoriesView from two queries read into one DataSet: all categories, and
    ''' the audio rows of CV_Videos. A synthetic root with ID 0 stands for the top of the hierarchy,
    ''' so categories whose ParentID is 0 hang directly under it. Inner failures show a message and
    ''' are rethrown to the outer handler, which reports them again and logs them.
    ''' </summary>
    Private Sub refreshCategoryTree()
        Try
            elvariaCategoriesView.Nodes.Clear()
            elvariaCategoriesView.Sorted = True
            Dim ElvaRiaRootNode As New CvCategoryNode(0, "My Library")
            ElvaRiaRootNode.ImageIndex = 0
            ElvaRiaRootNode.SelectedImageIndex = 0
            Dim categoryDataSet As New DataSet
            ' Jet OLE DB 4.0 connection to the library database file. The other database methods
            ' repeat the same connection string.
            Dim OleDB_cx As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + databaseFilePath + ";Persist Security Info=False")

            'Opens the database connection
            Try
                OleDB_cx.Open()
            Catch ex As Exception
                MsgBox("Podcast Manager could not connect to the ElvaRia database. Please restart the Podcast Download Manager and try again.  Error : -5701" & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Critical, Me.Text)
                Throw ex
            End Try

            'reads the data from the database
            Try
                Dim categoryCmd As New OleDbCommand("SELECT * From CV_Categories", OleDB_cx)
                Dim categoryDataAdapter As New OleDbDataAdapter
                categoryDataAdapter.SelectCommand = categoryCmd
                categoryDataAdapter.Fill(categoryDataSet, "Categories")
                ' Only rows with ObjectTypeID 3 are listed. This is the same literal that
                ' InsertIntoDatabase writes, so imported episodes appear in the tree.
                categoryCmd = New OleDbCommand("SELECT * From CV_Videos WHERE ObjectTypeID = 3", OleDB_cx)
                categoryDataAdapter.SelectCommand = categoryCmd
                categoryDataAdapter.Fill(categoryDataSet, "Videos")
                OleDB_cx.Close()
            Catch oledbex As Exception
                MsgBox("Podcast Manager encountered an error while reading from the database, Error Code : -5710." & vbNewLine & vbNewLine & oledbex.Message, MsgBoxStyle.Exclamation, Me.Text)
                Throw oledbex
            End Try

            'generates the tree
            addCategoryNodes(0, ElvaRiaRootNode, categoryDataSet)

            ' The root is added after it is fully built, and Sorted is already True, so siblings
            ' are placed in alphabetical order as they are inserted.
            elvariaCategoriesView.Nodes.Add(ElvaRiaRootNode)
            ElvaRiaRootNode.Expand()

        Catch ex As Exception
            MsgBox("Podcast Manager encountered a problem while accessing a the database. The database may have been corrupted. Error Code : -5775." & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Critical, Me.Text)
            Log.WriteInfo("Podcast Manager encountered a problem whilst retrieving categories from ElvaRia database. Error Code : -5775 " & ex.ToString())
        End Try
    End Sub
    ''' <summary>
    ''' Depth first: for each category whose ParentID equals NodeID, it builds a folder node,
    ''' recursively attaches that node's sub-categories, then appends the audio entries of that
    ''' category as leaves, and finally attaches the node to RootNode. For example, with category 5
    ''' (parent 0) and category 9 (parent 5), the result is root &gt; 5 &gt; 9. Every level rescans
    ''' the whole table.
    ''' </summary>
    Private Function addCategoryNodes(ByVal NodeID As Integer, ByVal RootNode As TreeNode, ByVal refreshCategoriesDataset As DataSet) As CvCategoryNode
        Try
            Dim childrenNodeList As ArrayList = getChildrenNodeList(NodeID, refreshCategoriesDataset)
            Dim ithnode As DataRow

            If childrenNodeList.Count <> 0 Then
                'Checks to see if the Parent ID has any children
                For i As Integer = 0 To childrenNodeList.Count - 1
                    ithnode = childrenNodeList(i)
                    Dim myCategoryNode As New CvCategoryNode(ithnode.Item("ID"), ithnode.Item("CategoryTitle"))
                    myCategoryNode.ImageIndex = 1
                    myCategoryNode.SelectedImageIndex = 1

                    ' The returned node is the same object that was passed in. The reassignment
                    ' keeps the recursive call's children on myCategoryNode.
                    myCategoryNode = addCategoryNodes(ithnode.Item("ID"), myCategoryNode, refreshCategoriesDataset)

                    ' Audio leaves are appended after the sub-category folders, so within one node
                    ' the folders come first until the tree's sorting reorders the siblings.
                    Dim audioChaptersList As ArrayList = getAudioChaptersList(ithnode.Item("ID"), refreshCategoriesDataset)
                    Dim ithAudioChapter As DataRow

                    For j As Integer = 0 To audioChaptersList.Count - 1
                        ithAudioChapter = audioChaptersList(j)
                        Dim audioTreeNode As New TreeNode(ithAudioChapter.Item("VideoTitle"))
                        audioTreeNode.ImageIndex = 2
                        audioTreeNode.SelectedImageIndex = 2
                        myCategoryNode.Nodes.Add(audioTreeNode)
                    Next
                    RootNode.Nodes.Add(myCategoryNode)
                Next
            End If
            Return RootNode
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Linear scan that returns, in table order, every category row whose ParentID equals the
    ''' argument. The comparison is late-bound between the column value and an Integer.
    ''' </summary>
    Private Function getChildrenNodeList(ByVal ParentID As Integer, ByVal refreshCategoriesDataset As DataSet) As ArrayList
        Dim childNodeArray As New ArrayList
        Try
            For i As Integer = 0 To refreshCategoriesDataset.Tables("Categories").Rows.Count - 1
                If refreshCategoriesDataset.Tables("Categories").Rows(i).Item("ParentID") = ParentID Then
                    childNodeArray.Add(refreshCategoriesDataset.Tables("Categories").Rows(i))
                End If
            Next
            Return childNodeArray
        Catch ex As Exception
            MsgBox("Podcast Manager encountered a problem while accessing a dataset/datatable, the database may have been corrupted. Error Code : -5731. " & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Critical, Me.Text)
            Log.WriteInfo("Podcast Manager encountered a problem while accessing a dataset/datatable, the database may have been corrupted. Error Code : -5731. " & ex.ToString())
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Returns the audio rows of the Videos table whose CategoryID matches, in table order. They
    ''' become leaf nodes under that category.
    ''' </summary>
    Private Function getAudioChaptersList(ByVal ID As Integer, ByVal refreshCategoriesDataset As DataSet) As ArrayList
        Dim audioChapterArray As New ArrayList
        Try
            For i As Integer = 0 To refreshCategoriesDataset.Tables("Videos").Rows.Count - 1
                If refreshCategoriesDataset.Tables("Videos").Rows(i).Item("CategoryID") = ID Then
                    audioChapterArray.Add(refreshCategoriesDataset.Tables("Videos").Rows(i))
                End If
            Next
            Return audioChapterArray
        Catch ex As Exception
            MsgBox("Podcast Manager encountered a problem while accessing a dataset/datatable, the database may have been corrupted. Error Code: -5732. " & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Critical, Me.Text)
            Log.WriteInfo("Podcast Manager encountered a problem while accessing a dataset/datatable, the database may have been corrupted. Error Code: -5732 " & ex.ToString())
            Throw ex
        End Try
    End Function

    ' ******* Channel Tree View EventHandlers and Methods **************

    'Refreshes the channel tree 
    Private Sub refreshChannelTree()
        ' Rebuilds channelTreeView with one ChannelNode per Channels.xml row. Each channel node
        ' gets a PodcastNode child for every Downloadedepisodes.xml row whose ChannelURL equals
        ' that channel's Link. Downloadedepisodes.xml is reread once for each channel.
        Log.WriteInfo("Refreshing channel tree")

        channelTreeView.Nodes.Clear()

        'Clear existing nodes
        Dim ChannelDataSet As New DataSet("Channels")
        Dim ChannelDataTable As New DataTable

        ' A missing file only triggers a message and does not stop the method. The ReadXml below
        ' then fails, and the table is recreated and written back empty.
        If Not (System.IO.File.Exists(cacheDirectory & "\Channels.xml")) Then
            Log.WriteInfo("refreshChannelTree : Could not find the channel list")
            MsgBox("Podcast Manager could not locate the channel list. Please restart the Podcast Download Manager", MsgBoxStyle.Critical, "Podcast Download Manager")
        End If

        Try
            ChannelDataSet.ReadXml(cacheDirectory & "\Channels.xml")
        Catch ex As Exception
            Log.WriteInfo("refreshChannelTree : " & ex.ToString())
            MsgBox("Podcast Manager could not parse the channel list, it may have been corrupted. Creating new channel list.", MsgBoxStyle.Exclamation, Me.Text)
        End Try

        'If the Channels.xml does not contain a channels table, write it
        Try
            ' Also covers a file that exists but could not be parsed. Writing the empty table
            ' replaces the unreadable file.
            If Not (ChannelDataSet.Tables.Contains("Channels")) Then
                Log.WriteInfo("Writing empty channels xml")
                ChannelDataSet.Tables.Add("Channels")
                ChannelDataTable = ChannelDataSet.Tables("Channels")
                ChannelDataTable.Columns.Add("Title")
                ChannelDataTable.Columns.Add("Link")
                ChannelDataSet.WriteXml(cacheDirectory & "\Channels.xml")
            End If
        Catch ex As Exception
            MsgBox("Podcast Manager could not write channel list to file" & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Critical, Me.Text)
            Log.WriteInfo("Podcast Manager could not write channel list to file. Error Code : -5791" & ex.ToString())
        End Try

        Try
            If (ChannelDataSet.Tables.Contains("Channels")) Then
                ChannelDataTable = ChannelDataSet.Tables("Channels")
                For Each channels As DataRow In ChannelDataTable.Rows
                    Dim channelTitle = CType(channels("Title"), String)
                    Dim channelLink As New ChannelNode(channelTitle, CType(channels("Link"), String))

                    channelLink.ImageIndex = 1
                    channelLink.SelectedImageIndex = 1

                    'Creates the DownloadedEpisode Table/dataset
                    Dim downloadedEpisodesDataTable As New DataTable
                    Dim downloadedEpisodesDataSet As New DataSet("downloadedEpisodesList")

                    ' Each channel reads the file again. With n channels, the file is parsed n
                    ' times.
                    Try
                        downloadedEpisodesDataSet.ReadXml(cacheDirectory & "\Downloadedepisodes.xml")
                    Catch exml As Exception
                        MsgBox("Podcast Manager could not parse the downloaded episodes list, it may have been corrupted or missing. Creating new downloaded episode list" & vbNewLine & vbNewLine & exml.Message, MsgBoxStyle.Exclamation, Me.Text)
                        Log.WriteInfo("refreshChannelTree : " & exml.ToString())
                    End Try

                    Try
                        If Not (downloadedEpisodesDataSet.Tables.Contains("downloadedEpisodes")) Then
                            downloadedEpisodesDataSet.Tables.Add("downloadedEpisodes")
                            downloadedEpisodesDataTable = downloadedEpisodesDataSet.Tables("downloadedEpisodes")
                            downloadedEpisodesDataTable.Columns.Add("Title")
                            downloadedEpisodesDataTable.Columns.Add("FileSize")
                            downloadedEpisodesDataTable.Columns.Add("Link")
                            downloadedEpisodesDataTable.Columns.Add("ChannelURL")
                            downloadedEpisodesDataSet.WriteXml(cacheDirectory & "\Downloadedepisodes.xml")
                        End If
                    Catch eml As Exception
                        MsgBox("Podcast Manager could not write downloaded episode list to file" & vbNewLine & vbNewLine & eml.Message, MsgBoxStyle.Critical, Me.Text)
                        Log.WriteInfo("refreshChannelTree" & eml.ToString())
                    End Try

                    Try
                        ' Tables("downloadedEpisodes") returns Nothing when the table could not be
                        ' created, so the check below skips the children instead of failing.
                        downloadedEpisodesDataTable = downloadedEpisodesDataSet.Tables("downloadedEpisodes")
                        If Not downloadedEpisodesDataTable Is Nothing Then
                            For Each episodeRow As DataRow In downloadedEpisodesDataTable.Rows
                                If (episodeRow("ChannelURL") = channels("Link")) Then
                                    ' The size stored on the node is 0.0. InsertIntoDatabase takes
                                    ' the stored size from the cached file's length, so this value
                                    ' never reaches the database.
                                    Dim podcastLink As New PodcastNode(episodeRow("Title"), 0.0, episodeRow("Link"), CType(episodeRow("ChannelURL"), String))
                                    podcastLink.ImageIndex = 2
                                    podcastLink.SelectedImageIndex = 2
                                    channelLink.Nodes.Add(podcastLink)
                                End If
                            Next
                        End If
                    Catch oml2 As Exception
                        MsgBox("Podcast Manager could not parse the downloaded episodes list, it may have been corrupted" & vbNewLine & vbNewLine & oml2.Message, MsgBoxStyle.Exclamation, Me.Text)
                        Log.WriteInfo("refreshChannelTree : " & oml2.ToString())
                    End Try
                    ' Each channel node is added even when none of its episodes are downloaded, so
                    ' every subscription shows in the tree.
                    channelTreeView.Nodes.Add(channelLink)
                Next
            End If

        Catch ex As Exception
            MsgBox("Podcast Manager encountered a problem while accessing a dataset/datatable. Error Code : -5733. " & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Critical, Me.Text)
            Log.WriteInfo("Podcast Download Manager encountered a problem while accessing a dataset/datatable, the database may have been corrupted. Error Code : -5733. " & ex.ToString())
        End Try

    End Sub

    Private Sub channelTreeView_BeforeCollapse(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles channelTreeView.BeforeCollapse
        ' Image 0 marks nodes whose icon never changes. Other nodes show image 1 while collapsed
        ' and image 3 while expanded.
        If e.Node.ImageIndex <> 0 Then
            e.Node.ImageIndex = 1
            e.Node.SelectedImageIndex = 1
        End If
    End Sub

    Private Sub channelTreeView_BeforeExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles channelTreeView.BeforeExpand
        If e.Node.ImageIndex <> 0 Then
            e.Node.ImageIndex = 3
            e.Node.SelectedImageIndex = 3
        End If
    End Sub

    'AllowDrag attribute on the tree view store want to wait before I start dragging, DoDragDrop itself
    'takes care of the mouse move event.
    Public Sub channelTreeView_ItemDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemDragEventArgs) Handles channelTreeView.ItemDrag
        ' The dragged TreeNode is put in the drag data under its type's full name. The category
        ' view tests for DalneZo.PodcastNode, so channel nodes cannot be dropped there.
        Try

            'Begin dragging
            DoDragDrop(e.Item, DragDropEffects.Move)
        Catch ex As Exception
            Log.WriteInfo("Podcast Manager could not perform a drag drop action " & ex.ToString())
        End Try
    End Sub

    '*************************************************
    ' ***** Category Tree View Event Handlers
    '*************************************************

    Private Sub elvariaCategoriesView_BeforeCollapse(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles elvariaCategoriesView.BeforeCollapse
        ' Same icon swap as the channel tree: nodes with image 0, such as the My Library root,
        ' keep their icon.
        If e.Node.ImageIndex <> 0 Then
            e.Node.ImageIndex = 1
            e.Node.SelectedImageIndex = 1
        End If
    End Sub

    Private Sub elvariaCategoriesView_BeforeExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles elvariaCategoriesView.BeforeExpand
        If e.Node.ImageIndex <> 0 Then
            e.Node.ImageIndex = 3
            e.Node.SelectedImageIndex = 3
        End If
    End Sub

    ''' <summary>
    ''' Accepts the drag only when the data carries the PodcastNode format name, so channel nodes
    ''' dragged from channelTreeView show the no-drop cursor.
    ''' </summary>
    Public Sub elvariaCategoriesView_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles elvariaCategoriesView.DragEnter
        Try
            If (e.Data.GetDataPresent("DalneZo.PodcastNode", True)) Then
                e.Effect = DragDropEffects.Move
            Else
                e.Effect = DragDropEffects.None
            End If
        Catch ex As Exception
            Log.WriteInfo("Podcast Download Manager could not perform a drag drop action " & ex.ToString())

        End Try
    End Sub

    'Updates the position of the drag marker and sets the effect based on whether the target location can be dropped at
    Public Sub elvariaCategoriesView_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles elvariaCategoriesView.DragOver
        Try
            'Check if the object is of the correct Type
            If (Not e.Data.GetDataPresent("DalneZo.PodcastNode", True)) Then
                Return
            End If

            Dim senderTreeViewControl As System.Windows.Forms.TreeView = CType(sender, System.Windows.Forms.TreeView)
            'Sets the dragging coordinates relative to the view area
            Dim newCursorPosition As Point = CType(sender, System.Windows.Forms.TreeView).PointToClient(New Point(e.X, e.Y))
            'Gets node at new cursor position
            Dim targetNode As System.Windows.Forms.TreeNode = senderTreeViewControl.GetNodeAt(newCursorPosition)

            'Checks if the target node can be dropped on, if not, if the node is the root node or if the node being dropped on is 
            'already selected
            If Not (TypeOf targetNode Is CvCategoryNode) Then
                e.Effect = DragDropEffects.None
                Return
            End If

            'Does not allow the user to drop items into the Elvaria category
            If CType(targetNode, CvCategoryNode).ID = 0 Then
                e.Effect = DragDropEffects.None
                Return
            End If

            'Set selectedNode to the proper value if the items have changed
            If (senderTreeViewControl.SelectedNode IsNot targetNode) Then
                senderTreeViewControl.SelectedNode = targetNode
                Dim draggedNode As TreeNode = CType(e.Data.GetData("DalneZo.PodcastNode"), TreeNode)

                'Checks if the dragged node is relative to the draggee
                While (targetNode IsNot Nothing)
                    If (targetNode Is draggedNode) Then
                        e.Effect = DragDropEffects.None
                        Return
                    End If
                    targetNode = targetNode.Parent
                End While
            End If

            e.Effect = DragDropEffects.Move
        Catch ex As Exception
            Log.WriteInfo("Podcast Download Manager could not perform a drag drop action " & ex.ToString())
        End Try
    End Sub
    ''' <summary>
    ''' The target is the category selected during DragOver, not recomputed from the drop point.
    ''' Every PodcastNode selected in channelTreeView is imported, not just the dragged one. If the
    ''' category no longer exists in the database, the category tree is reloaded instead.
    ''' </summary>
    Public Sub elvariaCategoriesView_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles elvariaCategoriesView.DragDrop
        Try
            If (Not e.Data.GetDataPresent("DalneZo.PodcastNode", True)) Then
                Return
            End If
            'Creates the object in the new position
            Dim targetTreeView As System.Windows.Forms.TreeView = CType(sender, System.Windows.Forms.TreeView)
            Dim draggedNode As PodcastNode = CType(e.Data.GetData("DalneZo.PodcastNode"), PodcastNode)
            Dim targetNode As CvCategoryNode = CType(targetTreeView.SelectedNode, CvCategoryNode)

            If (Not targetNode Is Nothing) Then
                Dim selectedNodes As ArrayList = channelTreeView.SelectedNodes

                'Adds all the selected items
                For i As Integer = 0 To selectedNodes.Count - 1
                    If (TypeOf selectedNodes(i) Is PodcastNode) Then
                        Dim episode As PodcastNode = CType(selectedNodes(i), PodcastNode)
                        'Checks if the category if exists
                        If (ifCategoryExists(targetNode.ID)) Then
                            ' The tree node is added only after the database rows, the file copy
                            ' and the encryption have all succeeded.
                            If (InsertIntoDatabase(targetNode.ID, episode.podcastTitle, episode.podcastLink, episode.podcastChannelURL, episode.podcastFileSize)) Then
                                Dim filesystemFile As New PodcastNode(episode.podcastTitle, episode.podcastFileSize, episode.podcastLink, episode.podcastChannelURL)
                                filesystemFile.SelectedImageIndex = 2
                                filesystemFile.ImageIndex = 2
                                targetNode.Nodes.Add(filesystemFile)
                                episode.ImageIndex = 2
                                episode.SelectedImageIndex = 2
                                episode.EnsureVisible()
                                targetTreeView.SelectedNode = filesystemFile
                            Else
                                Log.WriteInfo("Unable to insert " & episode.podcastTitle & " into database")
                            End If
                        Else
                            ' Reloading replaces nodes that no longer match the database, so a
                            ' deleted category disappears from the view.
                            refreshCategoryTree()

                        End If
                    End If
                Next

            End If

        Catch ex As Exception
            Log.WriteInfo("Podcast Download Manager could not perform a drag drop action " & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Imports one cached episode as a library entry. The cache file name comes from Source, the
    ''' episode URL, while the CV_Videos Source column is given publisher, the channel URL. Steps:
    ''' check the cached file, open a connection, check the category, read its permission and home
    ''' status, insert a CV_Videos row and a CV_AudioChapters row in one ReadCommitted transaction,
    ''' copy the file under the identity number, encrypt the copy, then commit. Returns False when a
    ''' step before the commit fails.
    ''' </summary>
    Private Function InsertIntoDatabase(ByVal categoryID As Integer, ByVal title As String, ByVal Source As String, ByVal publisher As String, ByVal FileSize As Double) As Boolean

        Dim strProducer As String = ""
        Dim strDescription As String = ""

        ' Same name derivation as downloadPodCast, so the URL locates the file that was downloaded
        ' for it.
        Dim cvFileName As String = Encryption.MD5Encrypt(Source) & ".mp3"
        ' Computed before the existence check. GetAudioFileDuration returns TimeSpan.Zero when the
        ' file is missing or cannot be read.
        Dim AudioTimeSpan As TimeSpan = GetAudioFileDuration(cacheDirectory & "\" & cvFileName)
        Dim audioChapterID As Integer
        Dim AudioOleDb_cmd As OleDbCommand

        Try
            ' When the cached file has disappeared, the refresh calls drop its
            ' Downloadedepisodes.xml record, because refreshDownloadedEpisodeList removes rows
            ' without a file. The tree is rebuilt before returning False.
            If (Not (System.IO.File.Exists(cacheDirectory & "\" & cvFileName))) Then
                MsgBox(cvFileName & " was missing from the cache directory, please re-download this file.", MsgBoxStyle.Exclamation, Me.Text)
                Log.WriteInfo("insertIntoDatabase : File was missing : " & cvFileName)
                refreshDownloadedEpisodeList()
                refreshChannelTree()
                Return False
            End If
        Catch exch As Exception
            MsgBox(exch.Message, MsgBoxStyle.Critical, Me.Text)
            Log.WriteInfo("insertIntoDatabase : " + exch.ToString())
            Return False
        End Try

        Log.WriteInfo("Connecting to database")

        Dim OleDB_cx As OleDbConnection
        Try
            OleDB_cx = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + databaseFilePath + ";Persist Security Info=False")
            OleDB_cx.Open()
        Catch ex As Exception
            Log.WriteInfo("insertIntoDatabase : " + ex.ToString())
            MsgBox("Podcast Manager could not connect to ElvaRia database. Error: -5702 " & vbNewLine & vbNewLine & ex.Message & System.Environment.NewLine _
                   & "It should be located at " & databaseFilePath & System.Environment.NewLine & _
                   "Please report this error to your system adminstrator." & System.Environment.NewLine & _
                   "For more information please visit http://www.mediavendor.example/support", MsgBoxStyle.Critical, Me.Text)
            Return False
        End Try

        'Checks if the Category ID actually exists and inserts a new audio chapter entry
        Log.WriteInfo("Insert into CV_Videos")
        ' ifCategoryExists and GetCategoryBasicInfo each open their own connection. The connection
        ' opened above is kept for the transaction.
        If (Not (ifCategoryExists(categoryID))) Then
            Log.WriteInfo("Category ID : " & CStr(categoryID) & "does not exist")
            Return False

        Else
            ' Get category permission & HomeStatus info
            Dim categoryInfo As CvCategoryBasicInfo = GetCategoryBasicInfo(categoryID)

            Dim OleDB_tx As OleDbTransaction
            Try
                ' Both inserts and both identity reads share this transaction. The copy and
                ' encryption steps below roll it back on failure, so the database gains no rows
                ' for a file that never reached the library.
                OleDB_tx = OleDB_cx.BeginTransaction(System.Data.IsolationLevel.ReadCommitted)
                Dim sql As String = "INSERT INTO CV_Videos (CategoryID, VideoTitle, Source, ObjectTypeID, Producer, Description, PermissionValue, Duration, HomeStatus)" + _
                            "VALUES (@CategoryID, @Title, @Source, 3, @Producer, @Description, @PermissionValue, @Duration, @HomeStatus)"

                ' OleDb binds parameters by position, not by name, so the Add order below must
                ' match the order of the placeholders in the VALUES list.
                AudioOleDb_cmd = New OleDbCommand(sql, OleDB_cx, OleDB_tx)

                ' Add parameters
                AudioOleDb_cmd.Parameters.Add(New OleDbParameter("@CategoryID", OleDbType.Integer))
                AudioOleDb_cmd.Parameters.Add(New OleDbParameter("@Title", OleDbType.VarChar))
                AudioOleDb_cmd.Parameters.Add(New OleDbParameter("@Source", OleDbType.VarChar))
                AudioOleDb_cmd.Parameters.Add(New OleDbParameter("@Producer", OleDbType.VarChar))
                AudioOleDb_cmd.Parameters.Add(New OleDbParameter("@Description", OleDbType.VarChar))
                AudioOleDb_cmd.Parameters.Add(New OleDbParameter("@PermissionValue", OleDbType.Integer))
                AudioOleDb_cmd.Parameters.Add(New OleDbParameter("@Duration", OleDbType.VarChar))
                AudioOleDb_cmd.Parameters.Add(New OleDbParameter("@HomeStatus", OleDbType.Integer))

                AudioOleDb_cmd.Parameters("@CategoryID").Value = categoryID
                AudioOleDb_cmd.Parameters("@Title").Value = title
                AudioOleDb_cmd.Parameters("@Source").Value = publisher
                AudioOleDb_cmd.Parameters("@Producer").Value = strProducer
                AudioOleDb_cmd.Parameters("@Description").Value = strDescription
                AudioOleDb_cmd.Parameters("@PermissionValue").Value = categoryInfo.Permission
                ' The span already holds whole seconds, because GetAudioFileDuration floors them,
                ' so Ceiling leaves the value unchanged. For example, 125 seconds is passed to
                ' ToReadableDuration as 125.
                AudioOleDb_cmd.Parameters("@Duration").Value = DurationUtils.ToReadableDuration(CInt(Math.Ceiling(AudioTimeSpan.TotalSeconds)))
                AudioOleDb_cmd.Parameters("@HomeStatus").Value = categoryInfo.HomeStatus

                AudioOleDb_cmd.ExecuteNonQuery()

                'Gets the latest id inserted in the CV_AudioID
                AudioOleDb_cmd = New OleDbCommand("SELECT @@IDENTITY", OleDB_cx, OleDB_tx)
                audioChapterID = AudioOleDb_cmd.ExecuteScalar()

                'Creates an audio chapter Entry
                AudioOleDb_cmd = New OleDbCommand("INSERT INTO CV_AudioChapters (AudioID, ChapterNumber, FileExtension, FileSize, ChapterTime, ChapterTitle, PermissionValue, Checksum)" + _
                                                    "VALUES(@AudioID, 1, @FileExtension, @FileSize, @ChapterTime, @ChapterTitle, @PermissionValue, @Checksum)", _
                                                    OleDB_cx, OleDB_tx)

                AudioOleDb_cmd.Parameters.Add(New OleDbParameter("@AudioID", OleDbType.Integer))
                AudioOleDb_cmd.Parameters.Add(New OleDbParameter("@FileExtension", OleDbType.VarChar))
                AudioOleDb_cmd.Parameters.Add(New OleDbParameter("@FileSize", OleDbType.Integer))
                AudioOleDb_cmd.Parameters.Add(New OleDbParameter("@ChapterTime", OleDbType.Integer))
                AudioOleDb_cmd.Parameters.Add(New OleDbParameter("@ChapterTitle", OleDbType.VarChar))
                AudioOleDb_cmd.Parameters.Add(New OleDbParameter("@PermissionValue", OleDbType.Integer))
                AudioOleDb_cmd.Parameters.Add(New OleDbParameter("@Checksum", OleDbType.VarChar))

                AudioOleDb_cmd.Parameters("@AudioID").Value = audioChapterID
                AudioOleDb_cmd.Parameters("@FileExtension").Value = ".mp3"
                ' Size in KB from the cached file. For example, a 3,145,728-byte file gives 3072.
                AudioOleDb_cmd.Parameters("@FileSize").Value = FileLen(cacheDirectory & "\" & cvFileName) / 1024
                ' Whole seconds as a number, while CV_Videos.Duration above receives the readable
                ' text form.
                AudioOleDb_cmd.Parameters("@ChapterTime").Value = AudioTimeSpan.TotalSeconds
                AudioOleDb_cmd.Parameters("@ChapterTitle").Value = title
                AudioOleDb_cmd.Parameters("@PermissionValue").Value = categoryInfo.Permission

                Using calculator As New CvCalculator
                    ' The checksum covers the unencrypted cached file, not the encrypted library
                    ' copy made later.
                    AudioOleDb_cmd.Parameters("@Checksum").Value = calculator.MD5CalcFile(IO.Path.Combine(cacheDirectory, cvFileName))

                End Using

                AudioOleDb_cmd.ExecuteNonQuery()

            Catch ex As Exception
                MsgBox("Podcast Manager encountered an error while updating the database, Error Code : -5720 " & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Critical, Me.Text)
                Log.WriteInfo("Podcast Manager encountered an error while updating the database, Error Code : -5720." & ex.ToString())
                Return False
            End Try

            'Gets the latest id inserted in the CV_AudioID
            Try
                ' Reread after the chapter insert. Whatever @@IDENTITY now returns, rather than
                ' the CV_Videos id read earlier, becomes the file name in the audio data
                ' directory.
                AudioOleDb_cmd = New OleDbCommand("SELECT @@IDENTITY", OleDB_cx, OleDB_tx)
                audioChapterID = CInt(AudioOleDb_cmd.ExecuteScalar())

            Catch ex As Exception
                MsgBox("Podcast Manager encountered an error while reading from the database. Error Code : -5711 " & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Critical, Me.Text)
                Log.WriteInfo("Podcast Manager encountered an error while reading from the database. Error Code : -5711. " & ex.ToString())
                Try
                    OleDB_tx.Rollback()
                Catch ex2 As Exception
                    Log.WriteInfo("insertIntoDatabase : " + ex.ToString())
                End Try
                Return False
            End Try

            'Copies the file into the ElvaRia Media Library
            Try
                Log.WriteInfo("Copying " & cvFileName & " to datapath")
                ' File.Copy without the overwrite flag throws when the target exists, so a
                ' leftover file with the same number is deleted first.
                If (System.IO.File.Exists(audioFileDirPath & "\" & CStr(audioChapterID) & ".mp3")) Then
                    System.IO.File.Delete(audioFileDirPath & "\" & CStr(audioChapterID) & ".mp3")
                    Log.WriteInfo("insertIntoDatabase : Deleting a file from the ElvaRia Library - does not match database entry ")
                End If
                ' The cache keeps its plain copy, so the same episode can be imported into other
                ' categories later.
                System.IO.File.Copy(cacheDirectory & "\" & cvFileName, audioFileDirPath & "\" & CStr(audioChapterID) & ".mp3")
            Catch ex2 As Exception
                Log.WriteInfo("insertIntoDatabase : " + ex2.ToString())
                MsgBox("Podcast Manager was unable to copy the file " & CStr(audioChapterID) & ".mp3 to the ElvaRia Library Server. Error Code : -5780" & vbNewLine & vbNewLine & ex2.Message, MsgBoxStyle.Critical, Me.Text)
                Try
                    OleDB_tx.Rollback()
                Catch ex3 As Exception
                    Log.WriteInfo("insertIntoDatabase : " + ex2.ToString())
                End Try
                Return False
            End Try

            'Encrypts the copied file
            Try
                Dim fileEncryptor As New Encryption
                ' EncryptFile is given the library copy's path, so the copy is processed in place
                ' and the cached original is left untouched.
                fileEncryptor.EncryptFile(audioFileDirPath & "\" & CStr(audioChapterID) & ".mp3")
            Catch ex2 As Exception
                Log.WriteInfo("insertIntoDatabase : " + ex2.ToString())
                MsgBox("Podcast Manager was unable to encrypt the file " & CStr(audioChapterID) & ".mp3  the target file may be used by another process. Error Code : -5781" & vbNewLine & vbNewLine & ex2.Message, MsgBoxStyle.Critical, Me.Text)
                Try
                    OleDB_tx.Rollback()
                Catch ex3 As Exception
                    Log.WriteInfo("insertIntoDatabase : " + ex2.ToString())
                End Try
                Return False
            End Try

            Try
                ' Commit comes last, so a failed copy or encryption can still roll back both
                ' inserted rows.
                OleDB_tx.Commit()
                OleDB_cx.Close()
            Catch ex As Exception
                Log.WriteInfo("insertIntoDatabase : " + ex.ToString())
            End Try

            Return True
        End If
    End Function

    ''' <summary>
    ''' Reads PermissionValue and HomeStatus for one category with a parameterised query. When the
    ''' row is missing or the read fails, the caller gets an unfilled CvCategoryBasicInfo with
    ''' whatever values a new instance holds. The Finally block closes the connection on every path.
    ''' </summary>
    Private Function GetCategoryBasicInfo(ByVal categoryID As Integer) As CvCategoryBasicInfo
        Dim OleDB_cx As OleDbConnection = Nothing
        Dim categoryInfo As New CvCategoryBasicInfo

        Try
            OleDB_cx = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + databaseFilePath + ";Persist Security Info=False")
            OleDB_cx.Open()

            Dim getInfoCmd As New OleDbCommand("SELECT PermissionValue, HomeStatus FROM CV_Categories WHERE ID = @ID", OleDB_cx)

            getInfoCmd.Parameters.Add(New OleDbParameter("@ID", OleDbType.Integer))
            getInfoCmd.Parameters("@ID").Value = categoryID

            Using reader As OleDbDataReader = getInfoCmd.ExecuteReader()
                If reader IsNot Nothing AndAlso reader.Read() Then
                    ' GetInt32 requires integer column values. A Null in either column throws, and
                    ' the exception is logged by the catch below.
                    categoryInfo.Permission = reader.GetInt32(reader.GetOrdinal("PermissionValue"))
                    categoryInfo.HomeStatus = reader.GetInt32(reader.GetOrdinal("HomeStatus"))
                End If
            End Using

        Catch ex As Exception
            Log.WriteInfo(String.Format("Failed to get library category info (Category ID: {0}) - {1}", categoryID, ex.ToString()))

        Finally
            If OleDB_cx IsNot Nothing Then
                OleDB_cx.Close()
            End If
        End Try

        Return categoryInfo
    End Function

    ''' <summary>
    ''' Splits podcastManagement's width between the two trees, with AssignButton between them. For
    ''' example, a width of 800 makes each tree 800/2 - 24 = 376 pixels wide, the button starts at
    ''' the channel tree's right edge, and the category tree starts at the button's right edge.
    ''' Nothing moves while no form of the application is active.
    ''' </summary>
    Private Sub podcastmanagement_resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles podcastManagement.Resize
        Try

            If Not (channelTreeView Is Nothing Or Form.ActiveForm Is Nothing) Then

                channelTreeView.Width = podcastManagement.Width / 2 - 24
                lblDownloadedEpisodesTree.Width = channelTreeView.Width
                lblDownloadedEpisodesTree.Left = channelTreeView.Left

            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, Me.Text)
            Log.WriteInfo("podcastManagement_resize : " & ex.ToString())
        End Try

        Try

            If Not (elvariaCategoriesView Is Nothing Or Form.ActiveForm Is Nothing) Then

                ' The button is placed before the category tree, because the category tree's Left
                ' is computed from the button's position.
                If Not (AssignButton Is Nothing Or Form.ActiveForm Is Nothing) Then
                    AssignButton.Left = channelTreeView.Left + channelTreeView.Width
                End If

                elvariaCategoriesView.Width = podcastManagement.Width / 2 - 24
                elvariaCategoriesView.Left = AssignButton.Left + AssignButton.Width
                lblLibraryCategoryTree.Width = elvariaCategoriesView.Width
                lblLibraryCategoryTree.Left = elvariaCategoriesView.Left
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, Me.Text)
            Log.WriteInfo("podcastManagement_resize :" & ex.ToString())
        End Try


    End Sub

    ''' <summary>
    ''' Imports every selected PodcastNode in channelTreeView into the selected category through
    ''' InsertIntoDatabase. If the root (ID 0) is selected, the whole click returns at the first
    ''' episode. If the selection is not a CvCategoryNode, each episode is skipped. At the end, the
    ''' last node created becomes selected, or the selection is cleared when nothing was imported.
    ''' </summary>
    Private Sub AssignButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AssignButton.Click
        Try

            Dim selectedNodes As ArrayList = channelTreeView.SelectedNodes
            'Adds all the selected items
            Dim NewnodePosition As PodcastNode = Nothing
            Dim i As Integer
            For i = 0 To selectedNodes.Count - 1
                If (TypeOf selectedNodes(i) Is PodcastNode) Then
                    Dim existingChannelNode As PodcastNode = CType(selectedNodes(i), PodcastNode)
                    'Checks if the category if exists
                    If (TypeOf (elvariaCategoriesView.SelectedNode) Is CvCategoryNode) Then
                        Dim selectedCvNode As CvCategoryNode = CType(elvariaCategoriesView.SelectedNode, CvCategoryNode)
                        'Doesn't allow the podcast to be imported to elvaria
                        If (selectedCvNode.ID = 0) Then
                            Return
                        Else
                            If (InsertIntoDatabase(selectedCvNode.ID, existingChannelNode.podcastTitle, existingChannelNode.podcastLink, existingChannelNode.podcastChannelURL, existingChannelNode.podcastFileSize)) Then
                                NewnodePosition = New PodcastNode(existingChannelNode.podcastTitle, existingChannelNode.podcastFileSize, existingChannelNode.podcastLink, existingChannelNode.podcastChannelURL)
                                NewnodePosition.SelectedImageIndex = 2
                                NewnodePosition.ImageIndex = 2
                                selectedCvNode.Nodes.Add(NewnodePosition)
                            Else
                                Log.WriteInfo("Podcast Download Manager could not insert" & existingChannelNode.podcastTitle & "into database")
                            End If
                        End If
                    End If

                End If
            Next
            elvariaCategoriesView.SelectedNode = NewnodePosition

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, Me.Text)
            Log.WriteInfo("Failed to add podcast audio to the library: " + ex.ToString())
        End Try
    End Sub
    ''' <summary>
    ''' The button is enabled only when an episode node and a category node are both selected. When
    ''' the channel selection is a channel rather than an episode, the button keeps its current
    ''' state.
    ''' </summary>
    Private Sub channelTreeView_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles channelTreeView.AfterSelect
        Try
            If (channelTreeView.SelectedNode IsNot Nothing) Then
                If (TypeOf channelTreeView.SelectedNode Is PodcastNode) Then
                    If (elvariaCategoriesView.SelectedNode IsNot Nothing) Then
                        If (TypeOf elvariaCategoriesView.SelectedNode Is CvCategoryNode) Then
                            AssignButton.Enabled = True
                        Else
                            AssignButton.Enabled = False
                        End If
                    Else
                        AssignButton.Enabled = False
                    End If
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, Me.Text)
            Log.WriteInfo("channelTreeView_AfterSelect : " & ex.ToString())
        End Try
    End Sub
    ''' <summary>
    ''' Same rule as channelTreeView_AfterSelect, so a change in either tree updates the button.
    ''' </summary>
    Private Sub elvariaCategoriesView_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles elvariaCategoriesView.AfterSelect
        Try

            If (channelTreeView.SelectedNode IsNot Nothing) Then
                If (TypeOf channelTreeView.SelectedNode Is PodcastNode) Then
                    If (elvariaCategoriesView.SelectedNode IsNot Nothing) Then
                        If (TypeOf elvariaCategoriesView.SelectedNode Is CvCategoryNode) Then
                            AssignButton.Enabled = True
                        Else
                            AssignButton.Enabled = False
                        End If
                    Else
                        AssignButton.Enabled = False
                    End If
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, Me.Text)
            Log.WriteInfo("elvariaCategoriesView_AfterSelect : " & ex.ToString())
        End Try
    End Sub
    ''' <summary>
    ''' With exactly one node selected, a press moves the selection to the node under the pointer,
    ''' which may be Nothing when clicking empty space. With several nodes selected, the selection
    ''' is left alone, so a drag started from here carries all of them.
    ''' </summary>
    Private Sub channelTreeView_onClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles channelTreeView.MouseDown
        Try
            If channelTreeView.SelectedNodes.Count = 1 Then
                Dim selectednode As TreeNode = channelTreeView.GetNodeAt(e.X, e.Y)
                channelTreeView.SelectedNode = selectednode
            End If
        Catch ex As Exception
            Log.WriteInfo("channelTreeView_onClick" & ex.ToString())
        End Try
    End Sub

    '******************************************************
    ' ***** Channel View Event Listeners/Methods ******
    '******************************************************

    'Refreshes the channel list 
    Private Sub refreshChannelList()

        channelView.Items.Clear()

        Dim ChannelDataSet As New DataSet("Channels")
        Dim ChannelDataTable As New DataTable

        Try
            ChannelDataSet.ReadXml(cacheDirectory & "\Channels.xml")
        Catch ex As Exception
            Log.WriteInfo("refreshChannelList : " & ex.ToString())
            MsgBox("Podcast Manager could not parse the channel list, it may have been corrupted or is missing. Creating new channel list." & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Exclamation, Me.Text)
        End Try

        'If the Channels.xml does not contain a channels table, write it
        Try
            If Not (ChannelDataSet.Tables.Contains("Channels")) Then
                Log.WriteInfo("Writing empty channels xml")
                ChannelDataSet.Tables.Add("Channels")
                ChannelDataTable = ChannelDataSet.Tables("Channels")
                ChannelDataTable.Columns.Add("Title")
                ChannelDataTable.Columns.Add("Link")
                ChannelDataSet.WriteXml(cacheDirectory & "\Channels.xml")
            End If
        Catch ex As Exception
            Log.WriteInfo("refreshChannelList : " & ex.ToString())
            MsgBox("Podcast Manager could not write channel list to file" & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Critical, Me.Text)
        End Try

        Try
            If (ChannelDataSet.Tables.Contains("Channels")) Then
                ChannelDataTable = ChannelDataSet.Tables("Channels")
                For Each channels As DataRow In ChannelDataTable.Rows

                    Dim channelTitle = CType(channels("Title"), String)
                    Dim channelLink = New ListViewItem(channelTitle)
                    channelLink.SubItems.Add(channels("Link"))
                    channelView.Items.Add(channelLink)

                Next
            End If
        Catch ex As Exception
            Log.WriteInfo("refreshChannelList : " & ex.ToString())
            MsgBox("Podcast Manager encountered an error while accessing the channel listview control" & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Critical, Me.Text)
        End Try
    End Sub

    ''' <summary>
    ''' Normalises the typed URL, rejects duplicates, fetches and parses the feed, then appends a
    ''' row to Channels.xml. The feed must contain channel title, link and description elements, or
    ''' it is rejected as not RSS. The stored Link is the URL the user entered, not the feed's own
    ''' link element, so duplicate checks compare typed URLs.
    ''' </summary>
    Private Sub addFeed_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles addFeedButton.Click

        Dim channelURL As String = txtFeedUrl.Text.Trim
        If String.IsNullOrEmpty(channelURL) Then
            Return
        End If

        ' Writes the trimmed text back, so the box shows what will be used.
        txtFeedUrl.Text = channelURL

        Dim ithChannel As New XmlDocument()
        ' With no resolver, the feed document cannot pull in external DTDs or entities while
        ' loading.
        ithChannel.XmlResolver = Nothing
        Dim xmlNodes As XmlNodeList
        Dim tempItem As New ListViewItem()

        Dim feedRequest As HttpWebRequest = Nothing
        Dim channelListTitle As String = Nothing
        Dim channelListLink As String = Nothing

        If Not channelURL.StartsWith("http://", StringComparison.OrdinalIgnoreCase) AndAlso Not channelURL.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then
            channelURL = "http://" + channelURL
        End If

        ' The check is an exact string comparison, so URLs differing only in letter case or a
        ' trailing slash count as different channels.
        If (checkIfChannelExists(channelURL)) Then
            MsgBox(channelURL & " already exists in the channel list", MsgBoxStyle.Information, Me.Text)
            Return
        End If

        Try
            ' Create the webrequest
            feedRequest = CType(HttpWebRequest.Create(New Uri(channelURL)), HttpWebRequest)
            ' The timeout is 10 seconds. The same timeout, redirect and user agent settings are
            ' repeated for episode and download requests.
            feedRequest.Timeout = 10000
            feedRequest.AllowAutoRedirect = True
            feedRequest.UserAgent = CvPodcastInfo.HttpUserAgentString
        Catch ex As Exception
            Log.WriteInfo("addFeed_click : " & ex.ToString())
            MsgBox(String.Format("ElvaRia Podcast Manager cannot connect to {0}. " & _
                    "Please make sure that the entered podcast URL is correct and the proxy settings are correct.{1}{1}{2}", channelURL, vbNewLine, ex.Message), _
                    MsgBoxStyle.Exclamation, Me.Text)
            Return
        End Try

        Try
            feedRequest.Proxy = GetCurrentProxy()
        Catch eproxy As Exception
            Log.WriteInfo("addFeed_click : " + eproxy.ToString())
            MsgBox("Podcast Manager could not create a web proxy. Error : -5760 " & vbNewLine & vbNewLine & eproxy.Message, MsgBoxStyle.Exclamation, Me.Text)
            Return
        End Try

        'Load the XMLDocument with the rss nfrom the url
        Try
            ' The response is disposed as soon as the document has been loaded from its stream.
            Using feedResponse As WebResponse = feedRequest.GetResponse() : ithChannel.Load(feedResponse.GetResponseStream()) : End Using
        Catch wexfeed As WebException
            ' A 404 is detected from the exception text, not from the response status code.
            If wexfeed.Message.Contains("404") Then
                MsgBox("The podcast feed could not be found.", MsgBoxStyle.Critical, Me.Text)
            Else
                MsgBox("Podcast Manager encountered a problem while loading the podcast feed :" & vbNewLine & vbNewLine & wexfeed.Message, MsgBoxStyle.Critical, Me.Text)
            End If
            Return
        Catch exfeed As Exception
            Log.WriteInfo("addFeed_click : " + exfeed.ToString())
            MsgBox("Podcast Manager encountered a problem while loading the podcast feed :" & vbNewLine & vbNewLine & exfeed.Message, MsgBoxStyle.Critical, Me.Text)
            Return
        End Try

        Try
            'Check for the title
            xmlNodes = ithChannel.SelectNodes("//channel/title")
            ' Throwing an empty exception sends a missing element to the shared catch, which
            ' reports the feed as not conforming to RSS 2.0.
            If xmlNodes.Count = 0 Then
                Throw New Exception()
            End If

            ' Get the channel title and link
            For Each feedNode As XmlNode In xmlNodes
                ' When several channel title elements exist, the last one wins.
                channelListTitle = feedNode.InnerText
            Next

            'Check for the link
            xmlNodes = ithChannel.SelectNodes("//channel/link")
            If xmlNodes.Count = 0 Then
                Throw New Exception()
            End If

            For Each feedNode As XmlNode In xmlNodes
                channelListLink = feedNode.InnerText
            Next

            'Check for the description
            xmlNodes = ithChannel.SelectNodes("//channel/description")
            If xmlNodes.Count = 0 Then
                Throw New Exception()
            End If

            For Each feedNode As XmlNode In xmlNodes
                Dim podcastChannelLinkDescription As String = feedNode.InnerText
            Next
        Catch exxml As Exception
            Log.WriteInfo("addFeed_click : " + exxml.ToString())
            MsgBox("Podcast Manager encountered a problem while parsing the podcast feed - feed may not conform to the RSS 2.0 Specification" & vbNewLine & vbNewLine & exxml.Message, MsgBoxStyle.Critical, Me.Text)
            Return
        End Try

        Dim channelsDataTable As New DataTable
        Dim channelsDataSet As New DataSet("Channels")

        'Checks if the Channels.xml exists
        If Not (System.IO.File.Exists(cacheDirectory & "\Channels.xml")) Then
            MsgBox("Podcast Manager could not locate the channel list. Please restart the Podcast Manager", MsgBoxStyle.Critical, Me.Text)
        End If

        Try
            channelsDataSet.ReadXml(cacheDirectory & "\Channels.xml")
        Catch ex As Exception
            Log.WriteInfo("addFeed_click : " & ex.ToString())
            MsgBox("Podcast Manager could not parse the channel list, it may have been corrupted. Creating new channel list.", MsgBoxStyle.Exclamation, Me.Text)
        End Try

        'If the Channels.xml does not contain a channels table, write it
        If Not (channelsDataSet.Tables.Contains("Channels")) Then
            channelsDataSet.Tables.Add("Channels")
            Dim channelsTable As DataTable = channelsDataSet.Tables("Channels")
            channelsTable.Columns.Add("Title")
            channelsTable.Columns.Add("Link")
        End If

        ' Clear empties the rows but keeps the table, so the second ReadXml loads the file's rows
        ' into a known schema. This covers the case where the table had to be created above.
        channelsDataSet.Clear()

        'Inserts the channel into the list
        Try
            channelsDataSet.ReadXml(cacheDirectory & "\Channels.xml")
        Catch ex As Exception
            Log.WriteInfo("addFeed_Click : " & ex.ToString())
            MsgBox("Podcast Manager could not parse the channel list, it may have been corrupted. Creating new channel list.", MsgBoxStyle.Exclamation, Me.Text)
        End Try

        Try

            Dim channelsTable As DataTable = channelsDataSet.Tables("Channels")
            Dim drow As DataRow = channelsTable.NewRow()
            drow("Title") = channelListTitle
            ' The normalised input URL is stored, not channelListLink from the feed.
            drow("Link") = channelURL
            channelsTable.Rows.Add(drow)
            channelsDataSet.WriteXml(cacheDirectory & "\Channels.xml")
            tempItem = New ListViewItem(channelListTitle)
            tempItem.SubItems.Add(channelURL)
            ' This row is transient: refreshChannelList below clears channelView and rebuilds it
            ' from the file.
            channelView.Items.Add(tempItem)

        Catch ex As Exception
            MsgBox("Podcast Manager could not write channel list to file." & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Critical, Me.Text)
            Log.WriteInfo("addFeed_click : " & ex.ToString())
        End Try

        txtFeedUrl.Text = ""
        refreshChannelList()
        refreshChannelTree()

    End Sub

    ''' <summary>
    ''' Uses the library's proxy settings when they are enabled, otherwise the empty proxy from the
    ''' same object. Every web request in this form gets its proxy here.
    ''' </summary>
    Private Function GetCurrentProxy() As IWebProxy
        If ZalroNex.ZalroNexObject.IsElvaRiaLibraryProxyEnabled() Then
            Return ZalroNex.ZalroNexObject.GetElvaRiaLibraryProxy(False)
        End If

        Return ZalroNex.ZalroNexObject.GetEmptyProxy()
    End Function

    '******************************************************
    ' ***** Download Queue Event Listeners/Methods ******
    '******************************************************

    Private Sub downloadPodCast(ByVal retrieveEpisodeItem As ListViewItem)

        Dim md5EncryptedfileName As String = Nothing
        Dim episodeURL As String = Nothing

        'Creates a timer and starts it
        Dim transferTimer As New System.Timers.Timer(1000)
        AddHandler transferTimer.Elapsed, AddressOf TimerFired

        'Gets the episode URL and the cached file name
        Try
            episodeURL = retrieveEpisodeItem.SubItems(2).Text
            ' The same derivation is used by refreshDownloadedEpisodeList, InsertIntoDatabase and
            ' the delete handlers, which is how a URL finds its cached file.
            md5EncryptedfileName = Encryption.MD5Encrypt(episodeURL) & ".mp3"
            Log.WriteInfo("Downloading file : " & episodeURL & ":" & md5EncryptedfileName)
        Catch exg As Exception
            MsgBox(exg.Message, MsgBoxStyle.Critical, Me.Text)
            Log.WriteInfo("downloadPodcast : " & exg.ToString())
        End Try

        ' VB array bounds are inclusive, so this array has 257 elements. Each Read below fills at
        ' most 256.
        Dim ithByteArray As Byte() = New Byte(256) {}

        ' Create a webrequest with the file to obtain
        Dim dlWebRequest As HttpWebRequest
        Try
            ' Status goes to queueView row 0, because the item being downloaded is always the head
            ' of episodeQueue and therefore the first row of queueView.
            Me.Invoke(New System.Windows.Forms.MethodInvoker(Sub() queueView.Items(0).SubItems(4).Text = "Requesting file " + md5EncryptedfileName))
            dlWebRequest = CType(HttpWebRequest.Create(episodeURL), HttpWebRequest)
            dlWebRequest.Timeout = 10000
            dlWebRequest.AllowAutoRedirect = True
            dlWebRequest.UserAgent = CvPodcastInfo.HttpUserAgentString
        Catch exr As Exception
            Log.WriteInfo("downloadPodcast : " & exr.ToString())
            MsgBox("Podcast Manager encountered a problem while creating a web request. Error Code : -5751. " & vbNewLine & vbNewLine & exr.Message, MsgBoxStyle.Critical, Me.Text)
            Me.Invoke(New System.Windows.Forms.MethodInvoker(Sub() queueView.Items(0).Selected = True))
            continueDownload = False
            Throw New Exception()
        End Try

        'Sets the request's proxy
        Try
            dlWebRequest.Proxy = GetCurrentProxy()
        Catch eproxy As Exception
            Log.WriteInfo("downloadPodcast : " + eproxy.ToString())
            MsgBox("Podcast Manager could not create a web proxy. Error : -5760 " & vbNewLine & vbNewLine & eproxy.Message, MsgBoxStyle.Exclamation, Me.Text)
            Return
        End Try

        'Gets the response from the podcast server
        Dim dlWebResponse As WebResponse
        Try
            'Gets the response from the web request
            dlWebResponse = dlWebRequest.GetResponse()
        Catch exw As Exception
            MsgBox("Podcast Manager encountered a problem while waiting for a response from the server. Error Code : -5752. " & vbNewLine & vbNewLine & exw.Message, MsgBoxStyle.Exclamation, Me.Text)
            Log.WriteInfo("Download Podcast exception : " & exw.ToString())
            ' A failed response removes the item from both lists before throwing, so this episode
            ' is not tried again, and downloadQueue starts the next item's count from zero.
            Me.Invoke(New System.Windows.Forms.MethodInvoker(Sub()
                queueView.Items.RemoveAt(0)
                episodeQueue.RemoveAt(0)
            End Sub))
            Throw New Exception()
        End Try

        ' Open the response subsequently as a filestream
        Dim cacheFileStream As FileStream = Nothing
        Dim inputStream As Stream = Nothing
        Try
            ' FileMode.Create truncates any earlier partial file of the same name, so a retry
            ' starts from zero bytes.
            cacheFileStream = New FileStream(cacheDirectory & "\" & md5EncryptedfileName, FileMode.Create)
            inputStream = dlWebResponse.GetResponseStream()
            Me.Invoke(New System.Windows.Forms.MethodInvoker(Sub() retrieveEpisodeItem.SubItems(4).Text = "Downloading.. "))
            refreshEpisodeView()
        Catch ex5 As Exception
            MsgBox(ex5.Message, MsgBoxStyle.Critical, Me.Text)
            Log.WriteInfo("downloadPodcast : " & ex5.ToString())
        End Try

        'Resets the byte read
        lastBytesRead = 0
        totalBytesRead = 0
        Dim amountRead As Integer
        Dim percentage As Integer = 0
        Dim contentLength As Integer


        ' Tag holds the enclosure length in bytes, set by refreshEpisodeViewOnUiThread from the feed. The
        ' response's Content-Length is used only when the feed gave no length or one that could
        ' not be parsed.
        If retrieveEpisodeItem.Tag Is Nothing Then
            'Checks if the ContentLength In The Header is valid
            If (Convert.ToInt32(dlWebResponse.ContentLength)) < 0 Then
                cacheFileStream.Close()
                dlWebResponse.Close()
                Me.Invoke(New System.Windows.Forms.MethodInvoker(Sub() queueView.Items(0).SubItems(4).Text = "Content Header is missing, Retrying.. (" + CStr(retryCount) + ")"))
                If Not continueDownload Then
                    Dim downloadingItem As ListViewItem
                    Dim startQueue As Boolean = True
                    Dim itemsToRemove As New ArrayList
                    Dim episodeQueueItemsToRemove As New ArrayList
                    Dim i As Integer
                    Dim episodeQueueItem As ListViewItem

                    'Checks if the currently selected item is the one in the queue
                    For i = 0 To queueView.Items.Count - 1
                        downloadingItem = queueView.Items.Item(i)
                        If (downloadingItem.Selected) Then
                            If (downloadingItem.SubItems(2).Text = episodeURL) Then
                                startQueue = False
                            End If
                            itemsToRemove.Add(downloadingItem)
                            episodeQueueItem = episodeQueue.Item(i)
                            episodeQueueItemsToRemove.Add(episodeQueueItem)
                        End If
                    Next

                    'Removes the selected items from the episodeQueue
                    For i = 0 To episodeQueueItemsToRemove.Count - 1
                        ' Invoke waits until the delegate has run, so the lambda reads the current
                        ' value of i.
                        Me.Invoke(New System.Windows.Forms.MethodInvoker(Sub() episodeQueue.Remove(episodeQueueItemsToRemove(i))))
                    Next

                    'Removes the selected items from the queue
                    For i = 0 To itemsToRemove.Count - 1
                        Me.Invoke(New System.Windows.Forms.MethodInvoker(Sub() queueView.Items.Remove(itemsToRemove(i))))
                    Next

                    If Not startQueue Then
                        cacheFileStream.Close()
                        dlWebRequest.abort()
                        System.IO.File.Delete(cacheDirectory & "\" & md5EncryptedfileName)
                        transferTimer.Stop()
                        Me.Invoke(New System.Windows.Forms.MethodInvoker(Sub() lblTransferQueue.Text = " Transfer Queue"))
                        continueDownload = True
                        Throw New Exception()
                    Else
                        continueDownload = True
                    End If

                End If

                Throw New Exception()
            Else
                ' The header value is used only when the feed's enclosure length is unavailable.
                contentLength = CInt(dlWebResponse.ContentLength)
            End If
        Else
            ' Tag is the enclosure length parsed from the feed, in bytes.
            contentLength = CInt(retrieveEpisodeItem.Tag)
        End If
        Try
            ' Assign the fsInstream of the podcast into the memory stream
            Dim ithPercentage As Integer
            ' The rate counters are reset before the timer is enabled, so TimerFired averages only
            ' this download.
            secondsPassed = 0
            lastTransferRate = 0

            transferTimer.Enabled = True
            Do
                Application.DoEvents()
                amountRead = inputStream.Read(ithByteArray, 0, 256)
                cacheFileStream.Write(ithByteArray, 0, amountRead)
                'Sets the label to be the episode downloading..
                Try
                    ' Percentage of bytes received. For example, 500,000 of 2,000,000 gives 25.
                    ' The status updates only when the whole percent rises, so there are at most
                    ' about a hundred Invokes per download. With a contentLength of 0 the division
                    ' is not finite, CInt fails, and the catch below cycles the status through
                    ' three, four and five dots.
                    ithPercentage = CInt(Format((totalBytesRead / Convert.ToInt32(contentLength)) * 100, "0"))
                    If (ithPercentage > percentage) Then
                        Me.Invoke(New System.Windows.Forms.MethodInvoker(Sub() queueView.Items(0).SubItems(4).Text = "Downloading.. " & Format((totalBytesRead / Convert.ToInt32(contentLength)) * 100, "0") & "%"))
                        percentage = CInt(Format((totalBytesRead / Convert.ToInt32(contentLength)) * 100, "0"))
                    End If
                Catch indtf As Exception
                    If (queueView.Items(0).SubItems(4).Text = "Downloading... ") Then
                        Me.Invoke(New System.Windows.Forms.MethodInvoker(Sub() queueView.Items(0).SubItems(4).Text = "Downloading.... "))
                    Else
                        If (queueView.Items(0).SubItems(4).Text = "Downloading.... ") Then
                            Me.Invoke(New System.Windows.Forms.MethodInvoker(Sub() queueView.Items(0).SubItems(4).Text = "Downloading..... "))
                        Else
                            Me.Invoke(New System.Windows.Forms.MethodInvoker(Sub() queueView.Items(0).SubItems(4).Text = "Downloading... "))
                        End If
                    End If
                End Try
                ' Added after the percentage is computed, so the shown percentage trails the
                ' written bytes by one chunk.
                totalBytesRead += amountRead
                'Checks if the continueDownload variable is set to false, this indicates that a download has been cancelledd
                If Not continueDownload Then
                    retryCount = 0
                    Dim downloadingItem As ListViewItem
                    Dim startQueue As Boolean = True
                    Dim itemsToRemove As New ArrayList
                    Dim episodeQueueItemsToRemove As New ArrayList
                    Dim i As Integer
                    Dim episodeQueueItem As ListViewItem

                    'Checks if the currently selected item is the one in the queue
                    For i = 0 To queueView.Items.Count - 1
                        downloadingItem = queueView.Items.Item(i)
                        If (downloadingItem.Selected) Then
                            If (downloadingItem.SubItems(2).Text = episodeURL) Then
                                startQueue = False
                            End If
                            itemsToRemove.Add(downloadingItem)
                            episodeQueueItem = episodeQueue.Item(i)
                            episodeQueueItemsToRemove.Add(episodeQueueItem)
                        End If
                    Next

                    'Removes the selected items from the episodeQueue
                    For i = 0 To episodeQueueItemsToRemove.Count - 1
                        Me.Invoke(New System.Windows.Forms.MethodInvoker(Sub() episodeQueue.Remove(episodeQueueItemsToRemove(i))))
                    Next

                    'Removes the selected items from the queue
                    For i = 0 To itemsToRemove.Count - 1
                        Me.Invoke(New System.Windows.Forms.MethodInvoker(Sub() queueView.Items.Remove(itemsToRemove(i))))
                    Next

                    ' The current item is already gone from both lists at this point, so
                    ' downloadQueue's catch sees a different head and resets retryCount.
                    If Not startQueue Then
                        cacheFileStream.Close()
                        retryCount = 0
                        Try
                            dlWebRequest.abort()
                        Catch abexc As Exception
                            Log.WriteInfo("DownloadPodcast : " & abexc.ToString())
                        End Try
                        System.IO.File.Delete(cacheDirectory & "\" & md5EncryptedfileName)
                        transferTimer.Stop()
                        Me.Invoke(New System.Windows.Forms.MethodInvoker(Sub() lblTransferQueue.Text = " Transfer Queue"))
                        continueDownload = True
                        Throw New Exception()
                    Else
                        ' Only other queued items were cancelled. The transfer continues and the
                        ' flag is re-armed.
                        continueDownload = True
                    End If

                End If
            Loop While Not amountRead = 0
            Me.Invoke(New System.Windows.Forms.MethodInvoker(Sub() retrieveEpisodeItem.SubItems(4).Text = "Downloaded"))
            Me.Invoke(New System.Windows.Forms.MethodInvoker(Sub() lblTransferQueue.Text = " Transfer Queue"))

        Catch ex4 As Exception
            Log.WriteInfo("Download podcast : " & ex4.ToString())
            ' Every failure inside the transfer is rethrown as a plain exception after logging.
            ' downloadQueue only needs to know that an exception occurred.
            Throw New Exception()
        Finally
            ' Runs on success, failure and cancellation alike: it stops the rate timer, resets the
            ' label and closes the cache file.
            transferTimer.Enabled = False
            Me.Invoke(New System.Windows.Forms.MethodInvoker(Sub() lblTransferQueue.Text = " Transfer Queue"))
            cacheFileStream.Close()
        End Try

        'closes the fileStream Instream hence allowing it to be deleted.
        Try
            cacheFileStream.Close()
        Catch exf As Exception
            MsgBox(exf.Message, MsgBoxStyle.Critical, Me.Text)
            Log.WriteInfo("downloadPodCast : " & exf.ToString())
        End Try
    End Sub

    'Timer event handler for handling transfer rate display
    Public Sub TimerFired(ByVal sender As Object, ByVal e As ElapsedEventArgs)

        ' Format returns text rounded to 0.1 KB, which is converted back to Double when it is
        ' added.
        lastTransferRate += Format((totalBytesRead - lastBytesRead) / 1024, "0.0")
        secondsPassed += 1
        Me.Invoke(New System.Windows.Forms.MethodInvoker(Sub() lblTransferQueue.Text = " Transfer Queue : " & Format(lastTransferRate / secondsPassed, "0.0") & " KB/s"))
        Dim i As ListViewItem = queueView.Items(0)

        ' Updated last, so the next tick measures exactly one interval.
        lastBytesRead = totalBytesRead
    End Sub

    ''' <summary>
    ''' Returns True when any Downloadedepisodes.xml row has this ChannelURL. It clears
    ''' downloadedEpisodeView as a side effect, so callers refresh that list afterwards, and it
    ''' creates the file if it is missing.
    ''' </summary>
    Private Function ifPodCastsBelongToChannel(ByVal ChannelURL As String) As Boolean
        'Initializes the DownloadedEpisodesDataTable and Set
        Dim downloadedEpisodesDataTable As New DataTable
        Dim downloadedEpisodesDataSet As New DataSet("downloadedEpisodesList")
        downloadedEpisodeView.Items.Clear()

        'Parses the XML
        Try
            downloadedEpisodesDataSet.ReadXml(cacheDirectory & "\Downloadedepisodes.xml")
        Catch ex As Exception
            Log.WriteInfo("ifPodCastsBelongToChannel : " & ex.ToString())
            MsgBox("Podcast Manager could not parse the downloaded episodes list, it may have been corrupted or missing. Creating new downloaded episode list", MsgBoxStyle.Exclamation, Me.Text)
        End Try

        'If the Channels.xml does not contain a channels table, write it
        Try
            If Not (downloadedEpisodesDataSet.Tables.Contains("downloadedEpisodes")) Then
                downloadedEpisodesDataSet.Tables.Add("downloadedEpisodes")
                downloadedEpisodesDataTable = downloadedEpisodesDataSet.Tables("downloadedEpisodes")
                downloadedEpisodesDataTable.Columns.Add("Title")
                downloadedEpisodesDataTable.Columns.Add("FileSize")
                downloadedEpisodesDataTable.Columns.Add("Link")
                downloadedEpisodesDataTable.Columns.Add("ChannelURL")
                downloadedEpisodesDataSet.WriteXml(cacheDirectory & "\Downloadedepisodes.xml")
            End If

        Catch ex As Exception
            Log.WriteInfo("ifPodCastsBelongToChannel : " & ex.ToString())
            MsgBox("Podcast Manager could not write downloaded episode list to file." & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Critical, Me.Text)
        End Try

        Try
            'Reads the data from the table 
            If (downloadedEpisodesDataSet.Tables.Contains("downloadedEpisodes")) Then
                downloadedEpisodesDataTable = downloadedEpisodesDataSet.Tables("downloadedEpisodes")
                For Each episodeRow As DataRow In downloadedEpisodesDataTable.Rows
                    If (episodeRow("ChannelURL") = ChannelURL) Then
                        Return True
                    End If
                Next
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, Me.Text)
            Log.WriteInfo("ifPodCastsBelongToChannel : " & ex.ToString())
        End Try
        Return False

    End Function

    ''' <summary>
    ''' Deletes the cached file of every downloaded episode of the channel and removes their rows
    ''' from the in-memory table. The table is not written back here. The file stays consistent
    ''' because refreshDownloadedEpisodeList, called later by removeChannelMenu_Click, drops records
    ''' whose cache file is gone.
    ''' </summary>
    Private Function deletePodCastsBelongingToChannel(ByVal ChannelURL As String) As Boolean
        Dim downloadedEpisodesDataTable As New DataTable
        Dim downloadedEpisodesDataSet As New DataSet("downloadedEpisodesList")
        downloadedEpisodeView.Items.Clear()

        Try
            downloadedEpisodesDataSet.ReadXml(cacheDirectory & "\Downloadedepisodes.xml")
        Catch ex As Exception
            Log.WriteInfo("deletePodCastsBelongingToChannel : " & ex.ToString())
            MsgBox("Podcast Manager could not parse the downloaded episodes list, it may have been corrupted or missing. Creating new downloaded episode list", MsgBoxStyle.Exclamation, Me.Text)
        End Try

        'If the Channels.xml does not contain a channels table, write it
        Try
            If Not (downloadedEpisodesDataSet.Tables.Contains("downloadedEpisodes")) Then
                downloadedEpisodesDataSet.Tables.Add("downloadedEpisodes")
                downloadedEpisodesDataTable = downloadedEpisodesDataSet.Tables("downloadedEpisodes")
                downloadedEpisodesDataTable.Columns.Add("Title")
                downloadedEpisodesDataTable.Columns.Add("FileSize")
                downloadedEpisodesDataTable.Columns.Add("Link")
                downloadedEpisodesDataTable.Columns.Add("ChannelURL")
                downloadedEpisodesDataSet.WriteXml(cacheDirectory & "\Downloadedepisodes.xml")
            End If
        Catch ex As Exception
            MsgBox("Podcast Manager could not write downloaded episode list to file. " & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Critical, Me.Text)
            Log.WriteInfo("deletePodCastsBelongingToChannel : " & ex.ToString())
        End Try

        Try
            ' Matching rows are collected first, because removing rows while For Each walks the
            ' same Rows collection would throw.
            Dim deletedEpisodeList As New ArrayList
            'Reads the data from the table 
            If (downloadedEpisodesDataSet.Tables.Contains("downloadedEpisodes")) Then
                downloadedEpisodesDataTable = downloadedEpisodesDataSet.Tables("downloadedEpisodes")
                For Each episodeRow As DataRow In downloadedEpisodesDataTable.Rows
                    If (episodeRow("ChannelURL") = ChannelURL) Then
                        deletedEpisodeList.Add(episodeRow)
                    End If
                Next
            End If

            For i As Integer = 0 To deletedEpisodeList.Count - 1
                Dim episodeRow As DataRow = deletedEpisodeList.Item(i)
                Dim md5EncryptedfileName As String = Encryption.MD5Encrypt(episodeRow("Link")) & ".mp3"
                ' Deletes the file from the disks
                System.IO.File.Delete(cacheDirectory & "\" & md5EncryptedfileName)
                'removes it from the datatable
                downloadedEpisodesDataTable.Rows.Remove(episodeRow)
            Next

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, Me.Text)
            Log.WriteInfo("deletePodCastsBelongingToChannel : " & ex.ToString())
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Interrupts the running episode refresh and waits for it to finish. Join blocks the calling
    ''' thread until that happens.
    ''' </summary>
    Private Sub timeOutTimerFired(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        Try
            If (Not (refreshEpisodeThread Is Nothing)) Then
                refreshEpisodeThread.Interrupt()
                refreshEpisodeThread.Join()
            End If
        Catch exinter As Exception
            Log.WriteInfo("timeOutTimerFired : " & exinter.ToString())
        End Try
    End Sub

    ' **************************************************************
    ' ***** available Episodes List Event Listeners/Methods *******
    ' **************************************************************

    Private Sub refreshEpisodeView()
        ' refreshEpisodeView is called from the refresh threads, from the queue thread and from
        ' the UI thread. Invoke runs refreshEpisodeViewOnUiThread on the UI thread and, when already there,
        ' runs it directly. Errors are dropped, including the one Invoke throws once the form's
        ' handle is gone.
        Try
            Invoke(New System.Windows.Forms.MethodInvoker(AddressOf refreshEpisodeViewOnUiThread))
        Catch ex4 As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Runs on the UI thread. It shows a placeholder, fetches the selected channel's feed, and adds
    ''' one row per item whose first enclosure URL ends in mp3. A row is green and marked Downloaded
    ''' when its URL is in Downloadedepisodes.xml, pink otherwise, and it shows the status of any
    ''' matching queue entry. With no channel selected it returns after the placeholder.
    ''' </summary>
    Private Sub refreshEpisodeViewOnUiThread()
        Dim TempItem As ListViewItem = Nothing
        Dim refreshEpisodeDoc As New XmlDocument()
        refreshEpisodeDoc.XmlResolver = Nothing
        Dim refreshEpisodeNodes As XmlNodeList
        Dim podcastURL As String = Nothing
        Dim foundPodcasts As Boolean = True
        Dim refreshEpisodeReq As HttpWebRequest = Nothing
        Dim refreshEpisodeProxy As New WebProxy()

        Try

            Try

                'Displays the download items info phase
                If (episodeView.Items.Count > 0) Then
                    episodeView.Items.Clear()
                End If

                'Clears episodeView and enters the 'Attempting to download episode info....'
                Dim updateEpisodeItem As New ListViewItem("Downloading episode info.......")
                episodeView.Items.Add(updateEpisodeItem)
                ' Pumps messages so the placeholder is painted before the blocking feed request.
                System.Windows.Forms.Application.DoEvents()

            Catch ex1 As Exception
                Log.WriteInfo("RefreshEpisodeView : " & ex1.ToString())
            End Try

            'Loads the channel's xml file
            Try
                'connects to a webrequest via a proxy.
                refreshEpisodeReq = CType(HttpWebRequest.Create(channelView.SelectedItems(0).SubItems(1).Text), HttpWebRequest)
                refreshEpisodeReq.Timeout = 10000
                refreshEpisodeReq.AllowAutoRedirect = True
                refreshEpisodeReq.UserAgent = CvPodcastInfo.HttpUserAgentString

                'Sets the request's proxy
                Try
                    refreshEpisodeReq.Proxy = GetCurrentProxy()
                Catch eproxy As Exception
                    Log.WriteInfo("addFeed_click : " + eproxy.ToString())
                    MsgBox("Podcast Manager could not create a web proxy. Error : -5760 " & vbNewLine & vbNewLine & eproxy.Message, MsgBoxStyle.Exclamation, Me.Text)
                    Return
                End Try

                Using feedResponse As WebResponse = refreshEpisodeReq.GetResponse() : refreshEpisodeDoc.Load(feedResponse.GetResponseStream()) : End Using
            Catch ext As ThreadInterruptedException
                episodeView.Items.Clear()
                refreshEpisodeReq.Abort()
                refreshEpisodeReq = Nothing
                refreshEpisodeDoc = Nothing
                Dim updateEpisodeItem As New ListViewItem("The Channel timed out while retrieving available episodes")
                episodeView.Items.Add(updateEpisodeItem)
                Log.WriteInfo("refreshEpisodeView : " & channelView.SelectedItems(0).SubItems(1).Text & " timed out")
                Return
            Catch exaor As ArgumentOutOfRangeException
                Return
            Catch ex2 As Exception
                episodeView.Items.Clear()
                refreshEpisodeDoc = Nothing
                episodeView.Items.Add(New ListViewItem("Unable to download episode info : " & ex2.Message))
                Log.WriteInfo("refreshEpisodeView" & ex2.ToString())
                Return
            End Try

            Try
                If (episodeView.Items.Count > 0) Then
                    episodeView.Items.Clear()
                End If
                'Gets the child between the '<item> </item>' nodes 
                refreshEpisodeNodes = refreshEpisodeDoc.SelectNodes("//channel/item")

                ' Each item is reduced to one row. If several title children exist, the last one
                ' is used.
                For Each refreshEpisodeNode As XmlNode In refreshEpisodeNodes

                    'Iterates through the properties/nodes of the item nodes
                    For n As Integer = 0 To refreshEpisodeNode.ChildNodes.Count - 1

                        'if the node is a title then adds it to the listview item
                        If refreshEpisodeNode.ChildNodes(n).Name = "title" Then
                            TempItem = New ListViewItem(refreshEpisodeNode.ChildNodes.Item(n).InnerText)
                        End If

                    Next

                    ' The loop stops at the first enclosure. A child that is not an enclosure sets
                    ' foundPodcasts to False, but the enclosure resets it to True before the
                    ' extension test. An item without an enclosure therefore ends False and is
                    ' skipped.
                    For n As Integer = 0 To refreshEpisodeNode.ChildNodes.Count - 1

                        'Checks if the node has an enclosure ( this contains the media ) 
                        If refreshEpisodeNode.ChildNodes(n).Name = "enclosure" Then
                            'Checks if the enclosure has a length attribute
                            Try
                                Dim podcastSize As Integer
                                ' The length attribute is converted implicitly to Integer. A
                                ' missing, non-numeric or over-large value throws, the size column
                                ' shows N/A, and Tag stays Nothing, so downloadPodCast falls back
                                ' to the response's Content-Length.
                                podcastSize = refreshEpisodeNode.ChildNodes.Item(n).Attributes.GetNamedItem("length").Value
                                Dim podcastMBSize = podcastSize / 1048576D

                                ' Sizes above one MB are shown in MB, otherwise in KB. For
                                ' example, 5,242,880 bytes gives 5.0 MB and 700,000 bytes gives
                                ' 683.6 KB.
                                If (podcastMBSize > 1) Then
                                    'Adds a the size of the podcast into the TempItem
                                    TempItem.SubItems.Add(Format(podcastMBSize, "0.0") + " MB")
                                Else
                                    TempItem.SubItems.Add(Format(podcastSize / 1024, "0.0") + " KB")
                                End If

                                'Stores the PodCaseSize as a tag in the tempitem listviewitem
                                TempItem.Tag = podcastSize
                            Catch exindex As Exception
                                TempItem.SubItems.Add("N/A")
                            End Try

                            'Checks if the episode URL is present
                            Try
                                ' Sub-item 2 is the enclosure URL. Queueing, duplicate checks and
                                ' cache naming all use it.
                                TempItem.SubItems.Add(refreshEpisodeNode.ChildNodes.Item(n).Attributes.GetNamedItem("url").Value)
                                podcastURL = refreshEpisodeNode.ChildNodes.Item(n).Attributes.GetNamedItem("url").Value
                            Catch exurl As Exception
                                Log.WriteInfo("refreshEpisodeView : " & exurl.ToString())
                            End Try

                            'Checks if the file is an MP3 ( as podcast can contain videos ) 
                            foundPodcasts = True
                            ' Takes the last path segment and cuts it at the first question mark
                            ' before testing the extension. For example, a URL ending in
                            ' /show/ep12.MP3?src=rss yields ep12.MP3, whose last dot-part
                            ' lowercases to mp3, so the item is kept; one ending in .m4a is
                            ' skipped.
                            Dim splitUrls As Integer = Split(podcastURL, "/").Length
                            Dim lastUrl As String = Split(Split(podcastURL, "/").GetValue(splitUrls - 1), "?").GetValue(0)
                            'The length of the array ( deliminated by the '.' symbol ) 
                            Dim MP3Array As Integer = Split(lastUrl, ".").Length
                            'The compared string
                            If Not CStr(Split(lastUrl, ".").GetValue(MP3Array - 1)).ToLower.Equals("mp3") Then
                                foundPodcasts = False
                                Exit For
                            End If
                            Exit For
                        Else
                            foundPodcasts = False
                        End If
                    Next

                    If foundPodcasts Then
                        'Sets the channel in the third column
                        TempItem.SubItems.Add(channelView.SelectedItems(0).SubItems(1).Text)
                        'Sets the status
                        TempItem.SubItems.Add("Stopped")
                        TempItem.BackColor = Color.FromArgb(255, 220, 220)

                        Dim downloadedEpisodesDataTable As New DataTable
                        Dim downloadedEpisodesDataSet As New DataSet("downloadedEpisodesList")
                        downloadedEpisodeView.Items.Clear()
                        Try
                            downloadedEpisodesDataSet.ReadXml(cacheDirectory & "\Downloadedepisodes.xml")
                        Catch exml As Exception
                            MsgBox("Podcast Manager could not parse the downloaded episodes list, it may have been corrupted or missing. Creating new downloaded episode list", MsgBoxStyle.Exclamation, Me.Text)
                        End Try

                        Try
                            If Not (downloadedEpisodesDataSet.Tables.Contains("downloadedEpisodes")) Then
                                downloadedEpisodesDataSet.Tables.Add("downloadedEpisodes")
                                downloadedEpisodesDataTable = downloadedEpisodesDataSet.Tables("downloadedEpisodes")
                                downloadedEpisodesDataTable.Columns.Add("Title")
                                downloadedEpisodesDataTable.Columns.Add("FileSize")
                                downloadedEpisodesDataTable.Columns.Add("Link")
                                downloadedEpisodesDataTable.Columns.Add("ChannelURL")
                                downloadedEpisodesDataSet.WriteXml(cacheDirectory & "\Downloadedepisodes.xml")
                            End If
                        Catch eml As Exception
                            MsgBox("Podcast Manager could not write downloaded episode list to file." & vbNewLine & vbNewLine & eml.Message, MsgBoxStyle.Critical, Me.Text)
                            Log.WriteInfo("refreshEpisodeView : " & eml.ToString())
                        End Try

                        If (downloadedEpisodesDataSet.Tables.Contains("downloadedEpisodes")) Then
                            downloadedEpisodesDataTable = downloadedEpisodesDataSet.Tables("downloadedEpisodes")
                            For Each episodeRow As DataRow In downloadedEpisodesDataTable.Rows
                                ' Downloadedepisodes.xml is reread for every kept item and matched
                                ' on the enclosure URL.
                                If (episodeRow("Link") = podcastURL) Then
                                    TempItem.SubItems(4).Text = "Downloaded"
                                    TempItem.BackColor = Color.FromArgb(219, 255, 224)
                                End If
                            Next
                        End If

                        ' A queued or downloading episode shows its live queue status instead of
                        ' Stopped or Downloaded.
                        For i As Integer = 0 To episodeQueue.Count - 1
                            Dim ithTempItem As ListViewItem = episodeQueue.Item(i)
                            If ithTempItem.SubItems(2).Text = podcastURL Then
                                TempItem.SubItems(4).Text = ithTempItem.SubItems(4).Text
                            End If
                        Next

                        episodeView.Items.Add(TempItem)
                        episodeView.Invalidate(TempItem.Bounds)
                    End If
                Next

                ' Also rewrites Downloadedepisodes.xml when it removes records whose file is gone.
                refreshDownloadedEpisodeList()

                ' Placeholder for a feed with no MP3 items. Its single column keeps download_Click
                ' from queueing it.
                If (episodeView.Items.Count = 0) Then
                    episodeView.Items.Add(New ListViewItem("No episodes found"))
                End If

            Catch ex2 As Exception
                episodeView.Items.Clear()
                refreshEpisodeDoc = Nothing

                episodeView.Items.Add(New ListViewItem("Unable to download episode info"))
                Log.WriteInfo(ex2.ToString())
            End Try
        Catch ex3 As Exception
            Log.WriteInfo("refreshEpiodeView : " & ex3.ToString())

        End Try
    End Sub

    ''' <summary>
    ''' Queues every selected episode row. Rows with fewer than four sub-items, such as
    ''' placeholders, are ignored, and URLs already in episodeQueue are refused. Any cached copy is
    ''' deleted first, so the download starts fresh and the episode drops out of the downloaded
    ''' list. The clone goes into queueView and the original into episodeQueue.
    ''' </summary>
    Private Sub download_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim currentListItem As ListViewItem
        Try

            For Each currentListItem In episodeView.Items
                ' Removes the entry from the table

                If (currentListItem.Selected) Then
                    If currentListItem.SubItems.Count >= 4 Then

                        ' Checks if it is currently in the queue, if so it will do nothing
                        If existsInQueue(currentListItem.SubItems(2).Text) Then
                            MsgBox("Podcast already downloading/queued", MsgBoxStyle.Information, Me.Text)
                        Else
                            currentListItem.SubItems(4).Text = "Queued"
                            ' A ListViewItem can belong to only one ListView, so queueView gets a
                            ' clone. The original stays in episodeView and in episodeQueue, so
                            ' status text set on the queue entry also shows in episodeView.
                            Dim tempEpisodeView As ListViewItem = currentListItem.Clone()

                            tempEpisodeView.BackColor = System.Drawing.Color.White
                            'Removes it from the downloaded episode list
                            Dim md5Filename As String = Encryption.MD5Encrypt(tempEpisodeView.SubItems(2).Text) & ".mp3"
                            ' Deleting the file is what removes its Downloadedepisodes.xml record,
                            ' because refreshDownloadedEpisodeList drops rows whose file is
                            ' missing.
                            System.IO.File.Delete(cacheDirectory & "/" & md5Filename)
                            refreshDownloadedEpisodeList()

                            'Adds the episode to the queue, then adds it to the episodeQueue so it can be processed
                            queueView.Items.Add(tempEpisodeView)
                            ' queueView and episodeQueue gain their entries in the same order,
                            ' which keeps row i and entry i in step for the cancel logic.
                            episodeQueue.Add(currentListItem)

                        End If
                    End If
                End If
            Next

        Catch ex2 As Exception
            MsgBox(ex2.Message, MsgBoxStyle.Critical, Me.Text)
            Log.WriteInfo("download_Click : " & ex2.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' True when any queued entry's enclosure URL, sub-item 2, equals URL exactly.
    ''' </summary>
    Private Function existsInQueue(ByVal URL As String) As Boolean

        Try
            'Iterates through the episodeList to see if the episode is currently 'in queue' or downloading.
            For i As Integer = 0 To episodeQueue.Count - 1
                If (CType(episodeQueue(i), ListViewItem).SubItems(2).Text = URL) Then
                    Return True
                End If
            Next

            ' Otherwise returns false
            Return False

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, Me.Text)
            Log.WriteInfo("existsInQueue : " & ex.ToString())
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' True when a Channels.xml row's Link equals channelURL exactly. When the file is missing or
    ''' unreadable, the answer is False, so the feed can still be added.
    ''' </summary>
    Private Function checkIfChannelExists(ByVal channelURL As String) As Boolean
        Dim ChannelDataSet As New DataSet("Channels")
        Dim ChannelDataTable As New DataTable

        'Parses the channels XML list
        Try
            Log.WriteInfo("Reading from Channels.xml")
            ChannelDataSet.ReadXml(cacheDirectory & "\Channels.xml")
        Catch ex As Exception
            Log.WriteInfo("channels xml empty" & ex.ToString())
            Return False
        End Try

        'Checks if the URL is already in the list
        Try
            If (ChannelDataSet.Tables.Contains("Channels")) Then
                ChannelDataTable = ChannelDataSet.Tables("Channels")
                For Each channels As DataRow In ChannelDataTable.Rows
                    If (channels("Link") = channelURL) Then
                        Return True
                    End If
                Next
                Return False
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, Me.Text)
            Log.WriteInfo("checkIfChannelExists : " & ex.ToString())
        End Try
    End Function
    '*****************************************************************
    ' ***** ElvaRia DB access Functions (not used for anything else) ***
    '*****************************************************************

    Private Function ifCategoryExists(ByVal CategoryID As Integer) As Boolean
        Dim OleDB_cx As OleDbConnection = Nothing
        Dim OleDB_CMD As OleDbCommand
        Dim OleDB_DR As OleDbDataReader = Nothing
        Try
            OleDB_cx = New OleDbConnection("Provider=" + _
                                        "Microsoft.Jet.OLEDB.4.0" + _
                                        ";Data Source=" + _
                                        databaseFilePath + _
                                        ";Persist Security Info=False")

            OleDB_cx.Open()
        Catch ex As Exception
            Log.WriteInfo("ifCategoryExists : " & ex.ToString())
            MsgBox("Podcast Manager could not connect to the ElvaRia Library Server database. Please restart the Podcast Manager and try again. Error: -5703" & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Critical, Me.Text)
        End Try

        'Sets up the command and sets up the dataset
        Try
            OleDB_CMD = New OleDbCommand("SELECT * FROM CV_Categories WHERE ID = @ID", OleDB_cx)
            OleDB_CMD.Parameters.Add(New OleDbParameter("@ID", OleDbType.Integer))
            OleDB_CMD.Parameters("@ID").Value = CategoryID

            'Executes the SQL command, and returns a reader
            OleDB_DR = OleDB_CMD.ExecuteReader()

            'Checks if the reader is empty
            If (OleDB_DR.HasRows()) Then
                While OleDB_DR.Read()
                    OleDB_DR.Close()
                    OleDB_cx.Close()
                    Return True
                End While
            End If

            OleDB_DR.Close()
            OleDB_cx.Close()
            Return False

        Catch liex As Exception
            Log.WriteInfo("ifCategoryExists: " & liex.ToString())
            MsgBox("Podcast Download encountered an error while reading from the database. Error Code : -5712" & vbNewLine & vbNewLine & liex.Message, MsgBoxStyle.Critical, Me.Text)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The text is turned into ASCII bytes, so characters outside ASCII become question marks, and
    ''' then passed to EncryptString.
    ''' </summary>
    Public Shared Function SimpleEncrypt(ByVal str As String) As Byte()
        Dim enc As New Encryption
        Dim byteArray As Byte()
        byteArray = System.Text.Encoding.ASCII.GetBytes(str)
        Return enc.EncryptString(byteArray)
    End Function

    ''' <summary>
    ''' Decodes the decrypted bytes as ASCII and drops every NUL character. For example, the text
    ''' abc followed by two NULs comes back as abc.
    ''' </summary>
    Public Shared Function SimpleDecrypt(ByVal str As Byte()) As String
        Dim enc As New Encryption
        Dim dcrString As String = ""
        Dim byteArray As Byte()
        byteArray = enc.DecryptString(str)
        Console.WriteLine((System.Text.Encoding.ASCII.GetString(byteArray)))

        For Each c As Char In (System.Text.Encoding.ASCII.GetString(byteArray)).ToCharArray
            Dim ascVal As Integer = Asc(c)
            If (ascVal <> 0) Then
                dcrString = dcrString + CStr(c)
            End If
        Next
        Return dcrString
    End Function

    ''' <summary>
    ''' Gets the duration of an audio file
    ''' </summary>
    ''' <param name="strAudioFilePath">Path to audio file</param>
    ''' <returns>Duration of the audio file, or zero timespan if duration information could not be obtained</returns>
    ''' <remarks></remarks>
    Private Function GetAudioFileDuration(ByVal strAudioFilePath As String) As TimeSpan
        Dim durationInSeconds As Double = 0.0
        Dim durationInTimespanFormat As TimeSpan = TimeSpan.Zero

        Try
            ' Use this method, because it does not flip flop between different media player implementations (like Wmp[Player] does).
            durationInSeconds = Utilities.DirectShowUtils.Instance().GetAudioFileDuration(ApplicationSource.MediaManager, strAudioFilePath)

            ' This means we couldn't obtain the duration for the audio file.
            If (durationInSeconds <= 0.0) Then
                durationInSeconds = 0.0
            ElseIf durationInSeconds < 1.0 Then
                ' In case the duration is less than a second, set it to one second
                ' (when the duration is set to less than a second, it is set as zero in the CV media library as well (BUG - 10472)
                durationInSeconds = 1.0
            End If

            ' Drop everything after the seconds (which is anything after the decimal point)
            durationInSeconds = Math.Floor(durationInSeconds)

            ' Timespan unit is 100's of nanoseconds (therefore, multiply by the number of 100's of nanoseconds in one second
            durationInSeconds *= 10000000.0

            ' Create the timespan object for the duration (pass the number of hundreds nanoseconds in duration) so it accurately sets the duration.
            durationInTimespanFormat = New TimeSpan(CLng(durationInSeconds))

        Catch ex As Exception
            durationInTimespanFormat = TimeSpan.Zero
        End Try

        Return durationInTimespanFormat

    End Function

#Region "dbmanipulationmethods"

    '************************************************************
    ' ********** TreeView Right Mouse Menu and Related Events************
    '************************************************************

    Private Sub episodeView_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles episodeView.MouseDown
        ' Creates a contextMenu and options
        ' When the download
        Try
            ' A new menu and MenuItem are built on every right click, replacing the previous menu.
            ' Each handler is attached to a fresh item, so handlers do not pile up.
            If ((e.Button = MouseButtons.Right)) Then
                Dim rightMouseMenu As New ContextMenu()
                Dim downloadMenuItem As New MenuItem
                downloadMenuItem.Text = "Download Podcast"
                rightMouseMenu.MenuItems.Add(downloadMenuItem)
                AddHandler downloadMenuItem.Click, AddressOf download_Click
                episodeView.ContextMenu = rightMouseMenu
            End If
        Catch ex As Exception
            Log.WriteInfo("episodeView_MouseDown : " & ex.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' With Activation set to Standard, activating rows, for example by double-click, queues every
    ''' selected row.
    ''' </summary>
    Private Sub episodeView_ItemActivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles episodeView.ItemActivate
        download_Click(sender, e)
    End Sub

    ''' <summary>
    ''' For each selected channel: ask for confirmation when it has downloaded episodes (Cancel
    ''' aborts the whole command), delete those episodes' cached files, mark its queued items for
    ''' cancellation, and collect its Channels.xml rows. The rows are removed and the file is
    ''' written once at the end, then every view is rebuilt.
    ''' </summary>
    Private Sub removeChannelMenu_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Refreshes the channel View
        System.Windows.Forms.Application.DoEvents()
        Dim channelDataSet As New DataSet("Channels")
        Dim channelDataTable As New DataTable
        Dim removeChannelList As New ArrayList
        Log.WriteInfo("Removing channel from Channels.xml")
        For Each item As ListViewItem In channelView.Items
            'Checks if the item is selected

            If (item.Selected) Then
                'Checks if any podcasts belong to the channels - if they do - warns the user

                If (ifPodCastsBelongToChannel(item.SubItems(1).Text)) Then
                    ' MsgBox returns 2 when Cancel is pressed.
                    If MsgBox("Warning: Podcast episodes belonging to this channel will be deleted. Continue?", vbOKCancel, Me.Text) = 2 Then
                        Return
                    End If
                    deletePodCastsBelongingToChannel(item.SubItems(1).Text)
                End If

                ' removes the url from the queued list
                removequeuedPodcasts(item.SubItems(1).Text)

                'Parses the channels XML list
                Try
                    Log.WriteInfo("Reading from Channels.xml")
                    channelDataSet.ReadXml(cacheDirectory & "\Channels.xml")
                Catch ex As Exception
                    MsgBox("Podcast Manager could not parse the channel list, it may have been corrupted. Creating new channel list.", MsgBoxStyle.Exclamation, Me.Text)
                    Log.WriteInfo("removeChannelMenu_click : " & ex.ToString())
                End Try

                'Iterates through the rows to find one with the same URL
                Try
                    If (channelDataSet.Tables.Contains("Channels")) Then
                        channelDataTable = channelDataSet.Tables("Channels")

                        For Each channels As DataRow In channelDataTable.Rows
                            If (channels("Link") = item.SubItems(1).Text) Then
                                removeChannelList.Add(channels)
                            End If
                        Next

                    End If
                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.Critical, Me.Text)
                    Log.WriteInfo("removeChannelMenu : " & ex.ToString())
                End Try
            End If
        Next

        'Removes all the channels with the selected URL
        Try
            For i As Integer = 0 To removeChannelList.Count - 1
                channelDataTable.Rows.Remove(CType(removeChannelList(i), DataRow))
            Next

            'writes the xml to the file
            channelDataSet.WriteXml(cacheDirectory & "\Channels.xml")
        Catch ex As Exception
            Log.WriteInfo("episodeView_MouseDown : " & ex.ToString())
            MsgBox("Podcast Manager could not write channel list to file." & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Critical, Me.Text)
        End Try
        'Refreshes the treeview and channellist
        Try
            Log.WriteInfo("Refreshing ChannelList")
            refreshChannelList()
            Log.WriteInfo("Refreshing ChannelTree")
            refreshChannelTree()
            Log.WriteInfo("Refreshing DownloadQueue")
            Log.WriteInfo("Refreshing DownloadedEpisodeList")
            refreshDownloadedEpisodeList()
            Log.WriteInfo("Refreshing EpisodeView")
            ' refreshChannelList has just cleared the selection, so this refresh stops after
            ' showing its placeholder. The Clear below then removes that placeholder.
            refreshEpisodeView()
            episodeView.Items.Clear()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, Me.Text)
            Log.WriteInfo("removeChannelMenu_Click : " & ex.ToString())
        End Try


    End Sub

    ''' <summary>
    ''' Selects every queue row whose channel URL, sub-item 3, matches, then clears
    ''' continueDownload. The download loop removes all selected rows, not only the ones selected
    ''' here, and stops the current transfer if it is among them.
    ''' </summary>
    Private Sub removequeuedPodcasts(ByVal ChannelURL As String)
        Try
            For Each item As ListViewItem In queueView.Items
                If (item.SubItems(3).Text = ChannelURL) Then
                    item.Selected = True

                End If
            Next
            continueDownload = False
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, Me.Text)
            Log.WriteInfo("removedqueuedPodcasts : " & ex.ToString())
        End Try

    End Sub
    ''' <summary>
    ''' A right click installs a Remove Channel context menu. A left click selects the row under the
    ''' pointer, stops any running refresh thread by Interrupt and Join, then starts a new refresh
    ''' thread and also runs refreshEpisodeView synchronously through Invoke.
    ''' </summary>
    Private Sub channelView_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles channelView.MouseDown


        Try
            ' The program checks if it's the right mouse button
            If (e.Button = MouseButtons.Right) Then
                Dim rightMouseMenu As New ContextMenu()
                Dim removeChannelMenu As New MenuItem
                removeChannelMenu.Text = "Remove Channel"
                rightMouseMenu.MenuItems.Add(removeChannelMenu)
                AddHandler removeChannelMenu.Click, AddressOf removeChannelMenu_Click
                channelView.ContextMenu = rightMouseMenu
            Else
                ' This highlights the channelView when clicked on
                If channelView.GetItemAt(e.X, e.Y) IsNot Nothing Then
                    channelView.GetItemAt(e.X, e.Y).Selected = True
                End If
                If (e.Button = MouseButtons.Left) Then
                    Dim ithChannel As New XmlDocument()

                    For Each item As ListViewItem In channelView.Items

                        If item.Selected Then
                            Try

                                If Not (refreshEpisodeThread Is Nothing) Then
                                    refreshEpisodeThread.Interrupt()
                                    refreshEpisodeThread.Join()
                                End If

                                selectedChannelURL = item.SubItems(1).Text
                                ' The thread's body only calls Invoke, so the feed is still
                                ' fetched and parsed on the UI thread.
                                refreshEpisodeThread = New System.Threading.Thread(AddressOf refreshEpisodeView)
                                refreshEpisodeThread.Priority = ThreadPriority.Lowest
                                refreshEpisodeThread.Start()
                                Dim refreshEpisodeMarshaller As New refreshEpisodeMarshall(AddressOf refreshEpisodeView)
                                Me.Invoke(refreshEpisodeMarshaller)

                            Catch ex2 As Exception
                                MsgBox(ex2.Message, MsgBoxStyle.Critical, Me.Text)
                            End Try
                        End If
                    Next
                End If

            End If

        Catch ex As Exception
            Log.WriteInfo("channelView_MouseDown :" & ex.ToString())
        End Try

    End Sub

#End Region

    '****************************************************
    'Functions for handling the download queue ( object of listviewitems )
    '****************************************************

    Private Sub refreshDownloadedEpisodeList()
        Dim downloadedEpisodesDataTable As New DataTable
        Dim downloadedEpisodesDataSet As New DataSet("downloadedEpisodesList")
        'Creates a list of the table rows to be removed as well as the files which will be deleted.
        Dim removalList As New ArrayList

        downloadedEpisodeView.Items.Clear()

        'Parses the data into the downloadedEpisodesTable
        Try
            downloadedEpisodesDataSet.ReadXml(cacheDirectory & "\Downloadedepisodes.xml")
        Catch ex As Exception
            MsgBox("Podcast Manager could not parse the downloaded episodes list, it may have been corrupted or missing. Creating new downloaded episode list.", MsgBoxStyle.Exclamation, Me.Text)
        End Try

        'Refreshes the list of downloaded episodes
        Try
            If Not (downloadedEpisodesDataSet.Tables.Contains("downloadedEpisodes")) Then
                downloadedEpisodesDataSet.Tables.Add("downloadedEpisodes")
                downloadedEpisodesDataTable = downloadedEpisodesDataSet.Tables("downloadedEpisodes")
                downloadedEpisodesDataTable.Columns.Add("Title")
                downloadedEpisodesDataTable.Columns.Add("FileSize")
                downloadedEpisodesDataTable.Columns.Add("Link")
                downloadedEpisodesDataTable.Columns.Add("ChannelURL")
                downloadedEpisodesDataSet.WriteXml(cacheDirectory & "\Downloadedepisodes.xml")
            End If
        Catch ex2 As Exception
            MsgBox("Podcast Manager could not write downloaded episode list to file." & vbNewLine & vbNewLine & ex2.Message, MsgBoxStyle.Critical, Me.Text)
            Log.WriteInfo("refreshDownloadedEpisodeList : " & ex2.ToString())
        End Try

        Try
            If (downloadedEpisodesDataSet.Tables.Contains("downloadedEpisodes")) Then
                downloadedEpisodesDataTable = downloadedEpisodesDataSet.Tables("downloadedEpisodes")
                For Each episodeRow As DataRow In downloadedEpisodesDataTable.Rows
                    Dim MD5Filename1 As String = Encryption.MD5Encrypt(episodeRow("Link")) & ".mp3"

                    'If the file exists, then it is listed in the episodeview
                    If System.IO.File.Exists(cacheDirectory & "\" & MD5Filename1) Then
                        Dim ithPodCast As New ListViewItem(CStr(episodeRow("Title")))
                        ithPodCast.SubItems.Add(episodeRow("FileSize"))
                        ithPodCast.SubItems.Add(episodeRow("Link"))
                        ithPodCast.SubItems.Add(episodeRow("ChannelURL"))
                        ithPodCast.SubItems.Add("Downloaded")
                        downloadedEpisodeView.Items.Add(ithPodCast)
                    Else
                        ' If there is an entry in downloadedepisodes.xml and the physical file doesn't exist it is marked for deletion
                        removalList.Add(episodeRow)
                    End If
                Next
            End If
        Catch ex2 As Exception
            MsgBox(ex2.Message, MsgBoxStyle.Critical, Me.Text)
            Log.WriteInfo("refreshDownloadedEpisodeList : " & ex2.ToString())
        End Try

        ' The file is written once per removed row. Three stale rows produce three writes, and the
        ' last write holds the final state.
        For i As Integer = 0 To removalList.Count - 1
            Try
                downloadedEpisodesDataTable.Rows.Remove(removalList.Item(i))
            Catch ex As Exception
                MsgBox("Podcast Manager encountered an error while removing podcasts from Downloadedepisodes.xml", MsgBoxStyle.Critical, Me.Text)
            End Try

            Try
                downloadedEpisodesDataSet.WriteXml(cacheDirectory & "\Downloadedepisodes.xml")
            Catch ex2 As Exception
                MsgBox("Podcast Manager encountered an error while writing to Downloadedepisodes.xml", MsgBoxStyle.Critical, Me.Text)
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Endless polling loop on the background thread, checking once a second. It tries the head of
    ''' episodeQueue. Without an exception, it removes the head from both lists and records it in
    ''' Downloadedepisodes.xml. On an exception the head stays and retryCount rises. After three
    ''' failures (retryCount 1, 2, 3), the fourth pass shows a message, removes the head without
    ''' recording it, and resets the count. An interrupt during Sleep ends the loop through the
    ''' outer catch.
    ''' </summary>
    Private Sub downloadQueue()
        Try
            While (True)

                If episodeQueue.Count > 0 Then

                    'Gets the list view item with the podcast info
                    Dim ithEpisodeObj As ListViewItem = episodeQueue(0)
                    ' Sets the start time ( for leftover time calculations)
                    Me.Invoke(New System.Windows.Forms.MethodInvoker(Sub() ithEpisodeObj.SubItems(4).Text = "Downloading...."))

                    'Downloads the podcast

                    Try
                        ' With retryCount already at 3, no download is attempted. The item is
                        ' dropped and its status is not updated.
                        If retryCount < 3 Then
                            downloadPodCast(ithEpisodeObj)
                        Else
                            MsgBox("Podcast Manager was unable to download the selected podcast after three attempts. The requested podcast may be invalid or the site may be down", MsgBoxStyle.Critical, Me.Text)
                        End If

                        'Removes the item from both the list and the queue, on the UI thread, where
                        'download_Click adds to both, so the two lists only ever change there
                        Me.Invoke(New System.Windows.Forms.MethodInvoker(Sub()
                            queueView.Items(0).Remove()
                            episodeQueue.RemoveAt(0)
                        End Sub))

                        'Adds to the downloadedEpisodePodcast list only if its less than three
                        If retryCount < 3 Then
                            ' The episode is recorded only when retryCount is 0, 1 or 2. An item
                            ' given up after three failures never reaches Downloadedepisodes.xml.
                            Dim md5Filename As String = Encryption.MD5Encrypt(ithEpisodeObj.SubItems(2).Text) & ".mp3"
                            ' Guards against a second record when an episode is downloaded again
                            ' after its cache file was deleted.
                            If Not hasBeenDownloaded(ithEpisodeObj.SubItems(2).Text) Then
                                addtoDownloadedXMLList(ithEpisodeObj)
                            End If
                        End If

                        ' Reset after each item leaves the queue, so the next head starts with a
                        ' fresh count.
                        retryCount = 0

                    Catch exdw As Exception
                        ' An item that downloadPodCast already took off the queue (a failed response
                        ' or a cancel) leaves the next item to start its own count.
                        If episodeQueue.Count > 0 AndAlso episodeQueue(0) Is ithEpisodeObj Then
                            retryCount += 1
                        Else
                            retryCount = 0
                        End If
                        Log.WriteInfo("Download Queue : " & exdw.ToString())
                    End Try

                    ' Reads the updated file and marshals the refresh calls onto the UI thread
                    Me.Invoke(New System.Windows.Forms.MethodInvoker(AddressOf refreshDownloadedEpisodeList))
                    Me.Invoke(New System.Windows.Forms.MethodInvoker(AddressOf refreshEpisodeView))
                    Dim refreshTreewithDocumentX As New refreshChannelTreeMarshall(AddressOf refreshChannelTree)
                    Me.Invoke(refreshTreewithDocumentX)

                End If
                ' Sleeping a second between passes keeps the idle loop cheap. Interrupt from
                ' FormClose wakes it here.
                System.Threading.Thread.Sleep(1000)
            End While

        Catch ex8 As Exception
            Log.WriteInfo("Download Queue : " & ex8.ToString())
        End Try

    End Sub

    'Checks against the downloadedepisodes XML file if the podcasts has already been downloaded
    Private Function hasBeenDownloaded(ByVal link As String) As Boolean

        Dim downloadedEpisodesDataTable As New DataTable
        Dim downloadedEpisodesDataSet As New DataSet("downloadedEpisodesList")

        Try
            downloadedEpisodesDataSet.ReadXml(cacheDirectory & "\Downloadedepisodes.xml")
        Catch ex As Exception
            MsgBox("Podcast Manager could not parse the downloaded episodes list, it may have been corrupted or missing. Creating new downloaded episode list", MsgBoxStyle.Exclamation, Me.Text)
        End Try

        Try
            If Not (downloadedEpisodesDataSet.Tables.Contains("downloadedEpisodes")) Then
                downloadedEpisodesDataSet.Tables.Add("downloadedEpisodes")
                downloadedEpisodesDataTable = downloadedEpisodesDataSet.Tables("downloadedEpisodes")
                downloadedEpisodesDataTable.Columns.Add("Title")
                downloadedEpisodesDataTable.Columns.Add("FileSize")
                downloadedEpisodesDataTable.Columns.Add("Link")
                downloadedEpisodesDataTable.Columns.Add("ChannelURL")
                downloadedEpisodesDataSet.WriteXml(cacheDirectory & "\Downloadedepisodes.xml")
            End If
        Catch eml As Exception
            MsgBox("Podcast Manager could not write downloaded episode list to file." & vbNewLine & vbNewLine & eml.Message, MsgBoxStyle.Critical, Me.Text)
            Log.WriteInfo("hasBeenDownloaded : " & eml.ToString())
        End Try

        Try
            'Checks if the downloadedepisodes table contains the same link
            If (downloadedEpisodesDataSet.Tables.Contains("downloadedEpisodes")) Then
                downloadedEpisodesDataTable = downloadedEpisodesDataSet.Tables("downloadedEpisodes")
                For Each episodeRow As DataRow In downloadedEpisodesDataTable.Rows
                    If (episodeRow("Link") = link) Then
                        Return True
                    End If
                Next
            End If
            Return False

        Catch ex2 As Exception
            MsgBox(ex2.Message, MsgBoxStyle.Critical, Me.Text)
            Log.WriteInfo("hasBeenDownloaded : " & ex2.ToString())
        End Try
    End Function

    'Adds the podcst to the downloadedEpisodes.xml list
    Private Sub addtoDownloadedXMLList(ByVal downloadedEpisodeItem As ListViewItem)
        'Creates the various datasets and tables to be used to access to xml
        Dim downloadedEpisodesDataTable As New DataTable
        Dim downloadedEpisodesDataSet As New DataSet("downloadedEpisodesList")
        Dim downloadedEpisodesDataRow As DataRow = Nothing
        Dim filesize As Double = Nothing
        Dim md5Filename As String = Nothing

        Try
            downloadedEpisodesDataSet.ReadXml(cacheDirectory & "\Downloadedepisodes.xml")
        Catch ex As Exception
            MsgBox("Podcast Manager could not parse the downloaded episodes list, it may have been corrupted or missing. Creating new downloaded episode list", MsgBoxStyle.Exclamation, Me.Text)
        End Try

        Try
            If Not (downloadedEpisodesDataSet.Tables.Contains("downloadedEpisodes")) Then
                downloadedEpisodesDataSet.Tables.Add("downloadedEpisodes")
                downloadedEpisodesDataTable = downloadedEpisodesDataSet.Tables("downloadedEpisodes")
                downloadedEpisodesDataTable.Columns.Add("Title")
                downloadedEpisodesDataTable.Columns.Add("FileSize")
                downloadedEpisodesDataTable.Columns.Add("Link")
                downloadedEpisodesDataTable.Columns.Add("ChannelURL")
                downloadedEpisodesDataSet.WriteXml(cacheDirectory & "\Downloadedepisodes.xml")
            End If
        Catch ex2xml As Exception
            MsgBox("Podcast Manager could not write downloaded episode list to file." & vbNewLine & vbNewLine & ex2xml.Message, MsgBoxStyle.Critical, Me.Text)
            Log.WriteInfo("addToDownloadedXMLList : " & ex2xml.ToString())
        End Try

        Try

            ' Clear followed by a second ReadXml loads the file's current rows into the table,
            ' including when the table was just created and written above.
            downloadedEpisodesDataSet.Clear()
            downloadedEpisodesDataSet.ReadXml(cacheDirectory & "\Downloadedepisodes.xml")
        Catch ex As Exception
            MsgBox("Podcast Manager could not parse the downloaded episodes list, it may have been corrupted or missing. Creating new downloaded episode list", MsgBoxStyle.Exclamation, Me.Text)
        End Try

        'Adds the data to the downloadedEpisodes.xml
        Try
            downloadedEpisodesDataTable = downloadedEpisodesDataSet.Tables("downloadedEpisodes")
            downloadedEpisodesDataRow = downloadedEpisodesDataTable.NewRow()
            downloadedEpisodesDataRow("Title") = downloadedEpisodeItem.SubItems(0).Text

            md5Filename = Encryption.MD5Encrypt(downloadedEpisodeItem.SubItems(2).Text) & ".mp3"
            Log.WriteInfo("Adding episode " & downloadedEpisodeItem.SubItems(2).Text & ":" & downloadedEpisodeItem.SubItems(2).Text & " to downloaded episode list")
            ' The file length is read in bytes and divided by 1,048,576, so this value is in MB
            ' and decides the unit below.
            filesize = FileLen(cacheDirectory & "\" & md5Filename) / 1048576D

        Catch ex2 As Exception
            MsgBox(ex2.Message, MsgBoxStyle.Critical, Me.Text)
            Log.WriteInfo("addtoDownloadedXMLList : " & ex2.ToString())
        End Try

        ' Changes the file size to MB if the file exceeds 1 MB
        If filesize > 1 Then
            downloadedEpisodesDataRow("FileSize") = Format(filesize, "0.0") + " MB"
        Else
            Try
                downloadedEpisodesDataRow("FileSize") = Format((FileLen(cacheDirectory & "\" & md5Filename)) / 1024, "0.0") + " KB"
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical, Me.Text)
                Log.WriteInfo("addtoDownloadedXMLList : " & ex.ToString())
            End Try
        End If

        Try
            downloadedEpisodesDataRow("Link") = downloadedEpisodeItem.SubItems(2).Text
            downloadedEpisodesDataRow("ChannelURL") = downloadedEpisodeItem.SubItems(3).Text
            downloadedEpisodesDataTable.Rows.Add(downloadedEpisodesDataRow)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, Me.Text)
            Log.WriteInfo("addtoDownloadedXMLList : " & ex.ToString())
        End Try

        Try
            downloadedEpisodesDataSet.WriteXml(cacheDirectory & "\Downloadedepisodes.xml")
        Catch ex2 As Exception
            MsgBox("Podcast Manager could not write downloaded episode list to file." & vbNewLine & vbNewLine & ex2.Message, MsgBoxStyle.Critical, Me.Text)
            Log.WriteInfo("addToDownloadedXMLList : " & ex2.ToString())
        End Try

    End Sub


    'Refreshes the Download queue list, by clearing the list view, and adding all the episodes in the 'episode' queue list
    Private Sub refreshDownloadQueue()
        Try
            queueView.Clear()

            For i As Integer = 0 To episodeQueue.Count - 1

                Dim ithTempItem As ListViewItem = episodeQueue.Item(i)
                'Adds a cloned ListviewItem - If the cloned item is not used the program throws an out of memory program.
                queueView.Items.Add(ithTempItem.Clone())
            Next

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, Me.Text)
            Log.WriteInfo("refreshDownloadQueue " & ex.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' A right click installs the Cancel download menu. The command acts on whatever queue rows are
    ''' selected when the download loop next checks the flag.
    ''' </summary>
    Private Sub queueView_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles queueView.MouseDown
        Try
            ' The program checks if it's the right mouse button
            If (e.Button = MouseButtons.Right) Then
                Dim rightMouseMenu As New ContextMenu()
                ' Sets the context menu to be "Cancel Downlaod"

                Dim cancelDownloadMenu As New MenuItem
                cancelDownloadMenu.Text = "Cancel download"
                rightMouseMenu.MenuItems.Add(cancelDownloadMenu)
                AddHandler cancelDownloadMenu.Click, AddressOf cancelDownload_click
                queueView.ContextMenu = rightMouseMenu
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, Me.Text)
            Log.WriteInfo("queueView_MouseDown " & ex.ToString())
        End Try

    End Sub
    ''' <summary>
    ''' Only raises the cancel flag. A running download removes all selected queue rows at its next
    ''' chunk and stops itself if it is one of them.
    ''' </summary>
    Private Sub cancelDownload_click(ByVal sender As Object, ByVal e As EventArgs)
        continueDownload = False
    End Sub
    ''' <summary>
    ''' Pressing Enter in the URL box adds the feed as the button would.
    ''' </summary>
    Private Sub feedURL_TextChanged(ByVal sender As Object, ByVal e As KeyEventArgs) Handles txtFeedUrl.KeyDown
        Try
            If (e.KeyCode = Keys.Enter) Then
                addFeed_Click(sender, e)
            End If
        Catch ex As Exception
            Log.WriteInfo("FeedURL_TextChanged" & ex.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' Stretches the section captions to the active form's width. Nothing changes while no form of
    ''' the application is active.
    ''' </summary>
    Private Sub PodCastForm_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyClass.Resize
        Try
            If Not (lblChannelList Is Nothing Or Form.ActiveForm Is Nothing) Then
                lblChannelList.Width = Form.ActiveForm.Width
                lblAvailableEpisodes.Width = Form.ActiveForm.Width
                lblTransferQueue.Width = Form.ActiveForm.Width
                lblDownloadedEpisodes.Width = Form.ActiveForm.Width
            End If
        Catch ex As Exception
            Log.WriteInfo("PodCastForm_Resize " & ex.ToString())
        End Try
    End Sub
    ''' <summary>
    ''' Arrow keys move the channel selection, so the refresh thread is restarted the same way a
    ''' left click restarts it.
    ''' </summary>
    Private Sub channelView_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles channelView.KeyUp
        Try

            If e.KeyCode = Keys.Up Or e.KeyCode = Keys.Down Then
                Dim ithChannel As New XmlDocument()
                For Each item As ListViewItem In channelView.Items
                    If item.Selected Then
                        If Not (refreshEpisodeThread Is Nothing) Then
                            refreshEpisodeThread.Interrupt()
                            refreshEpisodeThread.Join()
                        End If
                        refreshEpisodeThread = New System.Threading.Thread(AddressOf refreshEpisodeView)
                        selectedChannelURL = item.SubItems(1).Text
                        refreshEpisodeThread.Priority = ThreadPriority.Lowest
                        refreshEpisodeThread.Start()
                    End If
                Next
            End If


        Catch ex As Exception
            Log.WriteInfo("KeyUP - refresh episode thread " & ex.ToString())
            MsgBox(ex.Message, MsgBoxStyle.Critical, Me.Text)
        End Try
    End Sub


    ''' <summary>
    ''' A right click installs the Delete Podcast menu, rebuilt on each click like the other context
    ''' menus.
    ''' </summary>
    Private Sub downloadedEpisodeView_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles downloadedEpisodeView.MouseDown
        ' Creates a contextMenu and options
        ' When the download
        Try
            If ((e.Button = MouseButtons.Right)) Then
                Dim rightMouseMenu As New ContextMenu()
                Dim deletePodcastMenu As New MenuItem
                deletePodcastMenu.Text = "Delete Podcast"
                rightMouseMenu.MenuItems.Add(deletePodcastMenu)
                AddHandler deletePodcastMenu.Click, AddressOf deletePodcast_Click
                downloadedEpisodeView.ContextMenu = rightMouseMenu
            End If
        Catch ex As Exception
            Log.WriteInfo("episodeView_MouseDown : " & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' For each selected downloaded episode, confirms with the user (6 is the Yes result) and
    ''' deletes the cached file. The Downloadedepisodes.xml record is not touched here;
    ''' refreshDownloadedEpisodeList drops it because its file is gone. The channel tree and episode
    ''' view are then rebuilt.
    ''' </summary>
    Private Sub deletePodcast_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim currentListView As ListViewItem
            For Each currentListView In downloadedEpisodeView.Items
                ' Removes the entry from the table

                If (currentListView.Selected) Then
                    Dim tempdownloadedList As ListViewItem = currentListView.Clone()
                    Dim MD5Filename1 As String = Encryption.MD5Encrypt(tempdownloadedList.SubItems(2).Text) & ".mp3"
                    If MsgBox("Do you wish to delete the podcast: " + tempdownloadedList.SubItems(0).Text & " - " & MD5Filename1, MsgBoxStyle.YesNo, Me.Text) = 6 Then
                        'Checks if the file video File Exists, and deletes it.
                        Try
                            System.IO.File.Delete(cacheDirectory & "/" & MD5Filename1)
                        Catch ex As Exception
                            MsgBox("Podcast Manager could not delete the podcast, Please try deleting the file: " & MD5Filename1 & " manually", MsgBoxStyle.Critical, Me.Text)
                            Log.WriteInfo("deletePodcast_click : " & ex.ToString())
                            refreshDownloadedEpisodeList()
                        End Try
                    End If
                End If
            Next
            ' The downloaded list is refreshed before the channel tree, so the stale records are
            ' already gone when the tree reads the XML.
            refreshDownloadedEpisodeList()
            refreshChannelTree()
            refreshEpisodeView()

        Catch ex2 As Exception
            MsgBox(ex2.Message, MsgBoxStyle.Critical, Me.Text)
            Log.WriteInfo("deletePodcast_Click : " & ex2.ToString())
        End Try


    End Sub
End Class
