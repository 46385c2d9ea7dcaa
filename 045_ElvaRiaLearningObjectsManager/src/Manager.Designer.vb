Imports ElvaRia.CvControls

Partial Class Manager
    Inherits System.Windows.Forms.Form

    Private WithEvents chkTags As System.Windows.Forms.CheckBox
    Private WithEvents lblTitle As System.Windows.Forms.Label
    Private WithEvents btnDownloadNow As System.Windows.Forms.Button
    Private WithEvents Label1 As System.Windows.Forms.Label
    Private WithEvents txtLocalCache As System.Windows.Forms.TextBox
    Private WithEvents objectID As XPTable.Models.TextColumn
    Private WithEvents TextColumn1 As XPTable.Models.TextColumn
    Private WithEvents TextColumn2 As XPTable.Models.TextColumn
    Private WithEvents TableDownloadModel As XPTable.Models.TableModel
    Private WithEvents TableDownloads As XPTable.Models.Table
    Private WithEvents txtServerAddress As System.Windows.Forms.TextBox
    Private WithEvents lblserveraddress As System.Windows.Forms.Label
    Private WithEvents Panel2 As System.Windows.Forms.Panel
    Private WithEvents btnCancelDownload As System.Windows.Forms.Button
    Private WithEvents btnOKDownload As System.Windows.Forms.Button
    Private WithEvents tvDownload As System.Windows.Forms.TreeView
    Private WithEvents lblNodeSelection As System.Windows.Forms.Label
    Private WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Private WithEvents cmnuTvObjects As System.Windows.Forms.ContextMenu
    Private WithEvents miObjectDetails As System.Windows.Forms.MenuItem
    Private WithEvents miObjectDownload As System.Windows.Forms.MenuItem
    Private WithEvents lvCompleted As System.Windows.Forms.ListView
    Private WithEvents ColumnHeader12 As System.Windows.Forms.ColumnHeader
    Private WithEvents ColumnHeader13 As System.Windows.Forms.ColumnHeader
    Private WithEvents ColumnHeader14 As System.Windows.Forms.ColumnHeader
    Private WithEvents ColumnHeader15 As System.Windows.Forms.ColumnHeader
    Private WithEvents ColumnHeader16 As System.Windows.Forms.ColumnHeader
    Private WithEvents ColumnHeader17 As System.Windows.Forms.ColumnHeader
    Private WithEvents ColumnHeader18 As System.Windows.Forms.ColumnHeader
    Private WithEvents ColumnHeader19 As System.Windows.Forms.ColumnHeader
    Private WithEvents ColumnHeader20 As System.Windows.Forms.ColumnHeader
    Private WithEvents ColumnHeader21 As System.Windows.Forms.ColumnHeader
    Private WithEvents ColumnHeader22 As System.Windows.Forms.ColumnHeader
    Private WithEvents glLearningObjects As GradientLabel
    Private WithEvents glElvaRiaLibrary As GradientLabel
    Private WithEvents glSearchResults As GradientLabel
    Private WithEvents glElvaRiaLibraryDownload As GradientLabel
    Private WithEvents glCompletedList As GradientLabel
    Private WithEvents glDownloadList As GradientLabel
    Private WithEvents Category As System.Windows.Forms.ColumnHeader
    Private WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Private WithEvents lvElvaRiaCategories As System.Windows.Forms.ListView
    Private WithEvents categoryid As System.Windows.Forms.ColumnHeader
    Private WithEvents categoryname As System.Windows.Forms.ColumnHeader
    Private WithEvents lnkRefreshTreeView As System.Windows.Forms.LinkLabel
    Private WithEvents lblTags As System.Windows.Forms.Label
    Private WithEvents Panel3 As System.Windows.Forms.Panel
    Private WithEvents lblVersionDate As System.Windows.Forms.Label
    Private WithEvents lblElvaRiaCategories As System.Windows.Forms.Label
    Private WithEvents lblProducer As System.Windows.Forms.Label
    Private WithEvents cmnuCVCategories As System.Windows.Forms.ContextMenu
    Private WithEvents miDetails As System.Windows.Forms.MenuItem
    Private WithEvents muCancelDownload As System.Windows.Forms.MenuItem
    Private WithEvents chkAllSources As System.Windows.Forms.CheckBox
    Private WithEvents prgLocalProgress As System.Windows.Forms.ProgressBar
    Private WithEvents lblLocalStatus As System.Windows.Forms.Label
    Private WithEvents Label12 As System.Windows.Forms.Label
    Private WithEvents Label15 As System.Windows.Forms.Label
    Private WithEvents txtRetry As System.Windows.Forms.TextBox
End Class
