Partial Class AccessManagerForm
    Inherits System.Windows.Forms.Form

    Private WithEvents videoRatingAccessDeniedListView As System.Windows.Forms.ListView
    Private WithEvents videoRatingAccessAllowedListView As System.Windows.Forms.ListView
    Private WithEvents ratingListView As System.Windows.Forms.ListView
    Private WithEvents LessonConfiguration As System.Windows.Forms.TabPage
    Private WithEvents GradientLabel5 As ElvaRia.CvControls.GradientLabel
    Private WithEvents GradientLabel6 As ElvaRia.CvControls.GradientLabel
    Private WithEvents GroupBox9 As System.Windows.Forms.GroupBox
    Private WithEvents Label24 As System.Windows.Forms.Label
    Private WithEvents Label25 As System.Windows.Forms.Label
    Private WithEvents lessonAccessAllowedListView As System.Windows.Forms.ListView
    Private WithEvents lessonAccessDeniedListView As System.Windows.Forms.ListView
    Private WithEvents LessonTreeView As System.Windows.Forms.TreeView
    Private WithEvents Label26 As System.Windows.Forms.Label
    Private WithEvents Label28 As System.Windows.Forms.Label
    Private WithEvents ElvaRiaLibraryIconsList As System.Windows.Forms.ImageList
    Private WithEvents ElvaRiaGroupIconList As System.Windows.Forms.ImageList
    Private WithEvents RatingIconList As System.Windows.Forms.ImageList
    Private WithEvents LessonIconList As System.Windows.Forms.ImageList
    Private WithEvents Label29 As System.Windows.Forms.Label
    Private WithEvents Label30 As System.Windows.Forms.Label
    Private WithEvents Label31 As System.Windows.Forms.Label
    Private WithEvents diagnoseButton As System.Windows.Forms.Button
    Private WithEvents userFilterResult As System.Windows.Forms.Label
    Private WithEvents sAMAccountNameAttributeResult As System.Windows.Forms.Label
    Private WithEvents cnAttributeResult As System.Windows.Forms.Label
    Private WithEvents memberOfAttributeResult As System.Windows.Forms.Label
    Private WithEvents memberAttributeResult As System.Windows.Forms.Label
    Private WithEvents diagnosticsBox As System.Windows.Forms.GroupBox
    Private WithEvents ldapFilterTextBox As System.Windows.Forms.TextBox
    Private WithEvents cancelProfileButton As System.Windows.Forms.Button
    Private WithEvents userNameTextBox As System.Windows.Forms.TextBox
    Private WithEvents HostComboBox As System.Windows.Forms.ComboBox
    Private WithEvents AddHostButton As System.Windows.Forms.Button
    Private WithEvents EditHostButton As System.Windows.Forms.Button
    Private WithEvents RemoveHostButton As System.Windows.Forms.Button
    Private WithEvents HostResultListView As System.Windows.Forms.ListView
    Private WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Private WithEvents ldapGroupsTreeView As TreeViewMS.TreeViewMS
    Private WithEvents LDAPEnableBtn As System.Windows.Forms.Button
    Private WithEvents eDirectoryRadioBtn As System.Windows.Forms.RadioButton
    Private WithEvents ActiveDirectoryRadioBtn As System.Windows.Forms.RadioButton
    Private WithEvents checkUserNameTextBox As System.Windows.Forms.TextBox
    Private WithEvents checkPermissionValueTextBox As System.Windows.Forms.TextBox
    Private WithEvents checkPermissionButton As System.Windows.Forms.Button
    Private WithEvents UKRatingIconList As System.Windows.Forms.ImageList
    Private WithEvents NZRatingIconList As System.Windows.Forms.ImageList

End Class
