' Declares the access manager form's controls as private WithEvents fields that every partial part
' of the class shares. Because each field is WithEvents, handlers elsewhere in the class can
' attach through Handles clauses, and assigning a different control to a field moves those
' handlers onto the new control. The fields are only declared here, so each stays Nothing until it
' is assigned, and reading a member through it before then raises a NullReferenceException. Option
' Strict Off lets this file use late binding and implicit narrowing conversions.
Option Strict Off
Option Explicit On

Imports System.DirectoryServices
Imports Microsoft.VisualBasic
Imports System.Windows.Forms
Imports System.Security

Partial Public Class AccessManagerForm
    Inherits System.Windows.Forms.Form


    Private WithEvents Label2 As System.Windows.Forms.Label
    Private WithEvents Label7 As System.Windows.Forms.Label
    ''' <summary>
    ''' A TreeView keeps its items as nested nodes, so code that fills it adds TreeNode objects to
    ''' its Nodes collection or to a parent node's Nodes collection.
    ''' </summary>
    Private WithEvents elvariaCategoriesView As System.Windows.Forms.TreeView
    Private WithEvents Yes As System.Windows.Forms.Label
    ''' <summary>
    ''' These two ListView fields are separate controls, and a ListViewItem can belong to only one
    ''' ListView at a time. To move an item between them, remove it from one Items collection before
    ''' adding it to the other.
    ''' </summary>
    Private WithEvents accessDeniedListView As System.Windows.Forms.ListView
    Private WithEvents accessAllowedListView As System.Windows.Forms.ListView
    ''' <summary>
    ''' The GradientLabel fields here and below come from ElvaRia.CvControls, so the form compiles
    ''' only with that assembly referenced.
    ''' </summary>
    Private WithEvents elvariaGroupLabel As ElvaRia.CvControls.GradientLabel
    Private WithEvents ldapGroupLabel As ElvaRia.CvControls.GradientLabel
    Private WithEvents GradientLabel1 As ElvaRia.CvControls.GradientLabel
    Private WithEvents GradientLabel2 As ElvaRia.CvControls.GradientLabel
    Private WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    ''' <summary>
    ''' LDAPConfiguration, ElvaRiaGroupConfiguration, LDAPTools and VideoRatingConfiguration are
    ''' TabPage fields, and each one appears only after it is added to a TabControl's TabPages
    ''' collection. Their order in that collection sets the order of the tabs.
    ''' </summary>
    Private WithEvents LDAPConfiguration As System.Windows.Forms.TabPage
    Private WithEvents ElvaRiaGroupConfiguration As System.Windows.Forms.TabPage
    Private WithEvents Label3 As System.Windows.Forms.Label
    Private WithEvents Label4 As System.Windows.Forms.Label
    Private WithEvents Label5 As System.Windows.Forms.Label
    Private WithEvents Label6 As System.Windows.Forms.Label
    Private WithEvents Label9 As System.Windows.Forms.Label
    Private WithEvents Label10 As System.Windows.Forms.Label
    Private WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Private WithEvents Label11 As System.Windows.Forms.Label
    Private WithEvents Label12 As System.Windows.Forms.Label
    Private WithEvents Label14 As System.Windows.Forms.Label
    Private WithEvents Label15 As System.Windows.Forms.Label
    Private WithEvents Label16 As System.Windows.Forms.Label
    Private WithEvents Label17 As System.Windows.Forms.Label
    Private WithEvents cn_mapped_textbox As System.Windows.Forms.TextBox
    Private WithEvents member_mapped_textbox As System.Windows.Forms.TextBox
    Private WithEvents memberOf_mapped_textbox As System.Windows.Forms.TextBox
    Private WithEvents samAccountName_mapped_textbox As System.Windows.Forms.TextBox
    Private WithEvents saveProfileButton As System.Windows.Forms.Button
    Private WithEvents newProfileButton As System.Windows.Forms.Button
    Private WithEvents tabControl As System.Windows.Forms.TabControl
    Private WithEvents profileTextBox As System.Windows.Forms.TextBox
    Private WithEvents editButton As System.Windows.Forms.Button
    Private WithEvents Label8 As System.Windows.Forms.Label
    Private WithEvents LDAPTools As System.Windows.Forms.TabPage
    Private WithEvents deleteButton As System.Windows.Forms.Button
    Private WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Private WithEvents setDefaultButton As System.Windows.Forms.Button
    Private WithEvents saveButton As System.Windows.Forms.Button
    Private WithEvents GroupBox6 As System.Windows.Forms.GroupBox
    Private WithEvents Label21 As System.Windows.Forms.Label
    Private WithEvents Label22 As System.Windows.Forms.Label
    Private WithEvents userFilterStringLabel As System.Windows.Forms.Label
    Private WithEvents groupFilterStringTextBox As System.Windows.Forms.TextBox
    Private WithEvents userFilterStringBox As System.Windows.Forms.TextBox
    Private WithEvents groupFilterStringLabel As System.Windows.Forms.Label
    Private WithEvents GroupBox7 As System.Windows.Forms.GroupBox
    Private WithEvents Label19 As System.Windows.Forms.Label
    Private WithEvents Label20 As System.Windows.Forms.Label
    Private WithEvents GradientLabel3 As ElvaRia.CvControls.GradientLabel
    Private WithEvents GradientLabel4 As ElvaRia.CvControls.GradientLabel
    Private WithEvents GroupBox8 As System.Windows.Forms.GroupBox
    Private WithEvents Label23 As System.Windows.Forms.Label
    Private WithEvents VideoRatingConfiguration As System.Windows.Forms.TabPage
    ''' <summary>
    ''' A ColumnHeader shows only after it is added to a ListView's Columns collection, and in
    ''' Details view its index there decides which subitem text it heads.
    ''' </summary>
    Private WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
End Class
