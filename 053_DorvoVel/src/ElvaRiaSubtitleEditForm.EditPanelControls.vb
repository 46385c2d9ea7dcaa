' Declares the edit form's labels, buttons, text and grid controls, menu items, status labels and
' a VideoDetailPanel as private WithEvents fields on a Form subclass. Each field stays Nothing
' until a control is assigned to it. Only then can procedures with a Handles clause naming that
' field receive its events.
Partial Class ElvaRiaSubtitleEditForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Because these fields are WithEvents, assigning a new object to one moves every Handles-bound
    ''' handler from the old object to the new one, and assigning Nothing detaches them.
    ''' </summary>
    Private WithEvents lblCurrentTime As System.Windows.Forms.Label
    Private WithEvents btnSaveEdit As System.Windows.Forms.Button
    Private WithEvents btnCancelEdit As System.Windows.Forms.Button
    Private WithEvents txtSubtitleText As System.Windows.Forms.RichTextBox
    Private WithEvents dgvSubtitleItem As System.Windows.Forms.DataGridView
    Private WithEvents btnNxtConflict As System.Windows.Forms.Button
    Private WithEvents btnStopPlayingSelectedSection As System.Windows.Forms.Button
    Private WithEvents chkRepeatPlaybackSelectedSection As System.Windows.Forms.CheckBox
    Private WithEvents btnPreConflict As System.Windows.Forms.Button
    Private WithEvents lblNumOfConflicts As System.Windows.Forms.Label
    Private WithEvents grbPlayerAndData As System.Windows.Forms.GroupBox
    Private WithEvents grbSubtitleEdit As System.Windows.Forms.GroupBox
    Private WithEvents lblGrbStartTimeTitle As System.Windows.Forms.Label
    Private WithEvents lblGrbEndTimeTitle As System.Windows.Forms.Label
    ''' <summary>
    ''' These two time fields are LinkLabels, not plain Labels, so they can raise LinkClicked as
    ''' well as Click, unlike the plain Label title fields above them.
    ''' </summary>
    Private WithEvents lblGrbStartTimeEdit As System.Windows.Forms.LinkLabel
    Private WithEvents lblGrbEndTimeEdit As System.Windows.Forms.LinkLabel
    Private WithEvents miFileRecentOpenedMovieFiles As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents miFileClearRecentOpenedMovies As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents miFileNoMovieRecentOpened As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents miFileSepRecentOpenedMovie As System.Windows.Forms.ToolStripSeparator
    Private WithEvents miOptionSepNewItem As System.Windows.Forms.ToolStripSeparator
    Private WithEvents miOptionResetAllSettings As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents miOptionAdjustPlaybackSpeed As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents miOptionSepPlayback As System.Windows.Forms.ToolStripSeparator
    Private WithEvents cmsSubtitleItemUpdateTimeWithCurrent As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents cmsSubtitleItemSepUpdateTime As System.Windows.Forms.ToolStripSeparator
    Private WithEvents cmbPlaybackSpeed As System.Windows.Forms.ComboBox
    Private WithEvents lblPlaybackSpeedTitle As System.Windows.Forms.Label
    Private WithEvents lblPlaybackSpeedPercentageSign As System.Windows.Forms.Label
    Private WithEvents miOptionAdjustNavigationSpeed As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' An ImageList is a component rather than a control, so it is never drawn itself; it only
    ''' holds images that other controls look up by index or key.
    ''' </summary>
    Private WithEvents imgEditMode As System.Windows.Forms.ImageList
    Private WithEvents ptbEditMode As System.Windows.Forms.PictureBox
    ''' <summary>
    ''' These three are ToolStripStatusLabel items, so they exist only as entries inside a strip and
    ''' cannot be placed on the form directly.
    ''' </summary>
    Private WithEvents lblStatusBarMessage As System.Windows.Forms.ToolStripStatusLabel
    Private WithEvents lblStatusBarImage As System.Windows.Forms.ToolStripStatusLabel
    Private WithEvents lblStatusBarActivityIndicator As System.Windows.Forms.ToolStripStatusLabel
    Private WithEvents miFilePreferenceOption As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents miFileSepFilePreference As System.Windows.Forms.ToolStripSeparator
    Private WithEvents pnlStartTime As System.Windows.Forms.Panel
    Private WithEvents pnlEndTime As System.Windows.Forms.Panel
    ''' <summary>
    ''' Also a LinkLabel, so it can raise LinkClicked.
    ''' </summary>
    Private WithEvents lblUndoChanged As System.Windows.Forms.LinkLabel
    Private WithEvents miFileRecoverAutoSaveData As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents miFileNewSubtitleFile As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' Declared with the VideoDetailPanel type, so WithEvents exposes that type's own events as
    ''' well as any it inherits.
    ''' </summary>
    Private WithEvents pnlVideoDetails As VideoDetailPanel
End Class
