' Represents one record in the library sync tree as a node whose Tag holds a
' CvdbRecordWithChapter. UpdateSyncState sets the node's state to All or None from the record's
' Synchronized flag, then asks the parent category node to recompute its own state.
' UpdateNodeImage picks an audio or video icon from a given state and the record's package type.
' GetInverseSyncState gives the opposite of the current state.
Option Strict On
Option Explicit On
Option Infer Off

Namespace LibrarySyncTree
Friend Class RecordTreeNode
    Inherits ContentTreeNode

    Public ReadOnly Property RecordInfo() As CvdbRecordWithChapter
        Get
            ' CType throws if Tag holds any other type, and gives Nothing when Tag is Nothing.
            ' UpdateNodeImage allows for a missing record, but UpdateSyncState needs one.
            Return CType(Tag, CvdbRecordWithChapter)
        End Get
    End Property

    Public Sub New()

    End Sub

    Public Overrides Function GetInverseSyncState() As ContentSyncStates
        Dim inverseState As ContentSyncStates = ContentSyncStates.All

        ' Any state other than All, including a partial or unknown one, inverts to All.
        If SyncState = ContentSyncStates.All Then
            inverseState = ContentSyncStates.None
        Else
            inverseState = ContentSyncStates.All
        End If

        Return inverseState
    End Function

    Public Overrides Sub UpdateSyncState()
        Dim newsync As ContentSyncStates = ContentSyncStates.Unknow
        If RecordInfo.Synchronized Then
            newsync = ContentSyncStates.All
        Else
            newsync = ContentSyncStates.None
        End If

        SyncState = newsync
        ' The parent must be a CategoryTreeNode or absent, since any other node type as parent
        ' makes CType throw.
        UpdateParentCategoryNodeState(CType(Parent, CategoryTreeNode))
    End Sub

    Protected Overrides Sub UpdateNodeImage(ByVal newContentSyncState As ContentSyncStates)
        Dim newNodeImageIndex As Integer = 0
        Dim ri As CvdbRecordWithChapter

        ri = Me.RecordInfo
        If newContentSyncState = ContentSyncStates.All Then
            ' Under All, a missing or synchronized record gets a synced icon. A record that is
            ' present but not synchronized gets the desynced video icon, whatever its package
            ' type. For example, a synchronized Presentation record gets SYNC_AUDIO_IMAGE_INDEX.
            If ri Is Nothing OrElse ri.Synchronized Then
                If ri IsNot Nothing AndAlso ri.Package_Type = ElvaRiaPackageUtil.ClkPackage.ObjectType.Presentation Then
                    newNodeImageIndex = LibraryTreeView.SYNC_AUDIO_IMAGE_INDEX
                Else
                    newNodeImageIndex = LibraryTreeView.SYNC_VIDEO_IMAGE_INDEX
                End If
            Else
                newNodeImageIndex = LibraryTreeView.DESYNC_VIDEO_IMAGE_INDEX
            End If
        ElseIf newContentSyncState = ContentSyncStates.None Then
            ' Presentation records use the audio icons. Every other package type, and a missing
            ' record, use the video icons.
            If ri IsNot Nothing AndAlso ri.Package_Type = ElvaRiaPackageUtil.ClkPackage.ObjectType.Presentation Then
                newNodeImageIndex = LibraryTreeView.DESYNC_AUDIO_IMAGE_INDEX
            Else
                newNodeImageIndex = LibraryTreeView.DESYNC_VIDEO_IMAGE_INDEX
            End If
        Else

            ' Any other state, such as a partial one, shows a synced icon. So only None, or an
            ' unsynchronized record under All, shows a desynced icon.
            If ri IsNot Nothing AndAlso ri.Package_Type = ElvaRiaPackageUtil.ClkPackage.ObjectType.Presentation Then
                newNodeImageIndex = LibraryTreeView.SYNC_AUDIO_IMAGE_INDEX
            Else
                newNodeImageIndex = LibraryTreeView.SYNC_VIDEO_IMAGE_INDEX
            End If
        End If

        ' Setting both indexes keeps the icon the same when the node is selected.
        Me.ImageIndex = newNodeImageIndex
        Me.SelectedImageIndex = newNodeImageIndex
    End Sub
End Class
End Namespace
