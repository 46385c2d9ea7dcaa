''' <summary>
''' A view of the media being edited. <see cref="MediaEditController.AddListener"/> sets its
''' Controller and passes it every model and selection change.
''' </summary>
Public Interface IMediaEditListener
    Property Controller() As MediaEditController

    Sub HandleChapterAdded(ByVal e As MediaChapterEventArgs)
    Sub HandleChapterChanged(ByVal e As MediaChapterEventArgs)
    Sub HandleChapterRemoved(ByVal e As MediaChapterEventArgs)
    Sub HandleMediaInfoChanged(ByVal e As MediaInfoEventArgs)
    Sub HandleMediaInfoLoaded(ByVal e As MediaInfoEventArgs)
    Sub HandleSelectionChanged(ByVal e As EventArgs)

    Sub Refresh()
    Sub SuspendLayout()
    Sub ResumeLayout()
End Interface
