' Windows form for managing podcast subscriptions. The left tree lists channels kept in an XML
' channel list file, each downloaded live from its RSS feed; the right tree shows folders and
' assigned channels held in a database through PodcastInfoManager. Adding a URL checks it and
' rejects duplicates, fetches the feed to store one row in the file, then queues
' RefreshChannelTree on the thread pool. That refresh serializes on a lock and passes each
' finished channel node to the form thread with Invoke. Selected channels or episodes reach the
' database through the assign button or by dragging onto a folder with a non-zero ID, after which
' the right tree is rebuilt and the new channels expanded. Right-click handlers build a context
' menu for the clicked node's type, and renaming a new folder in AfterLabelEdit is the step that
' stores it.
Imports System.Text
Imports System.Data.OleDb
Imports System.IO
Imports System.Security.Cryptography
Imports System.Xml
Imports System.Net
Imports System.Threading
Imports TreeViewMS
Imports ElvaRia.CvControls
Imports ElvaRiaPackageUtil
Imports ZalroNex

''' <summary>
''' Works on two sources at once: the XML channel list file, read and written through DataSets, and
''' the database behind podcastMgr. Only the left tree is filled off the form thread.
''' </summary>
Public Class PodcastChannelManager
    Inherits System.Windows.Forms.Form

#Region "Non-UI Member Variables"
    ''' <summary>
    ''' Stays True until the Load handler has queued the first refresh and filled the right tree, so
    ''' Resize leaves the layout alone while the form is still being built.
    ''' </summary>
    Private loadingForm As Boolean = True
    ''' <summary>
    ''' One tooltip shared by both trees. The MouseMove handlers reset its text only when the
    ''' hovered node changes.
    ''' </summary>
    Private descriptionToolTip As New ToolTip

    ''' <summary>
    ''' Last node under the mouse in either tree. Both MouseMove handlers compare against it, so
    ''' moving between the trees also counts as a change.
    ''' </summary>
    Private HoveredNode As TreeNode
    ''' <summary>
    ''' The menu fields are replaced with new items on each right-click. AfterLabelEdit reads them
    ''' to disable the items while a folder has no name.
    ''' </summary>
    Private addCategoryMenu As MenuItem
    Private removeCategoryMenu As MenuItem
    Private removeEpisodeMenu As MenuItem
    Private removeChannelMenu As MenuItem
    Private refreshChannelMenu As MenuItem
    ''' <summary>
    ''' Guards RefreshChannelTree, so only one refresh clears and rebuilds the left tree at a time.
    ''' </summary>
    Private refreshChannelTreeLock As New Object

#End Region

#Region "Member Variables"
    ''' <summary>
    ''' Database access for the right tree: categories, assigned channels and episodes, and
    ''' permissions.
    ''' </summary>
    Private podcastMgr As PodcastInfoManager

#End Region

#Region "Constructors"
    ''' <summary>
    ''' Uses the working directory for the channel list and a PodcastInfoManager built with its
    ''' default settings.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        ' Shared static state, set before the manager exists and before Load starts any refresh
        ' that reads the channel list.
        CvPodcastInfo.PcmDirPath = Environment.CurrentDirectory
        podcastMgr = New PodcastInfoManager()
    End Sub

    ''' <summary>
    ''' Same as the default constructor but with an explicit database file and channel list
    ''' directory.
    ''' </summary>
    Public Sub New(ByVal databaseFilePath As String, ByVal pcmXmlDirPath As String)
        InitializeComponent()
        CvPodcastInfo.PcmDirPath = pcmXmlDirPath
        podcastMgr = New PodcastInfoManager(databaseFilePath)
    End Sub

#End Region

#Region "Methods and Form Event Handlers"
    ''' <summary>
    ''' Runs the checks in order: empty, badly formed, already listed. Only a URL that passes all
    ''' three is saved and triggers a refresh.
    ''' </summary>
    Private Sub AddFeedButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles addFeedButton.Click
        Try
            ' Check the feed URL
            Dim url As String = txtFeedUrl.Text.Trim()
            ' The text was trimmed first, so a box holding only spaces counts as empty here.
            If String.IsNullOrEmpty(url) Then
                MessageBox.Show(Me, "Cannot add podcast feed. The URL is empty.", Me.Text, _
                    MessageBoxButtons.OK, MessageBoxIcon.Error)
            ElseIf Not Uri.IsWellFormedUriString(url, UriKind.RelativeOrAbsolute) Then
                MessageBox.Show(Me, "Cannot add podcast feed. The URL format is invalid.", Me.Text, _
                    MessageBoxButtons.OK, MessageBoxIcon.Error)
            ElseIf Not DoesChannelExist(url) Then
                ' AddChannelToXML downloads the feed and appends the row itself. If the download
                ' fails it shows a message and returns without saving.
                AddChannelToXML(url)
                txtFeedUrl.Text = String.Empty
                ' The rebuild is queued rather than run inline, so the form stays responsive while
                ' every feed is downloaded again.
                ThreadPool.QueueUserWorkItem(Sub() RefreshChannelTree())
            Else
                MessageBox.Show(Me, String.Format("{0} already exists in the channel list.", url), _
                    Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        Catch ex As Exception
            ' Failures here are only logged; the user sees nothing.
            Log.WriteInfo("Add feed" + vbNewLine + vbNewLine + ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Starts the left-tree rebuild in the background, fills the right tree synchronously from the
    ''' database, then enables Resize layout.
    ''' </summary>
    Private Sub PodcastChannelManager_Load(ByVal sender As Object, _
            ByVal e As System.EventArgs) Handles Me.Load
        ' Runs on a pool thread. RefreshChannelTree reaches the controls only through Me.Invoke.
        ThreadPool.QueueUserWorkItem(Sub() RefreshChannelTree())
        CvUiUtil.RefreshCategoryTree(elvariaCategoriesView, podcastMgr)
        ' Cleared only after both trees have been started, so a Resize during construction does
        ' nothing.
        loadingForm = False

        ' Write manifest
        Dim mfWriter As New ManifestFileWriter
        ManifestFileWriter.WriteManifest()
    End Sub

    ''' <summary>
    ''' Rebuilds the left tree from the channel list file: clears it, reads every row of the
    ''' "Channels" table, downloads each feed in turn and adds one channel node with its episodes.
    ''' From Load, Refresh and Add Channel it runs on a thread-pool thread. Each finished channel is
    ''' handed to the form thread by Me.Invoke, so channels appear one at a time; the clearing, the
    ''' header text and the Refresh link are changed there by Me.Invoke as well.
    ''' </summary>
    Private Sub RefreshChannelTree()
        ' One XmlDocument serves every channel; each Load replaces the previous feed's content.
        Dim doc As New XmlDocument()
        Dim proxy As New WebProxy()
        Dim req As HttpWebRequest
        Dim cn As XmlNodeList
        Dim itemNode As XmlNode = Nothing
        Dim description As String = Nothing
        Dim validChannelFlag As Boolean = True
        Dim pubDate As String = Nothing
        Dim URLtest As String = Nothing
        Dim title As String = Nothing
        Dim channelCount As Integer = 0
        Dim dataset As New DataSet()
        Dim dt As New DataTable
        ' One refresh at a time: one started from Add Channel or Refresh while another still runs
        ' waits here, so it cannot clear the tree in the middle of the other and list channels twice.
        Monitor.Enter(refreshChannelTreeLock)
        ' Perform thread-safe access to the treeview control
        Try
            ' Clears through Invoke because this method runs off the form thread. Invoke blocks
            ' until the form thread has run the clear.
            Me.Invoke(New MethodInvoker(AddressOf channelTreeView.Nodes.Clear))
        Catch e As Exception
            Log.WriteInfo("Podcast Manager could not parse the channel list, it may have been corrupted. Creating new channel list." + vbNewLine + vbNewLine + e.Message)
        End Try

        Try
            ' A file that cannot be read is overwritten with the empty DataSet, so the next
            ' refresh starts from an empty list.
            dataset.ReadXml(CvPodcastInfo.PcmFilePath)
        Catch e As Exception
            dataset.WriteXml(CvPodcastInfo.PcmFilePath)
            Log.WriteInfo("Podcast Manager could not parse the channel list, it may have been corrupted. Creating new channel list" + vbNewLine + vbNewLine + e.Message)

        End Try
        channelCount = 0

        ' For Each channel in XML do the following:
        Try

            ' With no "Channels" table (for example a new or reset file), nothing is listed and
            ' only the header and Refresh link are restored.
            If dataset.Tables.Contains("Channels") Then
                dt = dataset.Tables("Channels")

                For Each dr As DataRow In dt.Rows
                    channelCount = channelCount + 1

                    ' Shows progress in the header, for example " Podcast Channel List - Loading
                    ' Channel : 3/10" while the third of ten rows downloads.
                    Me.Invoke(New MethodInvoker(Sub() podcastLibraryLabel.Text = " Podcast Channel List" & " - Loading Channel : " & channelCount & "/" & dt.Rows.Count))

                    ' The channel node is built from the stored row. Its episodes come from the
                    ' live feed below, not from the file.
                    Dim channelnode As PodcastChannelNode = PodcastChannelNode.CreateNodeFromDataRow(dr)
                    Try
                        'Puts in URL into req
                        req = CType(WebRequest.Create(dr("URL")), HttpWebRequest)
                        ' Uses the same proxy choice as AddChannelToXML, with a 10-second timeout
                        ' and redirects followed.
                        req.Proxy = GetCurrentProxy()
                        req.Timeout = 10000
                        req.AllowAutoRedirect = True
                        req.UserAgent = CvPodcastInfo.HttpUserAgentString
                        'Puts the document as a reply from req
                        Using feedResponse As WebResponse = req.GetResponse() : doc.Load(feedResponse.GetResponseStream()) : End Using
                        'puts into the collection (cn) all the nodes with the given name "item" -> in this case the channelss
                        cn = doc.SelectNodes("//channel/item")
                        ' Each RSS item becomes one episode node if its first enclosure passes the
                        ' file-type test below.
                        For Each itemNode In cn
                            Dim TitleCn As XmlNodeList = itemNode.SelectNodes("title")
                            For Each mnode As XmlNode In TitleCn
                                title = mnode.InnerText
                            Next
                            Dim descriptionCN As XmlNodeList = itemNode.SelectNodes("description")
                            For Each mnode As XmlNode In descriptionCN
                                description = mnode.InnerText
                            Next
                            Dim pubDateCN As XmlNodeList = itemNode.SelectNodes("pubDate")
                            For Each mnode As XmlNode In pubDateCN
                                pubDate = mnode.InnerText
                            Next
                            'finds if enclosure (mp3,wmv) is child
                            For i As Integer = 0 To itemNode.ChildNodes.Count - 1
                                'url is set inside enclosure attribute
                                If itemNode.ChildNodes(i).Name = "enclosure" Then
                                    ' Only the first enclosure of an item counts; the Exit For
                                    ' below stops at it.
                                    URLtest = itemNode.ChildNodes.Item(i).Attributes.GetNamedItem("url").Value
                                    validChannelFlag = True

                                    ' Takes the extension from the URL's last path segment with
                                    ' any query removed. For ".../ep/show.mp3?x=1" the segment is
                                    ' "show.mp3?x=1", then "show.mp3", then "mp3".
                                    Dim tempArr As String() = Split(URLtest, "/")
                                    Dim temp As String = Split(tempArr.GetValue(tempArr.Length - 1), "?").GetValue(0)
                                    'gets last part of URL (the part suffix .wmv .mp3)
                                    Dim tempArrSplit As String() = Split(temp, ".")
                                    Dim fileType As String = tempArrSplit.GetValue(tempArrSplit.Length - 1)

                                    ' Together with the next test, this accepts exactly mp3 or
                                    ' wmv, in any letter case; every other extension leaves the
                                    ' flag False.
                                    If fileType.ToLower.Equals("mp3") = False Then
                                        validChannelFlag = False
                                    End If

                                    If fileType.ToLower.Equals("wmv") = True Then
                                        validChannelFlag = True
                                    End If
                                    Exit For
                                Else
                                    ' A child that is not an enclosure clears the flag, but an
                                    ' enclosure found later in the same item sets it again.
                                    validChannelFlag = False
                                End If
                            Next

                            'Sets node in treeview to have a valid channel if podcast has mp3 attached
                            If validChannelFlag = True Then
                                ' Episode nodes use image 2 and keep a link back to their channel
                                ' node through ChannelInfo.
                                Dim episodeNode As New PodcastEpisodeNode
                                episodeNode.ChannelInfo = channelnode
                                episodeNode.Text = title
                                episodeNode.Title = title
                                episodeNode.URL = URLtest
                                episodeNode.Description = description
                                episodeNode.PublishedDate = pubDate
                                episodeNode.ImageIndex = 2
                                episodeNode.SelectedImageIndex = 2
                                channelnode.Nodes.Add(episodeNode)
                            End If
                        Next
                    Catch ex As Exception
                        ' Any failure downloading or parsing this feed adds a placeholder child.
                        ' Episodes added before the failure stay in place.
                        channelnode.Nodes.Add(New TreeNode("Podcast is unavailable"))
                    End Try
                    Try
                        ' Reading Nodes(0) throws when the channel has no children. The catch then
                        ' adds the "no valid episodes" placeholder, so every channel node has at
                        ' least one child.
                        Dim testnode = channelnode.Nodes(0)
                    Catch ex As Exception
                        channelnode.Nodes.Add(New TreeNode("No valid episodes found.The files in this podcast are not MP3 files"))
                    End Try
                    ' Channel nodes use image 3.
                    channelnode.ImageIndex = 3
                    channelnode.SelectedImageIndex = 3

                    ' Hands the completed node to the form thread, so channels appear one by one
                    ' as their feeds finish.
                    Me.Invoke(New addNodeDelegate(AddressOf AddNode), channelnode)


                Next
            End If
        Catch threadEx As ThreadInterruptedException
            ' ThreadInterruptedException and InvalidOperationException (which Invoke raises when
            ' the form has no window handle, for example while it closes) are only logged. Other
            ' errors also show a message box.
            Log.WriteInfo("RefreshChannelTree" + vbNewLine + vbNewLine + threadEx.Message)
        Catch invEx As InvalidOperationException
            Log.WriteInfo("RefreshChannelTree" + vbNewLine + vbNewLine + invEx.Message)
        Catch ex As Exception
            ' An unexpected error has occurred.
            MsgBox("Podcast Manager encountered a problem while accessing a dataset/datatable, Error Code : -5733. " + vbNewLine + vbNewLine + ex.Message, MsgBoxStyle.Critical, Me.Text)
            Log.WriteInfo("RefreshChannelTree" + vbNewLine + vbNewLine + ex.Message + ex.StackTrace)
        End Try

        ' Re-enables the Refresh link that refreshChannelButton_LinkClicked disables before
        ' queueing this method.
        Me.Invoke(New MethodInvoker(Sub() refreshChannelButton.Enabled = True))

        ' Puts back the plain header text that the progress updates replaced.
        Me.Invoke(New MethodInvoker(Sub() podcastLibraryLabel.Text = " Podcast Channel List"))
        ' Releases the lock taken at the start, letting a waiting refresh begin.
        Monitor.Exit(refreshChannelTreeLock)
    End Sub

    ''' <summary>
    ''' Delegate matching AddNode, so Me.Invoke can pass the node as its argument.
    ''' </summary>
    Private Delegate Sub addNodeDelegate(ByVal insertNode As TreeNode)
    ''' <summary>
    ''' Runs on the form thread when called through Invoke from RefreshChannelTree.
    ''' </summary>
    Private Sub AddNode(ByVal insertNode As TreeNode)
        channelTreeView.Nodes.Add(insertNode)
    End Sub

    ''' <summary>
    ''' Creates an empty channel list file if none exists. File.Create returns an open stream, so it
    ''' is closed at once to release the file.
    ''' </summary>
    Private Sub CreatePodcastDirectory()
        Try
            If Not File.Exists(CvPodcastInfo.PcmFilePath) Then
                File.Create(CvPodcastInfo.PcmFilePath).Close()
            End If
        Catch ex As Exception
            MsgBox("The path: " + CvPodcastInfo.PcmFilePath + Environment.NewLine + _
                "could not be created. Please create it manually and try again." + Environment.NewLine + _
                "For further assistance, contact ElvaRia Support.", MsgBoxStyle.Exclamation, Me.Text)
        End Try
    End Sub
    ''' <summary>
    ''' Appends one row to the channel list file for the feed at URL, filled from the feed's channel
    ''' elements. The caller has already rejected duplicate URLs.
    ''' </summary>
    Private Sub AddChannelToXML(ByVal URL As String)
        Dim channelDataTable As New DataTable 'currently not used
        Dim channelSet As New DataSet("Channels")
        Dim req As HttpWebRequest
        Dim doc As New XmlDocument
        Dim nodeList As XmlNodeList
        Dim Copyright As String = "Copyright 2006"
        Dim description As String = Nothing
        Dim pubDate As String = Nothing
        Dim name As String = Nothing
        Dim Publisher As String = "Not Available"

        Try
            ' A read failure here creates an empty file if none exists; it does not delete a file
            ' that is present.
            channelSet.ReadXml(CvPodcastInfo.PcmFilePath)
        Catch ex As Exception
            MsgBox("Podcast Manager could not parse the channel list, it may have been corrupted. Creating new channel list.", MsgBoxStyle.Exclamation, Me.Text)
            CreatePodcastDirectory()
        End Try

        ' Makes sure the "Channels" table has all six columns, so the row assignments below cannot
        ' hit a missing column.
        CreateChannelDataTable(channelSet)
        ' Drops the rows from the first read, then reads the file again into the completed schema.
        ' Errors are ignored, since a new empty file has nothing to read.
        channelSet.Clear()

        Try
            channelSet.ReadXml(CvPodcastInfo.PcmFilePath)
        Catch
        End Try

        Try

            'Gets the page info and adds it to req
            req = CType(WebRequest.Create(URL), HttpWebRequest)
            req.Timeout = 10000
            req.AllowAutoRedirect = True
            req.UserAgent = CvPodcastInfo.HttpUserAgentString
            ' GetCurrentProxy picks between the library proxy and an empty one, as in
            ' RefreshChannelTree.
            req.Proxy = GetCurrentProxy()
            'sets the XML as req's response
            Using feedResponse As WebResponse = req.GetResponse() : doc.Load(feedResponse.GetResponseStream()) : End Using

        Catch xmlEx As Xml.XmlException
            MsgBox("There was a problem with reading the podcast. " + _
                    "Please make sure that the entered podcast URL is correct " + _
                    "and the proxy settings are correct." + Chr(13) & Chr(10) & _
                    Chr(13) & Chr(10) + xmlEx.Message, MsgBoxStyle.Exclamation, Me.Text)
            ' On any download or XML failure nothing is written to the file; the message names the
            ' URL or the XML error.
            Return
        Catch ex As Exception
            MsgBox("ElvaRia Podcast Manager cannot connect to " & URL & ". " + _
                    "Please make sure that the entered podcast URL is correct " + _
                    "and the proxy settings are correct." + Chr(13) & Chr(10) & _
                    Chr(13) & Chr(10) + ex.Message, MsgBoxStyle.Exclamation, Me.Text)
            Return
        End Try


        'Searches for name in the <channel> part of the XML and sets it to name variable if found

        Dim itunesNamespace As XmlNamespaceManager = Nothing
        Try
            ' The manager maps the "itunes" prefix so the author query below can select the
            ' namespaced element.
            itunesNamespace = New XmlNamespaceManager(doc.NameTable)
            itunesNamespace.AddNamespace("itunes", "http://www.itunes.com/dtds/podcast-1.0.dtd")
        Catch ex As Exception
            Console.WriteLine(ex.Message + ex.StackTrace)
        End Try

        Try
            'sets the node values from XML
            nodeList = doc.SelectNodes("//channel/title")
            For Each node As XmlNode In nodeList
                name = node.InnerText
            Next
            nodeList = doc.SelectNodes("//channel/description")
            For Each node As XmlNode In nodeList
                description = node.InnerText
            Next
            ' The channel's link element is stored in pubDate and written to the HomePageURL
            ' column below.
            nodeList = doc.SelectNodes("//channel/link")
            For Each node As XmlNode In nodeList
                pubDate = node.InnerText
            Next

            nodeList = doc.SelectNodes("//channel/copyright")
            For Each node As XmlNode In nodeList
                Copyright = node.InnerText
            Next

            nodeList = doc.SelectNodes("//itunes:author", itunesNamespace)
            For Each node As XmlNode In nodeList
                Publisher = node.InnerText
            Next


        Catch ex2 As Exception
            ' A parse failure is reported, but the row is still saved below with whatever values
            ' were read.
            MsgBox("Podcast Manager encountered a problem while parsing the podcast feed - feed may not conform to the RSS 2.0 Specification" + vbNewLine + vbNewLine + ex2.Message, MsgBoxStyle.Critical, Me.Text)
            Log.WriteInfo("refreshCategoryTree" + vbNewLine + vbNewLine + ex2.Message)
        End Try
        Try
            'Adds rows and fields to DataTable
            Dim channelTable As DataTable = channelSet.Tables.Item("Channels")
            ' Builds the row against the six-column schema set up by CreateChannelDataTable, then
            ' writes the whole set back over the file.
            Dim channelRow As DataRow = channelTable.NewRow()
            channelRow.Item("Title") = name
            channelRow.Item("URL") = URL
            channelRow.Item("Description") = description
            channelRow.Item("HomePageURL") = pubDate
            channelRow.Item("CopyrightNotice") = Copyright
            channelRow.Item("Publisher") = Publisher
            channelTable.Rows.Add(channelRow)

            'writes XML back to file
            channelSet.WriteXml(CvPodcastInfo.PcmFilePath)
        Catch ex As Exception

            ' Shown when the table or the write fails; the file then keeps its earlier content.
            MsgBox("Podcast Manager could not write channel list to file" + vbNewLine + vbNewLine + ex.Message, MsgBoxStyle.Critical, Me.Text)

            Log.WriteInfo("refreshCategoryTree" + vbNewLine + vbNewLine + ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' The library proxy is used only while the library reports it enabled; otherwise an empty
    ''' proxy. Both feed downloads in this form get their proxy here.
    ''' </summary>
    Private Shared Function GetCurrentProxy() As IWebProxy
        Dim proxy As IWebProxy
        If ZalroNex.ZalroNexObject.IsElvaRiaLibraryProxyEnabled() Then
            proxy = ZalroNex.ZalroNexObject.GetElvaRiaLibraryProxy(False)
        Else
            proxy = ZalroNex.ZalroNexObject.GetEmptyProxy()
        End If
        Return proxy
    End Function

    ''' <summary>
    ''' Imports the checked channels and episodes from the left tree into the folder selected on the
    ''' right, then rebuilds the right tree and expands the channels just added.
    ''' </summary>
    Private Sub AssignButton_Click(ByVal sender As Object, _
        ByVal e As EventArgs) Handles AssignButton.Click

        Dim podcastList As List(Of IPodcastContent) = Nothing
        Dim category As ICategoryInfo = Nothing
        Dim idList As List(Of Integer) = Nothing

        Try
            ' Get the selected channels and episode list
            podcastList = GetPodcastContentList(channelTreeView)
            ' Get the target category 
            category = GetSelectedCategory(elvariaCategoriesView)
            ' No folder selected (or a selected node that is not a category): the user is warned
            ' and nothing reaches the database.
            If category Is Nothing Then
                MessageBox.Show(Me, "No destination category is selected.", _
                    CvPodcastInfo.Product, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

            ' Update the database
            idList = Me.podcastMgr.AddPodcastContent(podcastList, category)

            ' Update the GUI
            CvUiUtil.RefreshCategoryTree(elvariaCategoriesView, Me.podcastMgr)
            CvUiUtil.ExpandChannelNodes(elvariaCategoriesView.Nodes(0), idList)

        Catch ex As Exception
            MessageBox.Show(Me, "ElvaRia Publisher Podcast Manager encountered an error while " + _
                "importing podcast channels." + vbCrLf + vbCrLf + ex.ToString(), _
                 Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Adds an unnamed folder (ID 0, image 1) under the selected folder and opens its label for
    ''' editing. The folder is only stored once AfterLabelEdit receives a name.
    ''' </summary>
    Private Sub AddCategory(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim newNode As New CvCategoryNode(0, String.Empty)
            newNode.ImageIndex = 1
            newNode.SelectedImageIndex = 1

            elvariaCategoriesView.SelectedNode.Nodes.Add(newNode)
            ' LabelEdit is turned on just for this new node; AfterLabelEdit turns it off again
            ' after the folder is stored.
            elvariaCategoriesView.LabelEdit = True
            elvariaCategoriesView.SelectedNode = newNode
            If Not elvariaCategoriesView.SelectedNode.IsEditing Then
                elvariaCategoriesView.SelectedNode.BeginEdit()
            End If

        Catch ex As Exception
            MsgBox("Podcast Manager encountered an error" + vbNewLine + vbNewLine + ex.Message, MsgBoxStyle.Critical, "Podcast Manager")
            Log.WriteInfo("AddCategory" + vbNewLine + vbNewLine + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' A folder can be removed only if it has a stored ID and holds no records and no sub-folders.
    ''' Records are checked before sub-folders, so a folder with both reports "not empty".
    ''' </summary>
    Private Sub RemoveCategoryClick(ByVal sender As Object, ByVal e As EventArgs)
        Dim category As ICategoryInfo = GetSelectedCategory(elvariaCategoriesView)
        'Only can delete when record count == 0
        If category IsNot Nothing Then
            ' ID 0 marks a folder not yet stored by AfterLabelEdit. Nothing happens for it, with
            ' no message.
            If category.ID > 0 Then
                Dim recordCount As Integer = podcastMgr.GetChildRecordCount(category.ID)

                If recordCount = 0 Then
                    If podcastMgr.GetChildCategoryCount(category.ID) = 0 Then
                        ' Removes the folder from the database before the tree, so the node only
                        ' disappears once the delete has succeeded.
                        podcastMgr.RemoveCategory(category.ID)
                        elvariaCategoriesView.Nodes.Remove(elvariaCategoriesView.SelectedNode)
                    Else
                        MsgBox("Please delete all sub-folders from this subject folder and then try again.", MsgBoxStyle.Information, Me.Text)
                    End If
                Else
                    MsgBox("The selected folder cannot be removed because it is not empty.", MsgBoxStyle.Information, Me.Text)
                End If
            End If
        End If
    End Sub

    Private Sub RemoveEpisodeClick(ByVal sender As Object, ByVal e As EventArgs)
        Dim channelInfoNode As CvCategoryNode = CType(elvariaCategoriesView.SelectedNode, CvCategoryNode)
    End Sub

    ''' <summary>
    ''' Deletes an assigned channel, with all its episodes, from the database after the user
    ''' confirms with OK.
    ''' </summary>
    Private Sub RemoveAssignedChannel(ByVal sender As Object, ByVal e As EventArgs)
        Dim channelInfoNode As AssignedPodcastChannelNode = CType(elvariaCategoriesView.SelectedNode, AssignedPodcastChannelNode)
        Dim channelInfo As IChannelInfo = GetSelectedChannel(elvariaCategoriesView)
        If channelInfo IsNot Nothing Then
            Dim retVal As Microsoft.VisualBasic.MsgBoxResult = MsgBox("Deleting this channel will remove all episodes belonging to this channel. " + _
                                                                      "Are you sure you wish to continue ?", MsgBoxStyle.OkCancel, "Podcast Manager")
            If retVal = MsgBoxResult.Cancel Then
                Return
            End If

            Try
                'need to delete channel details from database
                podcastMgr.RemoveChannel(channelInfo.ID)
                elvariaCategoriesView.Nodes.Remove(elvariaCategoriesView.SelectedNode)
            Catch ex As Exception
                MsgBox("Podcast Manager encountered an error" + vbNewLine + vbNewLine + ex.Message, MsgBoxStyle.Critical, "Podcast Manager")
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Removes the selected left-tree channel from the channel list file, matching rows by URL
    ''' without regard to letter case, and then from the tree.
    ''' </summary>
    Private Sub RemoveChannelClick(ByVal sender As Object, ByVal e As EventArgs)
        Dim node As TreeNode = channelTreeView.SelectedNode
        Dim channelDataSet As New DataSet("Channels")

        ' Verify that the channel list XML file is readable
        Try
            ' If the file cannot be read, the DataSet stays empty, no rows match, and only the
            ' tree node is removed.
            channelDataSet.ReadXml(CvPodcastInfo.PcmFilePath)
        Catch ex As Exception
            MsgBox("Podcast Manager could not parse the channel list, it may have been corrupted. Creating new channel list.", _
                MsgBoxStyle.Exclamation, "Podcast Manager")
        End Try

        If TypeOf node Is PodcastChannelNode Then
            Dim channelNodeToRemove As PodcastChannelNode = CType(node, PodcastChannelNode)
            ' Verify that a channel list table exists
            If channelDataSet.Tables.Contains("Channels") Then
                ' Retrieve all matching rows from the channel list table
                Dim channelTable As DataTable = channelDataSet.Tables.Item("Channels")
                Dim rowQuery = From channelRow As DataRow In channelTable.Rows _
                    Where String.Compare(channelRow.Item("URL"), channelNodeToRemove.URL, True) = 0 _
                    Select channelRow
                ' Every matching row is deleted, so duplicate entries for the same URL are all
                ' removed.
                Dim rows As List(Of DataRow) = rowQuery.ToList()
                If rows.Count > 0 Then
                    ' Attempt to delete from the channel list table
                    For Each row As DataRow In rows
                        ' Deleted rows are left out when the set is written back over the file.
                        row.Delete()
                    Next
                    Try
                        ' Save the channel list
                        channelDataSet.WriteXml(CvPodcastInfo.PcmFilePath)
                    Catch ex As Exception
                        MsgBox("Podcast Manager could not parse the channel list, it may have been corrupted. Creating new channel list.", MsgBoxStyle.Exclamation, "Podcast Manager")
                    End Try
                End If
            End If

            ' The node leaves the tree whether or not a matching row was found.
            channelTreeView.Nodes.Remove(node)
        End If
    End Sub

    ''' <summary>
    ''' Reloads the episode list of the selected assigned channel through the manager, then rebuilds
    ''' the right tree and expands that channel again. Failures are only logged.
    ''' </summary>
    Private Sub UpdateEpisodesClick(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim channelInfo As IChannelInfo = GetSelectedChannel(elvariaCategoriesView)
            If channelInfo IsNot Nothing Then
                podcastMgr.UpdateEpisodeList(channelInfo.ID)
                ' A one-item list, so only the updated channel is expanded after the rebuild.
                Dim idList As New List(Of Integer) From {channelInfo.ID}
                CvUiUtil.RefreshCategoryTree(elvariaCategoriesView, podcastMgr)
                CvUiUtil.ExpandChannelNodes(elvariaCategoriesView.Nodes(0), idList)
            End If

        Catch ex As Exception
            Log.WriteInfo("channels xml empty" + ex.Message + ex.StackTrace)

        End Try
    End Sub

    ''' <summary>
    ''' Public entry point for other code; any exception is written to the console and the caller
    ''' gets no signal.
    ''' </summary>
    Public Sub UpdateEpisodeList(ByVal channelID As Integer)
        Try
            podcastMgr.UpdateEpisodeList(channelID)
        Catch ex As Exception
            Console.WriteLine(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Reports whether the channel list file already holds a row with this URL, ignoring letter
    ''' case. A file that cannot be read or has no "Channels" table counts as not listed, returning
    ''' False.
    ''' </summary>
    Private Function DoesChannelExist(ByVal channelURL As String) As Boolean
        Using channelSet As New DataSet("Channels")
            Try
                channelSet.ReadXml(CvPodcastInfo.PcmFilePath)
                If channelSet.Tables.Contains("Channels") Then
                    Dim rows = From row As DataRow In channelSet.Tables("Channels").Rows _
                        Where String.Compare(row.Item("URl"), channelURL, True) = 0 _
                        Select row
                    Return rows.Count > 0
                End If
            Catch ex As Exception
                Log.WriteInfo("channels xml empty" + ex.Message + ex.StackTrace)
            End Try
        End Using

        Return False
    End Function

    ''' <summary>
    ''' A left or right click selects the node under the cursor, so a right-click menu acts on that
    ''' node. A right click on a channel node builds a new menu with one Remove Channel item.
    ''' </summary>
    Private Sub ChannelTreeView_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles channelTreeView.MouseDown
        Dim channelNode As TreeNode
        If (e.Button = Windows.Forms.MouseButtons.Right) Or (e.Button = Windows.Forms.MouseButtons.Left) Then
            channelNode = channelTreeView.GetNodeAt(e.X, e.Y)
            If channelNode IsNot Nothing Then
                channelTreeView.SelectedNode = channelNode
            End If

        End If

        If e.Button = Windows.Forms.MouseButtons.Right Then
            channelNode = channelTreeView.SelectedNode
            Dim contextMenu As New ContextMenu

            If TypeOf channelNode Is PodcastChannelNode Then
                ' Add the remove podcast channel menu item
                removeChannelMenu = New MenuItem
                removeChannelMenu.Text = "Remove Channel"
                contextMenu.MenuItems.Add(removeChannelMenu)

                ' Each right click creates a new MenuItem and handler, so no handler is attached
                ' twice to the same item.
                AddHandler removeChannelMenu.Click, AddressOf RemoveChannelClick

                channelTreeView.ContextMenu = contextMenu
            End If
        End If
    End Sub

    ''' <summary>
    ''' Import is enabled only when a channel node is selected on the left and a folder with a
    ''' non-zero ID on the right. ElvariaCategoriesView_AfterSelect repeats this logic, so keep the
    ''' two in step. With nothing selected on the left, the button keeps its state.
    ''' </summary>
    Private Sub ChannelTreeView_AfterSelect(ByVal sender As Object, ByVal e As TreeViewEventArgs) Handles channelTreeView.AfterSelect
        Try
            If channelTreeView.SelectedNode IsNot Nothing Then
                If TypeOf channelTreeView.SelectedNode Is PodcastChannelNode Then
                    If elvariaCategoriesView.SelectedNode IsNot Nothing Then
                        Dim node As TreeNode = elvariaCategoriesView.SelectedNode

                        If TypeOf node Is CvCategoryNode Then
                            If CType(node, CvCategoryNode).ID = 0 Then
                                AssignButton.Enabled = False
                            Else
                                AssignButton.Enabled = True
                            End If
                        Else
                            AssignButton.Enabled = False
                        End If
                    Else
                        AssignButton.Enabled = False
                    End If
                Else
                    AssignButton.Enabled = False
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Podcast Manager")
        End Try
    End Sub

    ''' <summary>
    ''' The drag data is the TreeNode itself, and its type name is the format that DragEnter and
    ''' DragOver test for.
    ''' </summary>
    Private Sub ChannelTreeView_ItemDrag(ByVal sender As Object, ByVal e As ItemDragEventArgs) Handles channelTreeView.ItemDrag
        Me.DoDragDrop(e.Item, DragDropEffects.Move)
    End Sub

    ''' <summary>
    ''' Nodes with image 0 keep their icon. Others show image 1 when collapsed; the BeforeExpand
    ''' handler below switches them to image 4.
    ''' </summary>
    Private Sub elvariaCategoriesView_BeforeCollapse(ByVal sender As Object, ByVal e As TreeViewCancelEventArgs) Handles elvariaCategoriesView.BeforeCollapse
        If e.Node.ImageIndex <> 0 Then
            e.Node.ImageIndex = 1
            e.Node.SelectedImageIndex = 1
        End If
    End Sub

    Private Sub elvariaCategoriesView_BeforeExpand(ByVal sender As Object, ByVal e As TreeViewCancelEventArgs) Handles elvariaCategoriesView.BeforeExpand
        If e.Node.ImageIndex <> 0 Then
            e.Node.ImageIndex = 4
            e.Node.SelectedImageIndex = 4
        End If
    End Sub

    ''' <summary>
    ''' A right click first selects the node under the cursor. The menu then matches the node type:
    ''' folders get Add and Remove Folder, assigned channels get Remove Channel and Update Episodes,
    ''' and any other node gets an empty menu.
    ''' </summary>
    Private Sub ElvariaCategoriesView_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles elvariaCategoriesView.MouseDown
        Dim TargetNode As TreeNode = elvariaCategoriesView.SelectedNode
        If e.Button = Windows.Forms.MouseButtons.Right Then
            Dim categoryNode As TreeNode = elvariaCategoriesView.GetNodeAt(e.X, e.Y)
            If Not categoryNode Is Nothing Then
                elvariaCategoriesView.SelectedNode = categoryNode
                TargetNode = elvariaCategoriesView.SelectedNode
            End If
        End If

        If e.Button = Windows.Forms.MouseButtons.Right Then
            TargetNode = elvariaCategoriesView.SelectedNode
            Dim contextMenu As New ContextMenu

            If TypeOf TargetNode Is CvCategoryNode Then
                ' Add the add category menu item
                addCategoryMenu = New MenuItem
                addCategoryMenu.Text = "Add Folder"
                contextMenu.MenuItems.Add(addCategoryMenu)
                AddHandler addCategoryMenu.Click, AddressOf AddCategory

                ' Add the remove category menu item
                removeCategoryMenu = New MenuItem
                removeCategoryMenu.Text = "Remove Folder"
                contextMenu.MenuItems.Add(removeCategoryMenu)
                AddHandler removeCategoryMenu.Click, AddressOf RemoveCategoryClick

            ElseIf TypeOf TargetNode Is AssignedPodcastChannelNode Then

                ' Add the remove podcast channel menu item
                removeChannelMenu = New MenuItem
                removeChannelMenu.Text = "Remove Channel"
                contextMenu.MenuItems.Add(removeChannelMenu)
                AddHandler removeChannelMenu.Click, AddressOf RemoveAssignedChannel

                ' Add the update podcast episode list menu item
                refreshChannelMenu = New MenuItem
                refreshChannelMenu.Text = "Update Episodes"
                contextMenu.MenuItems.Add(refreshChannelMenu)
                AddHandler refreshChannelMenu.Click, AddressOf UpdateEpisodesClick
            End If


            ' The tree's menu is replaced on every right click, so a stale menu from another node
            ' type is never shown.
            elvariaCategoriesView.ContextMenu = contextMenu

        End If
    End Sub

    ''' <summary>
    ''' Stores a newly named folder: an empty name reopens the editor, and a valid name is saved
    ''' under its parent with a permission value and receives its database ID.
    ''' </summary>
    Private Sub ElvariaCategoriesView_AfterLabelEdit(ByVal sender As Object, ByVal e As NodeLabelEditEventArgs) Handles elvariaCategoriesView.AfterLabelEdit
        Try
            ' A Nothing label means the edit was cancelled or left unchanged; an empty string
            ' means the user cleared the text.
            If e.Label IsNot Nothing Then
                If Not e.Label.Equals("") Then
                    e.Node.Text = e.Label

                Else
                    e.Node.BeginEdit()
                    Return
                End If

            Else
                ' A cancelled edit on a folder still without a name reopens the editor and
                ' disables the menu items, since the folder is not stored yet.
                If e.Node.Text.Equals("") Then
                    e.Node.BeginEdit()
                    Try
                        ' Disable buttons from user interface
                        addCategoryMenu.Enabled = False
                        removeCategoryMenu.Enabled = False
                        removeEpisodeMenu.Enabled = False
                        removeChannelMenu.Enabled = False
                    Catch ex As Exception
                        Log.WriteInfo("AfterLabelEdit" + vbNewLine + vbNewLine + ex.Message)
                    End Try
                    Return
                End If

            End If


            Dim category As ICategoryInfo = GetSelectedCategory(elvariaCategoriesView)

            category.Title = elvariaCategoriesView.SelectedNode.Text
            If category IsNot Nothing Then
                Dim parentID As Integer
                ' A child folder inherits its parent's permission value. A folder with no category
                ' parent gets parentID 0 and the root permission below.
                If TypeOf e.Node.Parent Is ICategoryInfo Then
                    Dim parentInfo As ICategoryInfo = CType(e.Node.Parent, ICategoryInfo)
                    parentID = parentInfo.ID
                    category.PermissionValue = parentInfo.PermissionValue
                Else
                    parentID = 0
                End If
                ' Add the category to the database
                If parentID = 0 Then
                    category.PermissionValue = Me.podcastMgr.GetRootCategoryPermission()
                End If

                ' The ID from the database replaces the 0 set in AddCategory, which lets the
                ' folder accept drops and enables the assign button.
                category.ID = Me.podcastMgr.AddCategory(parentID, category)

                ' Set the category label edit to false
                ' so that now that it is added into the DB it cannot be edited
                elvariaCategoriesView.LabelEdit = False
            End If
        Catch ex As Exception
            MsgBox("Podcast Manager encountered an error" + vbNewLine + vbNewLine + ex.Message, MsgBoxStyle.Critical, "Podcast Manager")
            Log.WriteInfo("AfterLabelEdit" + vbNewLine + vbNewLine + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same import as AssignButton_Click, triggered by dropping onto a folder. DragOver has already
    ''' selected the target folder, so GetSelectedCategory returns it.
    ''' </summary>
    Private Sub ElvariaCategoriesView_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs) Handles elvariaCategoriesView.DragDrop
        Try
            Cursor.Current = Cursors.WaitCursor

            e.Effect = DragDropEffects.Move
            Dim podcastList As List(Of IPodcastContent) = GetPodcastContentList(channelTreeView)
            Dim category As ICategoryInfo = GetSelectedCategory(CType(sender, TreeView))
            If category Is Nothing Then
                MessageBox.Show(Me, "No destination category is selected.", _
                    CvPodcastInfo.Product, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

            ' Update the database
            Dim idList As List(Of Integer) = Me.podcastMgr.AddPodcastContent(podcastList, category)

            ' Update the GUI
            CvUiUtil.RefreshCategoryTree(elvariaCategoriesView, Me.podcastMgr)
            CvUiUtil.ExpandChannelNodes(elvariaCategoriesView.Nodes(0), idList)
        Catch ex As Exception
            MsgBox("ElvaRia Podcast Manager has encountered an error." + vbNewLine + vbNewLine + ex.Message, MsgBoxStyle.Exclamation, Me.Text)
        Finally
            ' The Finally restores the cursor whether the import succeeded, failed or returned
            ' early.
            Cursor.Current = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Allows a move only for channel nodes over a stored folder (non-zero ID). Passing over a
    ''' folder selects it, so the drop goes where the cursor is.
    ''' </summary>
    Private Sub ElvariaCategoriesView_DragOver(ByVal sender As Object, ByVal e As DragEventArgs) Handles elvariaCategoriesView.DragOver
        If e.Data.GetDataPresent("DalneZo.PodcastChannelNode", True) Then
            Dim tree As TreeView = CType(sender, TreeView)
            ' Drag coordinates are in screen space and must be converted to the tree's client
            ' space before GetNodeAt.
            Dim p As Point = CType(sender, TreeView).PointToClient(New Point(e.X, e.Y))
            Dim categoryNode As TreeNode = tree.GetNodeAt(p)

            If Not TypeOf categoryNode Is CvCategoryNode Then
                e.Effect = DragDropEffects.None
            Else
                If CType(categoryNode, CvCategoryNode).ID = 0 Then
                    e.Effect = DragDropEffects.None
                Else
                    ' The ancestor check runs only when the hovered folder changes; the loop walks
                    ' from the target up through its parents.
                    If Not tree.SelectedNode Is categoryNode Then
                        tree.SelectedNode = categoryNode
                        ' If any ancestor of the target is the node returned for this format, the
                        ' drop is refused.
                        Dim srcNode As TreeNode = CType(e.Data.GetData("DalneZo.PodcastNode"), TreeNode)
                        While categoryNode IsNot Nothing
                            If categoryNode Is srcNode Then
                                e.Effect = DragDropEffects.None
                                Exit Sub
                            Else
                                categoryNode = categoryNode.Parent
                            End If
                        End While
                    End If
                    ' If the podcast channel node has been dragged on top of a folder node
                    ' group the event as a move
                    e.Effect = DragDropEffects.Move
                End If
            End If
        ElseIf e.Data.GetDataPresent("DalneZo.PodcastEpisodeNode", True) Then
            e.Effect = DragDropEffects.None
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    ''' <summary>
    ''' Only channel nodes may enter; episode nodes and any other data get no drop effect.
    ''' </summary>
    Private Sub ElvariaCategoriesView_DragEnter(ByVal sender As Object, ByVal e As DragEventArgs) Handles elvariaCategoriesView.DragEnter
        If e.Data.GetDataPresent("DalneZo.PodcastChannelNode", True) Then
            ' If the item being dragged is a podcast channel node, allow the move
            e.Effect = DragDropEffects.Move
        ElseIf e.Data.GetDataPresent("DalneZo.PodcastEpisodeNode", True) Then
            e.Effect = DragDropEffects.None
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    ''' <summary>
    ''' Same rule as ChannelTreeView_AfterSelect, run when the right-hand selection changes; keep
    ''' the two in step.
    ''' </summary>
    Private Sub ElvariaCategoriesView_AfterSelect(ByVal sender As Object, ByVal e As TreeViewEventArgs) Handles elvariaCategoriesView.AfterSelect
        Try
            If channelTreeView.SelectedNode IsNot Nothing Then
                If TypeOf channelTreeView.SelectedNode Is PodcastChannelNode Then
                    If elvariaCategoriesView.SelectedNode IsNot Nothing Then
                        Dim node As TreeNode = elvariaCategoriesView.SelectedNode
                        If TypeOf node Is CvCategoryNode Then
                            If CType(node, CvCategoryNode).ID = 0 Then
                                AssignButton.Enabled = False
                            Else
                                AssignButton.Enabled = True
                            End If
                        Else
                            AssignButton.Enabled = False
                        End If
                    Else
                        AssignButton.Enabled = False
                    End If
                Else
                    AssignButton.Enabled = False
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Podcast Manager")
        End Try
    End Sub

    ''' <summary>
    ''' Returns False instead of throwing when the manager fails to delete the episode.
    ''' </summary>
    Public Function RemoveEpisode(ByVal episodeID As Integer) As Boolean
        Try
            podcastMgr.RemoveEpisode(episodeID)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The link stays disabled until RefreshChannelTree re-enables it at its end, so a second click
    ''' cannot queue another refresh meanwhile.
    ''' </summary>
    Private Sub refreshChannelButton_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles refreshChannelButton.LinkClicked
        ' use threading to refresh the channel list
        Try
            ' Disable the refresh button during the refresh process
            refreshChannelButton.Enabled = False
            ThreadPool.QueueUserWorkItem(Sub() RefreshChannelTree())
        Catch ex As Exception
            MsgBox("Podcast Manager encountered a problem while accessing a dataset/datatable, the database may have been corrupted." + vbNewLine + vbNewLine + _
                    ex.Message + ex.StackTrace, MsgBoxStyle.Critical, "Podcast Manager")
            Log.WriteInfo("RefreshChannelButton" + vbNewLine + vbNewLine + ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Splits the width between the two trees with the assign button between them. For an 800-pixel
    ''' active form and a 40-pixel button, each tree is 400 - 20 - 2 = 378 pixels, and the button
    ''' starts 378 pixels right of the left tree's edge.
    ''' </summary>
    Private Sub PodcastChannelManager_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        Try
            If channelTreeView IsNot Nothing Then
                ' During resize the form may be in a minimum size, making
                ' the math we usually use here for resizing controls invalid.
                If Form.ActiveForm Is Nothing OrElse loadingForm = True Then
                    ' Do nothing
                Else
                    ' The headers follow the tree widths and positions set here.
                    channelTreeView.Width = CInt((Form.ActiveForm.Width / 2) - (AssignButton.Width / 2) - 2)
                    AssignButton.Left = channelTreeView.Left + channelTreeView.Width
                    elvariaCategoriesView.Width = channelTreeView.Width
                    elvariaCategoriesView.Left = AssignButton.Left + AssignButton.Width

                    'Resize the headers
                    podcastLibraryLabel.Width = channelTreeView.Width
                    podcastLibraryLabel.Left = channelTreeView.Left

                    elvariaLibraryLabel.Width = elvariaCategoriesView.Width
                    elvariaLibraryLabel.Left = elvariaCategoriesView.Left

                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Podcast Manager")
            Log.WriteInfo("podcastManagement_resize : " + ex.Message + ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Enter in the URL box runs the same path as the Add button.
    ''' </summary>
    Private Sub txtFeedUrl_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtFeedUrl.KeyDown
        If e.KeyCode = Windows.Forms.Keys.Enter Then
            ' Enter key is down
            AddFeedButton_Click(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' Replaces spaces with line breaks so no line runs much past iWidth. For a 100-character text
    ''' and width 80, the search goes back from index 80 to the nearest space, say at 75, and puts
    ''' CrLf there. The limit then becomes 160, so the loop ends.
    ''' </summary>
    Private Function WordWrap(ByVal strText As String, ByVal iWidth As Integer) As String
        ' Breaks down text by replacing spaces with line breaks in (iWidth) increments
        If strText.Length <= iWidth Then
            WordWrap = strText
            Exit Function
        End If

        Dim pos As Long
        Dim max As Long
        Dim temp As String

        temp = strText
        max = iWidth

        Try
            ' If no space is found between index max and index 1, wrapping stops and the rest is
            ' returned unchanged.
            While temp.Length > max
                Dim found As Boolean = False
                For pos = max To 1 Step -1
                    If temp(pos) = " " Then
                        temp = temp.Remove(pos, 1)
                        ' Replacing one space with CrLf adds one character, and the next limit is
                        ' simply max + iWidth from the old position.
                        temp = temp.Insert(pos, ControlChars.CrLf)
                        max = max + iWidth
                        found = True
                        Exit For
                    End If
                Next
                If Not found Then
                    Exit While
                End If
            End While
        Catch ex As Exception

        End Try
        WordWrap = temp

    End Function

    ''' <summary>
    ''' Shows the hovered node's description, wrapped at 80 characters. The tooltip is reset only
    ''' when the hovered node changes, not on every mouse move; errors go to the console.
    ''' </summary>
    Private Sub channelTreeView_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles channelTreeView.MouseMove
        Try
            Dim hovered As TreeNode = channelTreeView.GetNodeAt(e.X, e.Y)
            If hovered IsNot HoveredNode Then
                HoveredNode = hovered
                If HoveredNode Is Nothing Then
                    descriptionToolTip.SetToolTip(channelTreeView, "")
                Else
                    If TypeOf HoveredNode Is PodcastChannelNode Then
                        descriptionToolTip.SetToolTip(channelTreeView, WordWrap(CType(HoveredNode, PodcastChannelNode).Description, 80))
                    Else
                        descriptionToolTip.SetToolTip(channelTreeView, WordWrap(CType(HoveredNode, PodcastEpisodeNode).Description, 80))
                    End If
                End If
            End If
        Catch ex As Exception
            Console.WriteLine(ex.Message + ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Same as the left-tree handler for assigned channels and episodes; other node types leave the
    ''' tooltip text as it was.
    ''' </summary>
    Private Sub elvariaCategoriesView_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles elvariaCategoriesView.MouseMove
        Try
            Dim hovered As TreeNode = elvariaCategoriesView.GetNodeAt(e.X, e.Y)
            If hovered IsNot HoveredNode Then
                HoveredNode = hovered
                If HoveredNode Is Nothing Then
                    descriptionToolTip.SetToolTip(elvariaCategoriesView, "")
                Else
                    If TypeOf HoveredNode Is AssignedPodcastChannelNode Then
                        descriptionToolTip.SetToolTip(elvariaCategoriesView, WordWrap(CType(HoveredNode, AssignedPodcastChannelNode).Description, 80))
                    ElseIf TypeOf HoveredNode Is AssignedPodcastEpisodeNode Then
                        descriptionToolTip.SetToolTip(elvariaCategoriesView, WordWrap(CType(HoveredNode, AssignedPodcastEpisodeNode).Description, 80))
                    End If
                End If
            End If
        Catch ex As Exception
            Console.WriteLine(ex.Message + ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Encodes the string as ASCII, so characters outside ASCII become '?', then encrypts the bytes
    ''' with the Encryption class.
    ''' </summary>
    Public Shared Function SimpleEncrypt(ByVal str As String) As Byte()
        Dim encryption As New Encryption
        Dim encryptedArr() As Byte = encryption.EncryptString(Encoding.ASCII.GetBytes(str))
        Return encryptedArr
    End Function

    ''' <summary>
    ''' Decrypts and decodes as ASCII, then drops every NUL character wherever it appears in the
    ''' result.
    ''' </summary>
    Public Shared Function SimpleDecrypt(ByVal str() As Byte) As String
        Dim encryption As New Encryption
        Dim decryptedArr() As Byte = encryption.DecryptString(str)
        Dim decryptedStr As String = ""
        For Each c As Char In Encoding.ASCII.GetString(decryptedArr).ToCharArray()
            If Not c = Chr(0) Then
                decryptedStr = decryptedStr & c.ToString()
            End If
        Next
        Return decryptedStr
    End Function

    ''' <summary>
    ''' Returns the existing column of that name or adds a new untyped column, which defaults to
    ''' String, so calling it twice adds nothing.
    ''' </summary>
    Private Function AddColumnIfNotExists(ByVal targetTable As DataTable, ByVal columnName As String) As DataColumn
        Dim targetColumn As DataColumn = Nothing
        If Not targetTable.Columns.Contains(columnName) Then
            targetColumn = New DataColumn
            targetColumn.ColumnName = columnName
            targetTable.Columns.Add(targetColumn)
        Else
            targetColumn = targetTable.Columns(columnName)
        End If
        Return targetColumn
    End Function

    ''' <summary>
    ''' Ensures the "Channels" table and its six columns exist, adding only what is missing;
    ''' existing rows and columns are kept.
    ''' </summary>
    Private Function CreateChannelDataTable(ByVal channelSet As DataSet) As DataTable
        Dim channelDataTable As DataTable = Nothing
        'adds "Channels" to channelSet if it doesn't exist
        If Not channelSet.Tables.Contains("Channels") Then
            channelSet.Tables.Add("Channels")
        End If

        channelDataTable = channelSet.Tables("Channels")

        AddColumnIfNotExists(channelDataTable, "Title")
        AddColumnIfNotExists(channelDataTable, "URL")
        AddColumnIfNotExists(channelDataTable, "Description")
        AddColumnIfNotExists(channelDataTable, "HomePageURL")
        AddColumnIfNotExists(channelDataTable, "CopyrightNotice")
        AddColumnIfNotExists(channelDataTable, "Publisher")

        Return channelDataTable
    End Function

    ''' <summary>
    ''' Collects the selected nodes of the multi-select tree as podcast content. A selected channel
    ''' brings all its episode children after it. Contains checks keep each item once even if a
    ''' channel and one of its episodes are both selected.
    ''' </summary>
    Private Shared Function GetPodcastContentList(ByVal tree As TreeViewMS.TreeViewMS) As List(Of IPodcastContent)

        Dim podcastList As New List(Of IPodcastContent)
        For Each selectedNode As TreeNode In tree.SelectedNodes
            If TypeOf selectedNode Is IChannelInfo Then
                Dim channelInfo As IChannelInfo = CType(selectedNode, IChannelInfo)
                ' Add the channel info to the list if it does not exist

                If Not podcastList.Contains(channelInfo) Then
                    podcastList.Add(channelInfo)

                    For Each node As TreeNode In selectedNode.Nodes
                        If TypeOf node Is IEpisodeInfo Then
                            Dim episodeInfo As IEpisodeInfo = CType(node, IEpisodeInfo)
                            ' Add the episode info to the list if it does not exist
                            If Not podcastList.Contains(episodeInfo) Then
                                podcastList.Add(episodeInfo)
                            End If
                        End If
                    Next
                End If
            ElseIf TypeOf selectedNode Is IEpisodeInfo Then
                Dim episodeInfo As IEpisodeInfo = CType(selectedNode, IEpisodeInfo)
                ' Add the episode info to the list if it does not exist
                If Not podcastList.Contains(episodeInfo) Then
                    podcastList.Add(episodeInfo)
                End If
            End If
        Next
        Return podcastList
    End Function

    ''' <summary>
    ''' Returns Nothing when nothing is selected or the selected node is not a category; callers
    ''' check for Nothing before use.
    ''' </summary>
    Private Shared Function GetSelectedCategory(ByVal tree As TreeView) As ICategoryInfo
        If tree.SelectedNode IsNot Nothing Then
            If TypeOf tree.SelectedNode Is ICategoryInfo Then
                Return CType(tree.SelectedNode, ICategoryInfo)
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing unless the selected node is a channel, which lets the menu handlers ignore
    ''' other node types.
    ''' </summary>
    Private Shared Function GetSelectedChannel(ByVal tree As TreeView) As IChannelInfo
        If tree.SelectedNode IsNot Nothing Then
            If TypeOf tree.SelectedNode Is IChannelInfo Then
                Return CType(tree.SelectedNode, IChannelInfo)
            End If
        End If
        Return Nothing
    End Function

#End Region

End Class
