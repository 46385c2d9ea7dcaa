' Works out a category node's sync state from the category data held in its Tag. Each record
' counts as All or None, each subcategory is evaluated recursively, and the parts are merged
' through GetListSyncStatus. While recursing, it writes SyncState onto every descendant record and
' subcategory node it finds through ContentNodeMap, which also repaints each node's image. After
' the node's own state is set, UpdateSyncState moves up the tree so ancestor category nodes
' re-merge their child nodes' stored states. ContentNodeMap must therefore hold every record and
' subcategory object in the subtree.
Namespace LibrarySyncTree
Friend Class CategoryTreeNode
    Inherits ContentTreeNode

    '--- STANDARD property accessors ---
    Public ReadOnly Property CategoryInfo As CvCate(Of CvdbRecordWithChapter)
        Get
            ' The category data lives in the node's Tag, so an empty Tag gives Nothing here.
            Return CType(Me.Tag, CvCate(Of CvdbRecordWithChapter))
        End Get
    End Property

    Public Sub New()
    End Sub

    Public Overrides Sub UpdateSyncState()
        Dim state = ContentSyncStates.Unknow
        ' Recomputes from the whole subtree below this category, so descendant nodes are refreshed
        ' before this node's own state is stored.
        state = UpdateCategoryNodeState(CategoryInfo)

        '--- Update the current node image ---
        SyncState = state

        '--- Update parent nodes ---
        If (Me.Parent IsNot Nothing) AndAlso TypeOf (Me.Parent) Is CategoryTreeNode Then
            ' Ancestors are recomputed from their child nodes' current SyncState values, not from
            ' the data, so this only runs after this node's state has been written.
            UpdateParentCategoryNodeState(CType(Me.Parent, CategoryTreeNode))
        End If
    End Sub

    ''' <summary>
    ''' Returns the state a toggle would move to. An unknown state falls back to the category's
    ''' Synchronized flag: a synchronized or missing category gives None, otherwise All. For a known
    ''' state, All gives None, and Some or None give All.
    ''' </summary>
    Public Overrides Function GetInverseSyncState() As ContentSyncStates
        Dim result = ContentSyncStates.All
        If SyncState = ContentSyncStates.Unknow Then
            If (CategoryInfo Is Nothing) OrElse CategoryInfo.Synchronized Then
                result = ContentSyncStates.None
            Else
                result = ContentSyncStates.All
            End If
            '--- Invert a known state ---
        Else
            If SyncState = ContentSyncStates.All Then
                result = ContentSyncStates.None
            ElseIf SyncState = ContentSyncStates.Some Then
                result = ContentSyncStates.All
            ElseIf SyncState = ContentSyncStates.None Then
                result = ContentSyncStates.All
            End If
        End If
        Return result
    End Function
    ''' <summary>
    ''' Image 0 is used for a missing category or one with ID 0. Image 2 means not synchronized,
    ''' either a None state or an Unknow state with Synchronized false. Image 1 covers everything
    ''' else, including Some.
    ''' </summary>
    Protected Overrides Sub UpdateNodeImage(newContentSyncState As ContentSyncStates)
        Dim imgIndex As Integer = 0

        Dim category = CategoryInfo
        If (category Is Nothing) OrElse (category.ID = 0) Then
            imgIndex = 0
        Else
            If newContentSyncState = ContentSyncStates.Unknow Then
                If (category Is Nothing) OrElse category.Synchronized Then
                    imgIndex = 1
                Else
                    imgIndex = 2
                End If
            Else
                If newContentSyncState = ContentSyncStates.None Then
                    imgIndex = 2
                Else
                    imgIndex = 1
                End If
            End If

        End If
        Me.ImageIndex = imgIndex
        Me.SelectedImageIndex = imgIndex
    End Sub

    ''' <summary>
    ''' Merges the records' state with the subcategories' state. If either is Unknow, the other one
    ''' wins; if they differ, the result is Some; otherwise it is their shared value. Examples:
    ''' records All and children None give Some, and no records with children All give All.
    ''' </summary>
    Private Function UpdateCategoryNodeState(category As CvCate(Of CvdbRecordWithChapter)) As ContentSyncStates
        Dim cateState = ContentSyncStates.Unknow
        Dim recordState = UpdateRecordSyncState(category)

        If category.Children Is Nothing OrElse category.Children.Count = 0 Then
            cateState = ContentSyncStates.Unknow
        Else
            Dim stateList As New List(Of ContentSyncStates)()
            For Each subCate As CvCate(Of CvdbRecordWithChapter) In category.Children
                Dim state = UpdateCategoryNodeState(subCate)
                ' Every subcategory must be a key in ContentNodeMap, because the dictionary
                ' indexer throws KeyNotFoundException for a missing key.
                Dim cateNode = CType(Me.ContentNodeMap(subCate), CategoryTreeNode)
                cateNode.SyncState = state
                stateList.Add(state)
            Next
            cateState = GetListSyncStatus(stateList)
        End If
        '--- Add record sync state ---
        Dim resultSyncState As ContentSyncStates
        If recordState = ContentSyncStates.Unknow Then
            resultSyncState = cateState
        ElseIf cateState = ContentSyncStates.Unknow Then
            resultSyncState = recordState
        ElseIf recordState <> cateState Then
            resultSyncState = ContentSyncStates.Some
        Else
            resultSyncState = recordState
        End If
        Return resultSyncState
    End Function

    ''' <summary>
    ''' Maps each record to All or None by its Synchronized flag. A missing or empty Records list
    ''' gives Unknow, so records do not affect the category merge.
    ''' </summary>
    Private Function UpdateRecordSyncState(category As CvCate(Of CvdbRecordWithChapter)) As ContentSyncStates
        Dim cateState As ContentSyncStates = ContentSyncStates.None
        If category.Records Is Nothing OrElse category.Records.Count = 0 Then
            cateState = ContentSyncStates.Unknow
        Else
            Dim stateList As New List(Of ContentSyncStates)()
            For Each record As CvdbRecordWithChapter In category.Records
                Dim cvNode = CType(ContentNodeMap(record), RecordTreeNode)
                If record.Synchronized Then
                    stateList.Add(ContentSyncStates.All)
                    ' The node is written only when its state differs, which avoids repainting its
                    ' image needlessly.
                    If cvNode.SyncState <> ContentSyncStates.All Then
                        cvNode.SyncState = ContentSyncStates.All
                    End If
                Else
                    stateList.Add(ContentSyncStates.None)
                    If cvNode.SyncState <> ContentSyncStates.None Then
                        cvNode.SyncState = ContentSyncStates.None
                    End If
                End If
            Next
            cateState = GetListSyncStatus(stateList)
        End If
        Return cateState
    End Function

End Class
End Namespace
