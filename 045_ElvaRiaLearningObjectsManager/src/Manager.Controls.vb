' Declares the controls of the Manager form as private WithEvents fields. By name, they group into
' overview, details, search, downloads, local-source and BELTS server tabs inside one tab control.
' Because each field is WithEvents, methods elsewhere in the class can bind to its events with
' Handles clauses, and that binding follows whatever instance the field currently holds. Two
' Windows Forms timers, a download-list context menu with retry, pause, resume and cancel items,
' and two image lists complete the set. These lines only declare the fields, so each stays Nothing
' until something assigns a control to it.
Partial Public Class Manager
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' Assigning a new control to any of these fields moves its Handles-bound handlers from the old
    ''' instance to the new one, and while a field is Nothing those handlers receive no events. A
    ''' control should therefore be replaced through its field, not behind it.
    ''' </summary>
    Private WithEvents tvObjects As System.Windows.Forms.TreeView
    Private WithEvents beltsServerAddressTextBox As System.Windows.Forms.TextBox
    Private WithEvents localSourceProgress As System.Windows.Forms.Label
    Private WithEvents transferRateLabel As System.Windows.Forms.Label
    Private WithEvents localSourceLabel As System.Windows.Forms.Label
    Private WithEvents passwordTextBox As System.Windows.Forms.TextBox
    Private WithEvents passwordLabel As System.Windows.Forms.Label
    Private WithEvents usernameTextBox As System.Windows.Forms.TextBox
    Private WithEvents usernameLabel As System.Windows.Forms.Label
    Private WithEvents searchBELTSButton As System.Windows.Forms.Button
    Private WithEvents beltsServerLabel As System.Windows.Forms.Label
    Private WithEvents tabBELTS As System.Windows.Forms.TabPage
    Private WithEvents tabLocal As System.Windows.Forms.TabPage
    Private WithEvents miNewFolder As System.Windows.Forms.MenuItem
    Private WithEvents miRemoveFolder As System.Windows.Forms.MenuItem
    Private WithEvents miRemoveLO As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' Tree and list items pick icons by index into an ImageList, so the order in which images are
    ''' added decides which icon each index shows.
    ''' </summary>
    Private WithEvents treeIconList As System.Windows.Forms.ImageList
    Private WithEvents statusIconList As System.Windows.Forms.ImageList

    ''' <summary>
    ''' A Windows Forms timer raises Tick on the thread that owns the form, so its handler can
    ''' update controls directly. A long-running handler also stalls the user interface until it
    ''' returns.
    ''' </summary>
    Private WithEvents tmrGUIUpdate As System.Windows.Forms.Timer


    Private WithEvents AssignButton As System.Windows.Forms.Button
    Private WithEvents tvCVCategories As System.Windows.Forms.TreeView


    ''' <summary>
    ''' Each of the four menu items below has its own field, so each Click can be bound to its own
    ''' handler.
    ''' </summary>
    Private WithEvents cmnuDownloadList As System.Windows.Forms.ContextMenu
    Private WithEvents miRetry As System.Windows.Forms.MenuItem
    Private WithEvents miPause As System.Windows.Forms.MenuItem
    Private WithEvents miResume As System.Windows.Forms.MenuItem
    Private WithEvents miCancel As System.Windows.Forms.MenuItem

    Private WithEvents txtLocalSource As System.Windows.Forms.TextBox
    Private WithEvents btnLocalBrowse As System.Windows.Forms.Button
    Private WithEvents btnLocalLoad As System.Windows.Forms.Button
    ''' <summary>
    ''' This is a second, independent timer of the same type, and its Tick follows the same thread
    ''' rule as that of tmrGUIUpdate.
    ''' </summary>
    Private WithEvents Timer1 As System.Windows.Forms.Timer
    Private WithEvents Label4 As System.Windows.Forms.Label
    Private WithEvents Label5 As System.Windows.Forms.Label
    Private WithEvents Label6 As System.Windows.Forms.Label
    Private WithEvents Label8 As System.Windows.Forms.Label
    Private WithEvents Label9 As System.Windows.Forms.Label
    Private WithEvents Label11 As System.Windows.Forms.Label
    Private WithEvents txtProducer As System.Windows.Forms.TextBox
    Private WithEvents txtCatalogue As System.Windows.Forms.TextBox
    Private WithEvents txtSubCategories As System.Windows.Forms.TextBox
    Private WithEvents txtTags As System.Windows.Forms.TextBox
    Private WithEvents txtLoraxID As System.Windows.Forms.TextBox
    Private WithEvents txtDescription As System.Windows.Forms.TextBox
    Private WithEvents txtVersionDate As System.Windows.Forms.TextBox
    Private WithEvents txtVersionID As System.Windows.Forms.TextBox
    Private WithEvents txtCategory As System.Windows.Forms.TextBox
    Private WithEvents tbcManager As System.Windows.Forms.TabControl
    Private WithEvents tabOverview As System.Windows.Forms.TabPage
    Private WithEvents tabDetails As System.Windows.Forms.TabPage
    Private WithEvents tabSearch As System.Windows.Forms.TabPage
    Private WithEvents tabDownloads As System.Windows.Forms.TabPage
    Private WithEvents gpbxDownload As System.Windows.Forms.GroupBox
    Private WithEvents Panel1 As System.Windows.Forms.Panel
    Private WithEvents Label3 As System.Windows.Forms.Label
    ''' <summary>
    ''' The timeout is entered as free text, so any numeric use of it has to parse the string and
    ''' deal with empty or non-numeric input.
    ''' </summary>
    Private WithEvents txtTimeOut As System.Windows.Forms.TextBox
    Private WithEvents Label2 As System.Windows.Forms.Label
    Private WithEvents btnDownload As System.Windows.Forms.Button
    Private WithEvents lvDownloads As System.Windows.Forms.ListView
    Private WithEvents llblMoreDetails As System.Windows.Forms.LinkLabel
    ''' <summary>
    ''' Setting Value outside the range from Minimum to Maximum throws ArgumentOutOfRangeException,
    ''' so any computed progress has to stay within that range.
    ''' </summary>
    Private WithEvents prgDownload As System.Windows.Forms.ProgressBar
    Private WithEvents lblDownloadStatus As System.Windows.Forms.Label
    ''' <summary>
    ''' Column position comes from the order in which headers are added to a list view's Columns,
    ''' not from the numbers in these names. Subitem indexes follow that position.
    ''' </summary>
    Private WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Private WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Private WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
    Private WithEvents ColumnHeader9 As System.Windows.Forms.ColumnHeader
    Private WithEvents ColumnHeader8 As System.Windows.Forms.ColumnHeader
    Private WithEvents ColumnHeader5 As System.Windows.Forms.ColumnHeader
    Private WithEvents ColumnHeader11 As System.Windows.Forms.ColumnHeader
    Private WithEvents ColumnHeader6 As System.Windows.Forms.ColumnHeader
    Private WithEvents ColumnHeader4 As System.Windows.Forms.ColumnHeader
    Private WithEvents ColumnHeader7 As System.Windows.Forms.ColumnHeader
    Private WithEvents ColumnHeader10 As System.Windows.Forms.ColumnHeader
    Private WithEvents ggpbxLOManage As System.Windows.Forms.GroupBox
    Private WithEvents ID As System.Windows.Forms.ColumnHeader
    Private WithEvents Title As System.Windows.Forms.ColumnHeader
    Private WithEvents btnSearch As System.Windows.Forms.Button
    Private WithEvents txtSearch As System.Windows.Forms.TextBox
    Private WithEvents lvSearch As System.Windows.Forms.ListView
    Private WithEvents Tags As System.Windows.Forms.ColumnHeader
    ''' <summary>
    ''' Each check box keeps its own Checked state, so any combination of them, including none, can
    ''' be set at once.
    ''' </summary>
    Private WithEvents chkTitle As System.Windows.Forms.CheckBox
    Private WithEvents chkDescription As System.Windows.Forms.CheckBox
    Private WithEvents chkLoraxID As System.Windows.Forms.CheckBox
    Private WithEvents Label13 As System.Windows.Forms.Label
    Private WithEvents chkCategories As System.Windows.Forms.CheckBox

#End Region


End Class
