Imports System
Imports System.Collections.Generic
Imports System.Diagnostics
Imports ElvaRiaPackageUtil.Log

''' -----------------------------------------------------------------------------
''' Project	 : ElvaRia.CvIO
''' Class	 : CvLog
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Concreate logger manager within the scope of ElvaRia.CvIO project.
''' </summary>
''' <remarks>
''' </remarks>
''' <history>
''' 	[Administrator]	4/6/2005	Created
''' </history>
''' -----------------------------------------------------------------------------
Public Class CvLog
    Inherits LoggerManager(Of CvLogger)

#Region " Construtor"

    ''' <summary>
    ''' Runs once, before CvLog is first used, and sets CategoryName to the project name.
    ''' </summary>
    Shared Sub New()
        CategoryName = "ElvaRia.CvIO"
    End Sub

#End Region

End Class 'END CLASS DEFINITION CvLog

''' -----------------------------------------------------------------------------
''' Project	 : ElvaRia.CvIO
''' Class	 : CvLogger
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' This class is the concrete implemetation of logger to log the command execution
''' trace within the scope of ElvaRia.CvIO.
''' </summary>
''' <remarks>
''' </remarks>
''' <history>
''' 	[Administrator]	4/6/2005	Created
''' </history>
''' -----------------------------------------------------------------------------
Public Class CvLogger
    Inherits LoggerBase

#Region " Construtor"
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        ' The parameterless constructor already calls InitializeAttributes, so the call below
        ' assigns the same values a second time. Adding the logger to the container makes
        ' disposing the container also dispose this logger.
        MyClass.New()
        If Not container Is Nothing Then
            container.Add(Me)
        End If
        Me.InitializeAttributes()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any private initialization after the InitializeComponent() call
        Me.InitializeAttributes()
    End Sub

    'Component overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            ' The base Dispose is in Finally so it still runs if disposing the components
            ' throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer.
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  Do not modify it
    ' using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

    Private Sub InitializeAttributes()
        ' The path is built from the application's base directory, not the current directory.
        ' For example, C:\App\ gives C:\App\Logs\ElvaRia.CvIO\, with a trailing separator.
        MyBase.DirectoryPath = System.IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "Logs\ElvaRia.CvIO\")
        MyBase.FilePrefix = "ElvaRia.CvIO"
    End Sub

#End Region

End Class 'END CLASS DEFINITION CvLogger
