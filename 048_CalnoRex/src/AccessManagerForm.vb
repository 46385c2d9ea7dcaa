' Holds part of a Windows form's state and its teardown: Dispose releases the designer's component
' container and then the database connection, before the base form does its own cleanup.
Imports System
Imports System.Data
Imports System.Threading
Imports System.Drawing
Imports System.Collections
Imports System.Windows.Forms
Imports System.DirectoryServices
Imports System.Linq

Imports ElvaRia.CvControls
Imports ElvaRia.Common
Imports ElvaRia.Components.MediaEditor
Imports ElvaRia.Res

Imports ElvaRiaPackageUtil

Partial Public Class AccessManagerForm
    Inherits System.Windows.Forms.Form

    'Standard Windows Form component
    Private components As System.ComponentModel.IContainer
    Private Const LIBRARY_SERIVCE_NAME As String = "ElvaRia Library Server"

    'Source of Truth database
    'For updating the source of truth database

    'Dataset for holding imported data from LDAP

    'context menu declaration for all groups
    Private memberOf_mapped As String
    Private sAMAccountName_mapped As String

    Private mappingDataset As DataSet

    Private isEditingProfile As Boolean

    Private refreshCategoryThread, refreshLessonThread As Thread

    Private selectedAccessNode As AccessGroupNode

    Private ldapServerTextCheck, userNameTextCheck, passwordTextCheck As String

    ''' <summary>
    ''' Managed resources are released only when disposing is True, which is an explicit Dispose
    ''' call rather than finalization.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then

            If Not (components Is Nothing) Then
                components.Dispose()
            End If

            ' An exception from dbConn.Dispose is caught and ignored, so a faulty connection
            ' cannot stop the base disposal below.
            Try
                If Not (dbConn Is Nothing) Then
                    dbConn.Dispose()
                End If
            Catch
            End Try
        End If
        ' This runs whether disposing is True or False, so the base form always gets its cleanup.
        MyBase.Dispose(disposing)
    End Sub

#Region " Windows Form Designer generated code "

    Private WithEvents ldapServerLabel As System.Windows.Forms.Label
    Private WithEvents Label1 As System.Windows.Forms.Label
    Private WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Private WithEvents GroupBox2 As System.Windows.Forms.GroupBox
#End Region

End Class
