' Adds to the subtitle editing form one label and three text boxes as WithEvents fields. It also
' declares enumerations for the edited time field, the edit mode and a subtitle item's conflict
' state, plus delegate types for callbacks and for progress and state-change events.
Partial Class ElvaRiaSubtitleEditForm
    Inherits System.Windows.Forms.Form

    Private WithEvents lblPlayerPanelTopMargin As Label

    Private WithEvents txtGrbMovieDetailsVideo As TextBox
    Private WithEvents txtGrbMovieDetailsChapter As TextBox
    Private WithEvents txtGrbMovieDetailsCate As TextBox

    ''' <summary>
    ''' The values 1, 2 and 4 are single distinct bits, unlike sequential numbering.
    ''' </summary>
    Private Enum EditField As Integer
        Unknown = 0
        CurrentTime = 1
        StartTime = 2
        EndTime = 4
    End Enum

    Private Enum EditMode As Integer
        Normal = 0
        Add = 1
        Edit = 2
    End Enum

    Private Delegate Sub ProcedureDelegate()
    Private Delegate Sub ProcedureWithParaDelegate(ByVal sender As Object, ByVal value As Object)
    Friend Delegate Sub ProcessProgressChangedEventHandler(ByVal sender As Object, ByVal e As ElvaRiaPackageUtil.CvEventArgs)
    Friend Delegate Sub StateChangedEventHandler(ByVal sender As Object, ByVal e As ElvaRiaPackageUtil.CvEventArgs)

    Private Enum SubtitleItemState As Integer
        Unknown = 0
        Normal = 1
        Conflict = 2
    End Enum
End Class
