' Hosts a fixed set of background services as a process-wide singleton and exposes them through
' IServiceProvider. The constructor builds instances into DefinedServices, and each entry pairs an
' instance with the types it is published under. Initialize registers the entries in the
' ServiceContainer, collects those that implement IService into RunningServices, and initializes
' them in that order. Lifecycle calls then fan out over RunningServices: start and continue go in
' definition order, while end, pause and uninitialize go in reverse, so the last-created service
' is handled first.
Imports System
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Collections.Generic
Imports System.Linq

Public Class ServicesManager
    Implements IServiceProvider

#Region "variables"
    ''' <summary>
    ''' Answers GetService lookups; it is filled only by Initialize, so before that no defined
    ''' service can be found here.
    ''' </summary>
    Protected Property ServiceContainer As ComponentModel.Design.ServiceContainer = New ComponentModel.Design.ServiceContainer
    ''' <summary>
    ''' Services that receive lifecycle calls, kept in the order their entries were added to
    ''' DefinedServices.
    ''' </summary>
    Protected Property RunningServices As List(Of IService) = New List(Of IService)
    ''' <summary>
    ''' Each array holds the service instance at index 0, followed by one or more Type keys it is
    ''' registered under.
    ''' </summary>
    Protected Property DefinedServices As List(Of Object()) = New List(Of Object())
    ''' <summary>
    ''' Set by the first Uninitialize call, so later calls skip the shutdown work and only log.
    ''' </summary>
    Protected Property Uninitialized As Boolean = False
#End Region

#Region "processes"
    Public Function GetService(ByVal serviceType As System.Type) As Object _
        Implements IServiceProvider.GetService
        Return ServiceContainer.GetService(serviceType)
    End Function

    ''' <summary>
    ''' Ends services last-first by copying the list into an array and reversing that array, which
    ''' leaves RunningServices itself in start order. An exception from one service is swallowed so
    ''' the rest still end. With no services the array is empty and nothing runs.
    ''' </summary>
    Public Sub OnEnd()
        LnLog("OnEnd...")
        Dim ServicesArray() As IService
        ReDim ServicesArray(RunningServices.Count - 1)
        RunningServices.CopyTo(ServicesArray)
        Array.Reverse(ServicesArray)
        For Each ser As IService In ServicesArray
            Try
                LnLog("End " & ser.GetType().ToString)
                ser.OnEnd()
            Catch
            End Try
        Next
        LogLn("OnEnd DONE.")
    End Sub

    ''' <summary>
    ''' Pauses in the same reverse order as OnEnd but without a catch, so an exception stops the
    ''' loop and reaches the caller.
    ''' </summary>
    Public Sub OnPause()
        Dim ServicesArray() As IService
        ReDim ServicesArray(RunningServices.Count - 1)
        RunningServices.CopyTo(ServicesArray)
        Array.Reverse(ServicesArray)
        For Each ser As IService In ServicesArray
            ser.OnPause()
        Next
    End Sub

    ''' <summary>
    ''' Starts services in RunningServices order; an exception stops the loop and reaches the
    ''' caller.
    ''' </summary>
    Public Sub OnStart()
        LnLog("OnStart...")
        For Each ser As IService In RunningServices
            LnLog("Start " & ser.GetType().ToString)
            ser.OnStart()
        Next
    End Sub

    Public Sub OnContinue()
        For Each ser As IService In RunningServices
            ser.OnContinue()
        Next
    End Sub
#End Region

#Region "process helpers"
    ''' <summary>
    ''' Created when the class is first used, so the constructor's culture setting and service
    ''' creation happen at that moment.
    ''' </summary>
    Protected Shared m_default As ServicesManager = New ServicesManager()
    Public Shared ReadOnly Property [Default]() As ServicesManager
        Get
            Return m_default
        End Get
    End Property

    Protected Sub New()
        ' Sets the culture of the constructing thread only, before the services are created, so
        ' culture-sensitive work during their construction uses it.
        Threading.Thread.CurrentThread.CurrentCulture = _
            Utility.CV247Utility.Instance.CVCultureInfo.DotNetCultureInfo
        CreateServices()
    End Sub

    Protected Sub CreateServices()
        LnLog("CreateServices...")
        Log(Utility.CV247Utility.Instance.CVCultureInfo.ToString)

        ' The order of these entries fixes the initialize and start order and, reversed, the
        ' shutdown order.
        DefinedServices.Add(New Object() { _
                             New TunerManager(), _
                             GetType(TunerManager)})

        DefinedServices.Add(New Object() { _
                             New EventQueue(), _
                             GetType(EventQueue)})

        DefinedServices.Add(New Object() { _
                             New DVRActionFileWatcher(), _
                             GetType(DVRActionFileWatcher)})

        DefinedServices.Add(New Object() { _
                             New DVRActionController(), _
                             GetType(DVRActionController)})

        LogLn("CreateServices DONE.")
    End Sub
#End Region

#Region "logs"
    Protected Sub CreateLogs()
        DVRActionLog.Instance.CreateLog()
    End Sub

    Protected Sub CloseLogs()
        DVRActionLog.Instance.CloseLog()
    End Sub

    Protected Overridable Sub LogException(ByVal ex As Exception)
        DVRActionLog.Instance.LogException(DVRActionLog.Instance.ServiceLog, ex)
    End Sub

    Protected Overridable Sub LnLog(ByVal msg As String)
        DVRActionLog.Instance.LnLog(DVRActionLog.Instance.ServiceLog, msg)
    End Sub

    Protected Overridable Sub Log(ByVal msg As String)
        DVRActionLog.Instance.Log(DVRActionLog.Instance.ServiceLog, msg)
    End Sub

    Protected Overridable Sub LogLn(ByVal msg As String)
        DVRActionLog.Instance.LogLn(DVRActionLog.Instance.ServiceLog, msg)
    End Sub
#End Region

#Region "initialization"
    ''' <summary>
    ''' Must run once before the lifecycle calls, and it opens the logs first so the messages below
    ''' are written. When a service fails to initialize, the exception is logged, rethrown, then
    ''' logged again by the outer catch, and later services are not initialized.
    ''' </summary>
    Public Overridable Sub Initialize()
        Try
            CreateLogs()
            LnLog("Initialize...")

            For Each defser As Object() In DefinedServices
                Dim value As Object = defser(0)
                ' Starts at 1 because index 0 is the instance; each later element is a Type key,
                ' so one instance can be published under several types.
                For i As Integer = 1 To defser.Length - 1
                    ServiceContainer.AddService(defser(i), value)
                Next

                ' Instances that do not implement IService are still reachable through GetService
                ' but get no lifecycle calls.
                If TypeOf value Is IService Then
                    RunningServices.Add(value)
                End If

            Next

            For Each ser As IService In RunningServices
                LnLog("Initialize " & ser.GetType().ToString)
                Try
                    ser.Initialize()
                Catch ex As Exception
                    LogException(ex)
                    Throw ex
                End Try
            Next
        Catch ex As Exception
            LogException(ex)
            Throw ex
        End Try
        LogLn("Initialize DONE.")
    End Sub

    ''' <summary>
    ''' The shutdown runs once, guarded by Uninitialized. A service that throws during uninitialize
    ''' stops the loop, so the remaining services, the process kill and the log close are all
    ''' skipped.
    ''' </summary>
    Public Overridable Sub Uninitialize()
        LnLog("Uninitialize...")
        If Not Uninitialized Then
            Uninitialized = True
            Dim ServicesArray() As IService
            ReDim ServicesArray(RunningServices.Count - 1)
            RunningServices.CopyTo(ServicesArray)
            Array.Reverse(ServicesArray)
            For Each ser As IService In ServicesArray
                LnLog("Uninitialize " & ser.GetType().ToString)
                ser.Uninitialize()
            Next
            Try
                ' Kills any running process with the fixed executable name; any failure here is
                ' ignored.
                For Each myProcess As Process In Process.GetProcessesByName(IO.Path.GetFileNameWithoutExtension("ElvaRiaDVRRecorder.exe"))
                    myProcess.Kill()
                Next
            Catch
            End Try
            CloseLogs()
        End If
        LogLn("Uninitialize DONE.")
    End Sub
#End Region
End Class
