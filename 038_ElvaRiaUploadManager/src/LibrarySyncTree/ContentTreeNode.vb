' Base class for sync-tree nodes. It stores a sync state whose setter always repaints the node
' through the subclass image hook, and it holds the shared map from data objects to nodes. It also
' merges child states and pushes the merged result up through parent category nodes.
Namespace LibrarySyncTree
Friend MustInherit Class ContentTreeNode
    Inherits TreeNode

    Private nodeSyncState As ContentSyncStates = ContentSyncStates.Unknow

    Public MustOverride Sub UpdateSyncState()

    Public MustOverride Function GetInverseSyncState() As ContentSyncStates

    Protected MustOverride Sub UpdateNodeImage(newContentSyncState As ContentSyncStates)

    Public Property SyncState As ContentSyncStates
        Get
            Return nodeSyncState
        End Get
        Set(ByVal value As ContentSyncStates)
            nodeSyncState = value
            '--- Update the current node image ---
            UpdateNodeImage(nodeSyncState)
        End Set
    End Property

    ''' <summary>
    ''' Maps data objects (records and categories) to their tree nodes; subclasses look up child
    ''' nodes here, so it must be assigned before any update.
    ''' </summary>
    Public Property ContentNodeMap As Dictionary(Of Object, ContentTreeNode) = Nothing

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Recomputes a category from its direct child nodes' stored SyncState, then recurses until a
    ''' node has no parent, casting each parent to CategoryTreeNode.
    ''' </summary>
    Protected Sub UpdateParentCategoryNodeState(categoryNode As CategoryTreeNode)
        Dim stateList As New List(Of ContentSyncStates)()
        '--- Gather state from sub nodes ---
        For Each treeNode As ContentTreeNode In categoryNode.Nodes
            stateList.Add(treeNode.SyncState)
        Next

        categoryNode.SyncState = GetListSyncStatus(stateList)

        '--- Check parent ---
        If categoryNode.Parent IsNot Nothing Then
            UpdateParentCategoryNodeState(CType(categoryNode.Parent, CategoryTreeNode))
        End If
    End Sub

    ''' <summary>
    ''' Skips Unknow entries, keeps the first known state, and returns Some as soon as a different
    ''' known state appears. An empty or all-Unknow list gives Unknow. Examples: [All, Unknow, None]
    ''' gives Some, and [Unknow, All, All] gives All.
    ''' </summary>
    Protected Function GetListSyncStatus(stateList As List(Of ContentSyncStates)) As ContentSyncStates
        Dim state = ContentSyncStates.Unknow
        For Each s In stateList
            If s = ContentSyncStates.Unknow Then
                Continue For
            End If
            If state = ContentSyncStates.Unknow Then
                state = s
            ElseIf state <> s Then
                Return ContentSyncStates.Some
            End If
        Next
        Return state
    End Function
End Class
End Namespace
