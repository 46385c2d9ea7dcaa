' Declares the form's chapter-editing controls, three menu items and three panels, as fields of
' the class.
Imports ElvaRia.Base.Logger
Imports ElvaRia.Components.CommonFolder
Imports ElvaRia.Components.MediaEditor
Imports ElvaRia.Upload.History

Partial Public Class VideoEditFormForDirectShow
    Inherits System.Windows.Forms.Form

#Region "Variables Related to Chapter Manipulation"

    ''' <summary>
    ''' WithEvents lets Handles clauses bind to these controls, and reassigning a field moves those
    ''' handlers to the new object.
    ''' </summary>
    Private WithEvents RenameMenuItem As System.Windows.Forms.MenuItem
    Private WithEvents AutoSegMenuItem As System.Windows.Forms.MenuItem
    Private WithEvents MergeMenuItem As System.Windows.Forms.MenuItem
    Private WithEvents pnlListEdit As System.Windows.Forms.FlowLayoutPanel
    Private WithEvents pnlAutoSegment As System.Windows.Forms.Panel
    Private WithEvents pnlMerge As System.Windows.Forms.Panel

#End Region

End Class
