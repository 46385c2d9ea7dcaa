' Builds a WinForms tree of the podcast library from a typed dataset, and can later expand chosen
' channels in that tree. RefreshCategoryTree loads the dataset, creates the My Library root with
' category ID 0 and passes it to AddCategoryNodes. AddCategoryNodes recurses through the
' categories and attaches videos as channel nodes, each holding its episodes. ExpandChannelNodes
' walks a built tree and opens each listed channel and, through ExpandAllParentNodes, every
' ancestor above it. Image indexes mark the kind of node: 0 for the root, 1 for a category, 3 for
' a channel and 2 for an episode.
Imports ElvaRiaPackageUtil.ElvaRiaVideo
Imports ElvaRiaPackageUtil

Class CvUiUtil

    Public Shared Sub RefreshCategoryTree(ByVal tree As TreeView, ByVal podcastMgr As PodcastInfoManager)
        Try
            ' Because the root is attached only after its whole subtree is built, a failure
            ' further down leaves the tree empty after this clear.
            tree.Nodes.Clear()

            ' The dataset is disposed once the subtree is complete, and from then on the nodes
            ' hold only the field values assigned from its rows.
            Using dsLib As ElvaRiaVideo = podcastMgr.GetPodcastLibraryInfo()
                'My Library
                Dim node As New CvCategoryNode(0, "My Library")
                node.ImageIndex = 0
                node.SelectedImageIndex = 0
                addCategoryNodes(0, node, dsLib)
                tree.Nodes.Add(node)
                node.Expand()
            End Using

        Catch ex As Exception
            ' Any exception while loading or building is shown to the user and logged, not
            ' rethrown.
            MsgBox("Podcast Manager encountered a problem while accessing the database." & vbCrLf & vbCrLf & _
                   "The database may have been corrupted." & vbCrLf & vbCrLf & _
                   ex.Message + ex.StackTrace, MsgBoxStyle.Critical, CvPodcastInfo.Product)

            Log.WriteInfo("refreshCategoryTree" & vbCrLf & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Works depth first. Categories whose ParentID equals parentID come first, sorted by title
    ''' with ID breaking ties, and each is filled recursively before it is added. Videos whose
    ''' CategoryID equals parentID follow. With parentID 0 this puts the top-level categories and
    ''' the videos with CategoryID 0 directly under My Library.
    ''' </summary>
    Friend Shared Sub AddCategoryNodes(ByVal parentID As Integer, ByVal parentNode As TreeNode, ByVal dsLib As ElvaRiaVideo)
        Dim qCat = From categoryRow As CV_CategoriesRow In dsLib.CV_Categories _
               Where categoryRow.ParentID = parentID _
               Order By categoryRow.CategoryTitle, categoryRow.ID _
               Select categoryRow

        For Each categoryRow As CV_CategoriesRow In qCat
            Dim newNode As New CvCategoryNode(categoryRow.ID, categoryRow.CategoryTitle)
            newNode.PermissionValue = categoryRow.PermissionValue
            newNode.ImageIndex = 1
            newNode.SelectedImageIndex = 1

            'add sub categories (recursively)
            addCategoryNodes(categoryRow.ID, newNode, dsLib)

            'add to the main tree
            parentNode.Nodes.Add(newNode)
        Next

        'add video nodes on this level
        Dim qRecords = From recordRow As CV_VideosRow In dsLib.CV_Videos _
               Where recordRow.CategoryID = parentID _
               Order By recordRow.VideoTitle, recordRow.ID _
               Select recordRow

        For Each recordRow As CV_VideosRow In qRecords
            'make it an ASSIGNED podcast node, not a category node
            Dim nodeChannel As New AssignedPodcastChannelNode()
            nodeChannel.Text = recordRow.VideoTitle
            nodeChannel.ID = recordRow.ID
            nodeChannel.Title = recordRow.VideoTitle
            nodeChannel.Description = recordRow.Description
            nodeChannel.CopyrightNotice = recordRow.Producer
            nodeChannel.Publisher = recordRow.Publisher
            nodeChannel.URL = recordRow.SourceURL
            nodeChannel.PermissionValue = recordRow.PermissionValue
            nodeChannel.ImageIndex = 3
            nodeChannel.SelectedImageIndex = 3
            ' Tag also holds the video ID, so code that sees only a plain TreeNode can still reach
            ' the record.
            nodeChannel.Tag = recordRow.ID

            ' Episodes are listed newest first, and when dates tie the higher ID comes first.
            Dim qEpisodes = From episodeRow As CV_PodcastEpisodesRow In dsLib.CV_PodcastEpisodes _
                            Where episodeRow.VideoID = recordRow.ID _
                            Order By episodeRow.PublishDate Descending, episodeRow.ID Descending _
                            Select episodeRow

            For Each episodeRow As CV_PodcastEpisodesRow In qEpisodes
                Dim nodeEpisode As New AssignedPodcastEpisodeNode()
                ' Each episode points back to its channel node, so the channel data can be reached
                ' from the episode alone.
                nodeEpisode.ChannelInfo = nodeChannel
                nodeEpisode.ID = episodeRow.ID
                nodeEpisode.Text = episodeRow.Title
                nodeEpisode.Title = episodeRow.Title
                nodeEpisode.URL = episodeRow.SourceURL
                nodeEpisode.Description = episodeRow.Description
                nodeEpisode.PublishedDate = episodeRow.PublishDate
                nodeEpisode.PermissionValue = episodeRow.PermissionValue
                nodeEpisode.ImageIndex = 2
                nodeEpisode.SelectedImageIndex = 2
                nodeChannel.Nodes.Add(nodeEpisode)
            Next

            ' The channel is attached only after all of its episodes are filled in.
            parentNode.Nodes.Add(nodeChannel)
        Next
    End Sub

    ''' <summary>
    ''' Post-order: children are visited before the node itself, so a listed channel is found at any
    ''' depth below parentNode, while ID 0 never matches. For a list {5}, a channel with ID 5 inside
    ''' a top-level category is expanded, then that category and then My Library.
    ''' </summary>
    Public Shared Sub ExpandChannelNodes(ByVal parentNode As TreeNode, ByVal channelIDList As List(Of Integer))
        For Each n As TreeNode In parentNode.Nodes
            ExpandChannelNodes(n, channelIDList)
        Next

        If TypeOf parentNode Is IChannelInfo Then
            With CType(parentNode, IChannelInfo)
                If .ID > 0 AndAlso channelIDList.Contains(.ID) Then
                    parentNode.Expand()
                    ExpandAllParentNodes(parentNode)
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Climbs to the root and expands each collapsed ancestor, continuing upward past ancestors
    ''' that are already expanded.
    ''' </summary>
    Private Shared Sub ExpandAllParentNodes(ByVal childNode As TreeNode)
        If childNode.Parent IsNot Nothing Then
            If Not childNode.Parent.IsExpanded Then childNode.Parent.Expand()

            ExpandAllParentNodes(childNode.Parent)
        End If
    End Sub

End Class
