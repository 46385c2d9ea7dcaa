Imports ElvaRia.CvControls
Imports XPTable.Models
Imports XPTable.Events
Imports System.Data.OleDb
Imports ElvaRia.Framework
Imports ElvaRia.Framework.Logging

Imports ElvaRia.LearningObject

Partial Public Class Manager
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Holds the single form instance. In this code it is assigned only in Main.
    ''' </summary>
    Private Shared frmMgr As Manager
    ''' <summary>
    ''' Set when a connection is established, and read to decide whether server actions are allowed.
    ''' </summary>
    Private blLoraxConnect As Boolean = False ' flag used to determine if we are connected
    Private blDownload As Boolean = False 'flag used to determine if download thread is current downloading or not
    ''' <summary>
    ''' A shutdown flag that long-running threads can check so they stop when the form closes.
    ''' </summary>
    Private blShutdown As Boolean = False
    Private blSearching As Boolean = False
    Private blLocalSearch As Boolean = False
    Private thdConnect As System.Threading.Thread 'thread used to for making connections 
    Private thdLocalSearch As System.Threading.Thread
    Private thdDownload As System.Threading.Thread 'thread used to download files
    Private strStatus As String
    ''' <summary>
    ''' Long holds byte totals past Integer's 2,147,483,647 limit, which is about 2 GB, so large
    ''' transfers do not overflow.
    ''' </summary>
    Private totalBytesRead As Long = 0
    Private TempLOFilesPath As String 'The Temporary directory for files currently being downloaded
    Private LibraryDataPath As String 'The Physical Path where .lo files are stored
    ''' <summary>
    ''' This directory is separate from LibraryDataPath, so package files and their indexes can live
    ''' in different places.
    ''' </summary>
    Private LibraryDatabasePath As String 'The Physicall Path where mdb and xml indexes that list .lo files are stored
    Private refreshTreeMarshall As refreshTree
    Private globalDataset As New DataSet
    ''' <summary>
    ''' The list of learning-object sources loaded from the server or a local folder.
    ''' </summary>
    Private sourceList As ObjectSourceList
    Private globalWebAddressCon As WebAddressDetails
    ''' <summary>
    ''' The queue of pending downloads tracked by the download thread.
    ''' </summary>
    Private downloadList As ObjectDownloadList
    Private loraxNode As CVTreeNode
    Private localNode As CVTreeNode
    ''' <summary>
    ''' The folder chosen for a local search. It is kept separately from the text box so the search
    ''' thread does not read the control.
    ''' </summary>
    Private LocalSearchSourceDir As String

    ''' <summary>
    ''' The three data adapters below share this connection to the library database.
    ''' </summary>
    Private con As OleDbConnection
    'Categories Data Adapter
    Private cmdDACategories As New OleDbDataAdapter
    'Videos Data Adapter
    Private cmdDAVideos As New OleDbDataAdapter
    'Picture Data Adapter
    Private cmdDALearningObjectFiles As New OleDbDataAdapter

    Private components As System.ComponentModel.IContainer

    Public Shared Sub Main() 'change to be static again
        ' Visual styles must be enabled before any control is created, so this precedes the
        ' constructor and its InitializeComponent call.
        Application.EnableVisualStyles()
        frmMgr = New Manager()
        ' Application.Run blocks on the message loop until this form closes, so Main returns only
        ' at shutdown.
        Application.Run(frmMgr)
    End Sub


    Public Sub New()
        InitializeComponent()
        ' LoadLibraryPaths sets the default paths. The two-argument constructor depends on this
        ' running before its own overrides.
        LoadLibraryPaths()
    End Sub

    ''' <summary>
    ''' Constructor to specify the library path parameters
    ''' </summary>
    ''' <param name="lpLibDataPath"></param>
    ''' <param name="lpLibDbPath"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal lpLibDataPath As String, ByVal lpLibDbPath As String)
        ' Me.New() must be the first statement here. It runs InitializeComponent and
        ' LoadLibraryPaths first, so the arguments below overwrite the loaded defaults and are
        ' never overwritten by them.
        Me.New()

        ' Only override defaults if they are actually specified here
        If lpLibDataPath.Trim.Length > 0 Then
            ' GetFullPath resolves a relative path against the process's current directory. For
            ' example, "lib" with a current directory of C:\App becomes C:\App\lib. It throws
            ' ArgumentException on invalid path characters.
            Me.LibraryDataPath = IO.Path.GetFullPath(lpLibDataPath)
        End If
        If lpLibDbPath.Trim.Length > 0 Then
            Me.LibraryDatabasePath = IO.Path.GetFullPath(lpLibDbPath)
        End If
    End Sub


    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Components are released only when disposing is True. On the finalizer path (disposing
        ' False) other managed objects may already be finalized, so they are left alone.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        ' The base class is always called, so the form's window handle is released on both paths.
        MyBase.Dispose(disposing)
    End Sub


    ''' <summary>
    ''' Declaring these WithEvents lets Handles clauses bind to them. Assigning a new object to one
    ''' of these fields moves its handlers to that object.
    ''' </summary>
    Private WithEvents tabLORAX As System.Windows.Forms.TabPage
    Private WithEvents sourceComboBox As System.Windows.Forms.ComboBox
    Private WithEvents sourceLabel As System.Windows.Forms.Label
    Private WithEvents ServerAddressLabel As System.Windows.Forms.Label
    Private WithEvents prgOverallProgress As System.Windows.Forms.ProgressBar
    Private WithEvents Label7 As System.Windows.Forms.Label
    Private WithEvents Label14 As System.Windows.Forms.Label
    Private WithEvents tbcSource As System.Windows.Forms.TabControl
    Private WithEvents ServerConfigGroup As System.Windows.Forms.GroupBox
    Private WithEvents localProgressBar As System.Windows.Forms.ProgressBar
    Private WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Private WithEvents lblStatus As System.Windows.Forms.Label
    Private WithEvents btnLoraxConnect As System.Windows.Forms.Button
    Private WithEvents txtServer As System.Windows.Forms.TextBox
    Private WithEvents prgLorax As System.Windows.Forms.ProgressBar
    Private WithEvents lblCompleted As System.Windows.Forms.Label
    Private WithEvents beltsFileProgress As System.Windows.Forms.Label

End Class
