' Starts the manager application. It initializes the manager logger, points both component loggers
' at it, and applies remoting settings from the application's config file. It then runs
' SyncManagerForm until the form closes, closes the logger and returns 0.
Imports ElvaRia.Upload.Manager.Controller
Imports ElvaRiaPackageUtil
Imports ElvaRiaPackageUtil.Log
Imports ElvaRia.Upload.Components
Imports System.Runtime.Remoting
Imports System.Windows.Forms

Public Class Driver

    <STAThread()> _
    Public Shared Function Main(ByVal args As String()) As Integer
        LoggerManager(Of ManagerLogger).InitializeLogger()

        LoggerManager(Of ElvaRia.Upload.Components.CvLogger).Logger = LoggerManager(Of ManagerLogger).Logger
        LoggerManager(Of ElvaRiaPackageUtil.CvLogger).Logger = LoggerManager(Of ManagerLogger).Logger

        ' False means no security is enforced on the configured remoting channels.
        RemotingConfiguration.Configure(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile, False)

        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        Application.Run(New SyncManagerForm())

        LoggerManager(Of ManagerLogger).CloseLogger()

        Return 0
    End Function
End Class
