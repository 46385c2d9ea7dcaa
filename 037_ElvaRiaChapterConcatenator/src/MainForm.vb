' The main window of the chapter concatenator: it sets up shared state and a container of library,
' upload, media store, exchange, data and online API services, and it shows merge progress in its
' title bar and progress bar. Main refuses to start while another process with the same name runs,
' installs handlers that show any unhandled exception and then exit, and runs the form. The
' constructor sets up logging, reads the proxy settings, fills the container through
' InitializeServices, and creates the background control thread without starting it. It then
' forces the window handles of the form and the splash form into being. GetService answers lookups
' from that container. Proxy validation runs on a pool thread, and only its abort event reaches
' the user, who is offered the network settings page.
Imports System.Threading
Imports System.IO
Imports System.Net

Imports ElvaRia.Base.ElvaRiaSystem
Imports ElvaRia.Options
Imports ElvaRia.CvControls
Imports ElvaRia.Library
Imports ElvaRia.Library.Components.Client
Imports ElvaRia.Library.Api.Client
Imports ElvaRia.Components.MediaEditor
Imports ElvaRia.VideoEditor.Legacy.CvControls.Properties
Imports ElvaRia.VideoEditor.Legacy.VideoMerge
Imports ZalroNex
Imports CaptureAndConvert
Imports System.Reflection

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class MainForm
    Inherits System.Windows.Forms.Form
    Implements IServiceProvider, ElvaRia.Components.MediaEditor.IProgressMonitor
#Region "shared variables"
    ''' <summary>
    ''' Passed to GetLibraryChildForm when the network options page is opened after a failed proxy
    ''' validation.
    ''' </summary>
    Public Shared isLocalManager As Boolean = False
    Public Shared LocalCachePath As String = Nothing
    Public Shared AllowBinaryDataRemoval As Boolean = False
    Public Shared LocalCacheEnabled As Boolean = True

    Private Shared syncLocLog As New Object()
    Public Shared availableVideos As Integer = 0         ' director:available videos
    Public Shared availableAudioObjects As Integer = 0   'director:available audio objects
    Public Shared availableImageCollections As Integer = 0 'director:available images

    ''' <summary>
    ''' Stays Nothing until InitializeServices runs, and GetService checks for that.
    ''' </summary>
    Private services As System.ComponentModel.Design.ServiceContainer

    Public Event EventUserAbortMerge As EventHandler
    Public Shared Event EventMovePosition As EventHandler

#End Region

#Region "Properties"
    ''' <summary>
    ''' Written once in the constructor from OnlineUtility and read only through CurrentProxy.
    ''' </summary>
    Private Shared _currentProxy As IWebProxy = Nothing
    ''' <summary>
    ''' Backing field for Value, kept separate so the getter returns the last value set without
    ''' reading the progress bar back.
    ''' </summary>
    Private conversionProgress As Int32 = 0
    'Implement ElvaRia.Components.MediaEditor.IProgressMonitor
    Public Property Maximum As Int32 Implements IProgressMonitor.Maximum
    ''' <summary>
    ''' Minimum and Maximum are plain stored values, so prgProgress receives Value unchanged and the
    ''' caller must keep it within the bar's range.
    ''' </summary>
    Public Property Minimum As Int32 Implements IProgressMonitor.Minimum
    Public Property Value As Int32 Implements IProgressMonitor.Value
        Get
            Return conversionProgress
        End Get
        Set(ByVal value As Int32)
            conversionProgress = value

            ' The value is shown as given, and Minimum and Maximum are not consulted here. For
            ' example, 42 sets the title to "ElvaRia Chapter Concatenator - 42%".
            CvUiUtil.UpdateControlText(Me, String.Format("{0} - {1}%", "ElvaRia Chapter Concatenator", conversionProgress))

            CvUiUtil.UpdateControlValue(prgProgress, conversionProgress)
            ' Processes pending window messages, so the new title and bar are painted even while
            ' the caller keeps the UI thread busy. Pending clicks are handled here too, so other
            ' handlers can run inside this setter.
            Application.DoEvents()
        End Set
    End Property

    Private _kbArticle As String = "https://www.support.example/hc/en-us/articles/227132568"

    ''' <summary>
    ''' Set by the constructor, so the most recently constructed MainForm is the one that is
    ''' referenced.
    ''' </summary>
    Public Shared Property RootForm As MainForm

    Public Property InvalidVideos As New List(Of Int32)

    Public Shared ReadOnly Property CurrentProxy As IWebProxy
        Get
            Return _currentProxy
        End Get
    End Property

    Private contentNodeList As New Dictionary(Of String, TreeNode)

#End Region

#Region "Implement Abstract Function"
    Protected _controlThread As Threading.Thread
    ''' <summary>
    ''' Created unsignaled. As a manual-reset event, once Set it stays signaled for every waiter
    ''' until Reset is called.
    ''' </summary>
    Protected _queueEvent As New ManualResetEvent(False)

    Protected VideoBindingList As List(Of CVVideoBinding)

    Protected isStopped As Boolean = False
    Protected numberOfVideoMerged As Integer = 0
    Protected saveAsNew As Boolean = False
    Protected isWarningDisplayedToUsers As Boolean = False
#End Region

#Region "Controls"
    'Required by the Windows Form Designer

#End Region

#Region "IServiceProvider Members"

    ''' <summary>
    ''' Before InitializeServices has filled the container this returns Nothing for every type.
    ''' Afterwards the ServiceContainer checks its own entries first and then falls back to the
    ''' basic provider it was created with.
    ''' </summary>
    Public Function GetService(ByVal serviceType As System.Type) As Object Implements IServiceProvider.GetService
        If (services Is Nothing) Then
            Return Nothing
        Else
            Return services.GetService(serviceType)
        End If
    End Function

#End Region
#Region "MainForm Constructor"

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' The licence check's handlers and messages find the window through RootForm.
        RootForm = Me

        ' Log any general exception
        ElvaRiaPackageUtil.Log.LoggerManager(Of GeneralLogger).InitializeLogger()

        'Display busy cursor for time-consuming task. AKA Wait cursor!  
        OBLETRA.Utility.CV247Utility.Instance().InitBusyCursor()

        ' The proxy is read before InitializeServices, so CurrentProxy is available as soon as the
        ' services are built.
        _currentProxy = OnlineUtility.GetCurrentProxySettings()

        ' Initialize related services for libraryClient to store objects
        InitializeServices()

        ' Add any initialization after the InitializeComponent() call.
        _controlThread = CaptureAndConvert.Utilities.ThreadFactory.CreateThread(New ThreadStart(AddressOf ControlThreadStart))
        _controlThread.Name = "Video Merge control thread"
        ' As a background thread it does not keep the process alive once Application.Run returns.
        _controlThread.IsBackground = True

        ' The thread that starts/creates the form.
        Dim GUIThread As Threading.Thread = System.Threading.Thread.CurrentThread
        ' Naming the UI thread and the control thread tells them apart in logs and debuggers.
        GUIThread.Name = "MainGUI"

        ' Ensure that the window handle is created by referencing it.
        Dim ignore As IntPtr = Me.Handle
        ' Reading Handle creates the native window, so calls that need a handle, such as Invoke,
        ' can target the form and the splash form before either is shown.
        Dim ignore2 As IntPtr = CV247SpashForm.Instance().Handle

        CV247SpashForm.Instance().ParentForm = Me


        ' this code eliminates the flicker on resize of the DGV
        GetType(DataGridView).InvokeMember("DoubleBuffered", _
                                           BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.SetProperty, _
                                           Nothing, dgvVideos, New Object() {True})

        ' With auto-generation off, binding a list to dgvVideos adds no column for each public
        ' property of the items, so only the designer's columns appear.
        dgvVideos.AutoGenerateColumns = False

    End Sub
#End Region
#Region "Application map manage"
    ''' <summary>
    ''' Application main method
    ''' </summary>
    <STAThread()> _
    Public Shared Sub Main(ByVal cmdArgs() As String)

        ' The count includes this process, so more than one means another instance is running. For
        ' example, two earlier copies plus this one give 3, and this copy returns without creating
        ' the form.
        If Diagnostics.Process.GetProcessesByName(Diagnostics.Process.GetCurrentProcess.ProcessName).Length > 1 Then
            MsgBox("ElvaRia Chapter Concatenator is started already.", MsgBoxStyle.Information, "ElvaRia Chapter Concatenator")
            Return
        End If

        ' Add the event handler
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf MYExceptionHandler
        ' ThreadException covers exceptions raised in the UI message loop, and the AppDomain
        ' handler covers the rest. Both report the message and call Application.Exit.
        AddHandler Application.ThreadException, AddressOf MyThreadHandler

        'Application should exit or run last command for any reason.
        Application.Run(New MainForm())
    End Sub

    ' Create the UnhandledExceptionHandler method to display the exception encountered.
    Private Shared Sub MYExceptionHandler(ByVal sender As Object, _
      ByVal e As UnhandledExceptionEventArgs)

        MsgBox("ElvaRia Chapter Concatenator encountered an unexpected error!" & vbNewLine & _
             vbNewLine & String.Format("We are sorry for any inconvenience caused. Please close and restart the {0}.", "ElvaRia Chapter Concatenator") & vbNewLine & vbNewLine & "Error: " & e.ExceptionObject.Message, MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, "ElvaRia Chapter Concatenator")
        Application.Exit()
    End Sub

    ' Create the UnhandledExceptionHandler method to display the exception encountered.
    Private Shared Sub MyThreadHandler(ByVal sender As Object, _
      ByVal e As ThreadExceptionEventArgs)

        MsgBox("ElvaRia Chapter Concatenator encountered an unexpected error!" & vbNewLine & _
                vbNewLine & String.Format("We are sorry for any inconvenience caused. Please close and restart the {0}.", "ElvaRia Chapter Concatenator") & vbNewLine & vbNewLine & "Error: " & e.Exception.Message, _
         MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, _
         "ElvaRia Chapter Concatenator")
        Application.Exit()
    End Sub


#End Region
#Region "Before App started"

    Public Shared serverIP As String
    Public Shared DataPath As String
    Public Shared LibraryDatabasePath As String

    ''' <summary>
    ''' The paths come from CvNetEx. If reading them throws, the error is logged and the paths stay
    ''' Nothing, but every service below is still created with those Nothing paths.
    ''' </summary>
    Private Sub InitializeServices()

        Dim databaseFilePath As String = Nothing
        Dim binaryDataPath As String = Nothing
        Dim cachePath As String = Nothing

        'using ElvaRiaPackageUtil.CvNetEx requires reference ElvaRiaPackageUtil
        Try
            Using cvNetEx As New ElvaRiaPackageUtil.CvNetEx()
                databaseFilePath = cvNetEx.GetLibraryServerDatabasePath()
                binaryDataPath = cvNetEx.GetLibraryServerDataPath()
                cachePath = cvNetEx.GetLibraryServerLocalCachePath()
                ' An empty or missing cache path falls back to the binary data path, so local
                ' caching still has a directory whenever the data path is known.
                If String.IsNullOrEmpty(cachePath) Then
                    cachePath = binaryDataPath
                End If
            End Using
        Catch ex As Exception
            ElvaRiaPackageUtil.Log.LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{7DE0B227-52D9-4E07-BD56-F8054C15F5C9}")
        End Try

        Dim serviceProvider As System.ComponentModel.Design.ServiceContainer = ElvaRia.Library.Components.Client.ClientServiceProvider.CreateBasicService(Nothing)

        ' The basic provider is registered under a fixed key, so other library code can find it
        ' through LibraryServiceProviders. It also becomes the parent of services, which answers
        ' any type not added below.
        LibraryServiceProviders.AddServiceProvider("{D1ACA5EE-031C-41FD-99D4-7F83E547BEC1}", serviceProvider)


        ' Initialize object for library client form to reference it by key.
        services = New System.ComponentModel.Design.ServiceContainer(serviceProvider)

        ' Built-in services

        Dim cvCalculator = New ElvaRiaPackageUtil.CvCalculator()
        services.AddService(GetType(ElvaRiaPackageUtil.CvCalculator), cvCalculator)

        Dim cvCrypto = New ElvaRiaPackageUtil.CvCrypto()
        services.AddService(GetType(ElvaRiaPackageUtil.CvCrypto), cvCrypto)

        Dim cvTempFileController As New ElvaRiaPackageUtil.CvTempFileController(Path.GetTempPath(), "ElvaRia\ElvaRia Library\Desktop")
        services.AddService(GetType(ElvaRiaPackageUtil.CvTempFileController), cvTempFileController)

        ' Set up upload services

        Dim videoFileInfoManager As New ElvaRia.Upload.Components.Controller.Database.VideoFileInfoManager(services)
        ' This manager and several services after it receive the container itself. Anything they
        ' look up while being constructed can only find services registered above them, so the
        ' order of these registrations matters.
        services.AddService(GetType(ElvaRia.Upload.Components.Controller.Database.VideoFileInfoManager), videoFileInfoManager)

        Dim videoFileInfoController As New ElvaRia.Upload.Components.Controller.Files.VideoFileInfoController(services)
        services.AddService(GetType(ElvaRia.Upload.Components.Controller.Files.VideoFileInfoController), videoFileInfoController)

        Dim recordResolutionResolver As New ElvaRia.Upload.Components.Conversion.RecordResolutionResolver(services)
        services.AddService(GetType(ElvaRia.Upload.Components.Conversion.RecordResolutionResolver), recordResolutionResolver)

        Dim recordResolutionAnalyzer As New ElvaRia.Upload.Components.Conversion.RecordResolutionAnalyzer(services)
        services.AddService(GetType(ElvaRia.Upload.Components.Conversion.RecordResolutionAnalyzer), recordResolutionAnalyzer)

        Dim cvHomeUser As New ElvaRia.Upload.Components.CvHomeUser
        services.AddService(GetType(ElvaRia.Upload.Components.CvHomeUser), cvHomeUser)

        ' The calculator is built from the CvHomeUser instance just registered, so both share one
        ' user object.
        Dim cvHomeCalculator As New ElvaRia.Upload.Components.CvHomeCalculator(cvHomeUser)
        services.AddService(GetType(ElvaRia.Upload.Components.CvHomeCalculator), cvHomeCalculator)

        'The same proxy as Library user controls 
        Dim currentWebProxy As IWebProxy = cvHomeUser.Proxy

        ' The proxy registered here is CvHomeUser's, not _currentProxy. Components that resolve
        ' IWebProxy from the container and cvHomeAdmin use this same object.
        services.AddService(GetType(IWebProxy), currentWebProxy)

        ' Set up admin services
        Dim cvHomeAdmin As New ElvaRia.Upload.Components.Net.CvHomeAdmin
        cvHomeAdmin.Proxy = currentWebProxy
        services.AddService(GetType(ElvaRia.Upload.Components.Net.CvHomeAdmin), cvHomeAdmin)

        Dim recordSyncManager As New ElvaRia.Upload.Components.Controller.Database.RecordSyncManager(services)
        services.AddService(GetType(ElvaRia.Upload.Components.Controller.Database.RecordSyncManager), recordSyncManager)

        ' Set up MediaStore services
        Dim assetManager As ElvaRia.MediaStore.Components.IMediaStoreAssetManager = ElvaRia.MediaStore.Components.MediaStoreAssetManagerFactory.CreateManager(services, binaryDataPath)
        ' The asset manager, the shared manager and the exchange content manager all receive
        ' binaryDataPath, which is Nothing if CvNetEx failed above.
        services.AddService(GetType(ElvaRia.MediaStore.Components.IMediaStoreAssetManager), assetManager)

        Dim sharedManager As ElvaRia.MediaStore.Components.IMediaStoreSharedManager = ElvaRia.MediaStore.Components.MediaStoreSharedManagerFactory.CreateManager(services, binaryDataPath)
        services.AddService(GetType(ElvaRia.MediaStore.Components.IMediaStoreSharedManager), sharedManager)

        ' Set up Exchange services
        Dim contentManager As ElvaRia.Exchange.Components.IExchangeContentManager = ElvaRia.Exchange.Components.ExchangeContentManagerFactory.CreateLocalManager(services, binaryDataPath)
        services.AddService(GetType(ElvaRia.Exchange.Components.IExchangeContentManager), contentManager)

        ' Set up Data services
        Dim directDataSource As New ElvaRia.Data.Local.DirectLibraryDataSource(services) With { _
           .BinaryDirPath = binaryDataPath, _
           .DatabaseFilePath = databaseFilePath, _
           .LocalCacheDirPath = cachePath _
        }

        ' The data source gets the database file, the binary directory and the possibly
        ' substituted cache directory.
        services.AddService(GetType(ElvaRia.Data.Local.DirectLibraryDataSource), directDataSource)

        'Set up web services

        'Set up generic service client
        Dim oServiceClient As ElvaRia.Library.Api.Client.IOnlineApiClient = ElvaRia.Library.Api.Client.OnlineApiServiceClientFactory.CreateServiceClient(services)
        ' The API clients are created last, so every service above is already in the container
        ' when they are built from it.
        services.AddService(GetType(ElvaRia.Library.Api.Client.IOnlineApiClient), oServiceClient)

        Dim oCommonServiceClient As ElvaRia.Library.Api.Client.IOnlineCommonService = ElvaRia.Library.Api.Client.OnlineCommonServiceClientFactory.CreateServiceClient(services)
        services.AddService(GetType(ElvaRia.Library.Api.Client.IOnlineCommonService), oCommonServiceClient)

        'Set up webplayer service client
        Dim oWpServiceClient As ElvaRia.Library.Api.Client.IWebplayerApiClient = ElvaRia.Library.Api.Client.WebplayerApiServiceClientFactory.CreateServiceClient(services)
        services.AddService(GetType(ElvaRia.Library.Api.Client.IWebplayerApiClient), oWpServiceClient)

    End Sub

    Private Sub StartProxyValidation()
        ' Any failure while setting up validation is only written to the console, so the
        ' application continues without a proxy check.
        Try
            'Update the default test site with CV LMS server, we should support proxy with IP address
            ProxyValidator.DefaultTestSite = String.Format("http://{0}", Resources.LocalWebSite)

            ' DefaultTestSite is shared and is set before the validator is created, so this run
            ' tests against the local web site.
            Dim validator As ProxyValidator = New ProxyValidator()
            ' Add event listeners to get the result
            AddHandler validator.ProcessStarted, AddressOf ProxyValidator_ProcessStarted
            AddHandler validator.ProcessCompleted, AddressOf ProxyValidator_ProcessCompleted
            ' All three handlers are attached before the validator is queued, so no event raised
            ' by Run can be missed.
            AddHandler validator.ProcessAborted, AddressOf ProxyValidator_ProcessAborted

            'start a thread to handle the proxy validation
            Threading.ThreadPool.QueueUserWorkItem(AddressOf validator.Run)
        Catch ex As Exception
            'Do nothing for proxy validation
            Console.WriteLine(ex.ToString())
        End Try
    End Sub

    Private Sub ProxyValidator_ProcessStarted(sender As Object, e As EventArgs)
        Console.WriteLine("Proxy validation started")
    End Sub

    Private Sub ProxyValidator_ProcessCompleted(sender As Object, e As EventArgs)
        Console.WriteLine("Proxy validation completed.")
    End Sub

    Private Sub ProxyValidator_ProcessAborted(sender As Object, e As ProxyEventArgs)
        ' Only aborts caused by a WebException lead to a prompt; any other exception is written to
        ' the console only.
        Console.WriteLine("Proxy validation aborted. Error: {0}; Connection Status: {1}", e.Exception.ToString(), e.ConnectionStatus)

        If TypeOf e.Exception Is WebException Then
            Dim msg As String = e.Exception.Message
            ' A 407 status asks about the username and password, and any other status asks about
            ' the proxy server. In both cases the exception text comes first, followed by a blank
            ' line.
            If e.ConnectionStatus = HttpStatusCode.ProxyAuthenticationRequired Then
                msg = String.Format("{0}{1}{1}Would you like to update the username/password now?", e.Exception.Message.ToString, vbNewLine)
            Else
                msg = String.Format("{0}{1}{1}Would you like to update the proxy server settings now?", e.Exception.Message.ToString, vbNewLine)
            End If

            ' Only a Yes answer opens the configuration form on its "Network" page, with this form
            ' as the message owner.
            If CvUiUtil.ShowMessage(Me, _
                                    msg, _
                                    Me.Text, _
                                    MessageBoxButtons.YesNo, _
                                    MessageBoxIcon.Warning, _
                                    MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Yes Then
                ' Show config panel
                Dim configForm As ConfigurationOptionForm = GetLibraryChildForm(Of ConfigurationOptionForm)(Nothing, isLocalManager, "Network")
                ShowChildForm(configForm, True)
            End If
        End If
    End Sub

    Private Function IsLibraryProxyEnabled() As Boolean
        ' A new ZalroNexObjectEx is created on each call, so nothing is cached between checks.
        Dim ex As New ZalroNex.ZalroNexObjectEx()
        Return ex.IsLibraryProxyEnabled()
    End Function

#End Region

End Class
