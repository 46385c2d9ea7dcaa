' Manages IIS live smooth streaming publishing points on one web site. It lists them through the
' GetPublishingPoints method of the liveStreaming configuration section, runs Start, Stop or
' Shutdown on them, and creates or removes each one by writing or deleting a SMIL definition file
' in the application's physical folder. Each public operation reads the current list, picks the
' entry by exact name, then acts through ExecuteCommand and the file helpers. DefaultWebSite must
' be set before any call, because the site lookup matches on it. All steps report through log
' helpers that share one lock, and most public methods turn exceptions into False or Nothing.
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.IO
Imports System.Threading
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports Microsoft.Web.Administration
Imports System.ServiceProcess
Imports OBLETRA.IISPublishingPoint
Imports OBLETRA.Utility

Public Class IISPublishPointManagement

    ''' <summary>
    ''' Configuration path of the section whose GetPublishingPoints method lists live points; the
    ''' ATTR constants below are the input names of that method and the attribute names read from
    ''' each listed point.
    ''' </summary>
    Const LiveStreamingSectionPath As String = "system.webServer/media/liveStreaming"
    Const METHODGETPUBPOINTS As String = "GetPublishingPoints"
    Const ATTR_SITENAME As String = "siteName"
    Const ATTR_VIRTUALPATH As String = "virtualPath"
    Const ATTR_NAME As String = "name"
    Const ATTR_ARCHIVES As String = "archives"
    Const ATTR_FRAGMENTS As String = "fragments"
    Const ATTR_STREAMS As String = "streams"
    Const ATTR_STATE As String = "state"
    Const ATTR_SOURCETYPE As String = "sourceType"
    ''' <summary>
    ''' Compared case-sensitively with IIS site names in GetConfigurationElement; when unset or
    ''' unmatched, no configuration element is found and GetPublishingPoints returns an empty list.
    ''' </summary>
    Private _DefaultWebSite As String
    Public Property DefaultWebSite As String
        Get
            Return _DefaultWebSite
        End Get
        Set(value As String)
            _DefaultWebSite = value
        End Set
    End Property
    ''' <summary>
    ''' Passed to GetTunerPublishingPointTitle to produce the title given to every listed publishing
    ''' point, so all entries in one list share the same title.
    ''' </summary>
    Private _TunerFriendlyID As Byte
    Public Property TunerFriendlyID As Byte
        Get
            Return _TunerFriendlyID
        End Get
        Set(value As Byte)
            _TunerFriendlyID = value
        End Set
    End Property
    ''' <summary>
    ''' When this is Nothing, every log helper returns without writing.
    ''' </summary>
    Private _Logger As TextWriterTraceListener
    Public Property Logger() As TextWriterTraceListener
        Get
            Return Me._Logger
        End Get
        Set(ByVal Value As TextWriterTraceListener)
            Me._Logger = Value
        End Set
    End Property

    ''' <summary>
    ''' Replaces any same-named point and starts the new one: shut down if not Idle, delete its
    ''' file, write a fresh definition, re-read the list with retries, then run Start. Returns True
    ''' only when the Start command found the point; any exception gives False. The passed object
    ''' must already carry SiteName and VirtualPath, because AddPublishingPoint resolves the folder
    ''' from them.
    ''' </summary>
    Public Function StartPublishPoint(pubPoint As IISPublishingPoint) As Boolean
        Try
            LnLog("StartPublishPoint...")
            Log(pubPoint.ToString)

            ' Get all publishing points from IIS
            Dim pubPoints As List(Of IISPublishingPoint) = GetPublishingPoints()
            ' If the specified publishing point is already there
            If Not IsNothing(pubPoints) AndAlso pubPoints.Count > 0 Then
                ' The Nothing check above matters because GetPublishingPoints returns Nothing on
                ' failure, while an empty list just means there is nothing to replace.
                Dim targetPubPoint As IISPublishingPoint = GetTargetPublishingPoint(pubPoints, pubPoint.Name)
                If Not IsNothing(targetPubPoint) Then
                    Log("Found an existing publishing point.")
                    ' Stop and shut down it before we create a new one with the same name
                    If targetPubPoint.PubState <> PublishingPointState.Idle Then
                        Log("existing publishing point state is not idel, shut it down...")
                        ExecuteCommand(targetPubPoint.Name, IISPublishingPoint.PublishingPointCommand.Shutdown)
                    End If
                    ' Delete it, or we won't be able to create publishing point with the same name, 0x80070057 - The parameter is incorrect.
                    DeletePublishingPoint(targetPubPoint)
                End If
            End If

            ' Add a new publishing point
            AddPublishingPoint(pubPoint, "0")
            ' Pauses before re-reading the list; the result of AddPublishingPoint is not checked
            ' here, so success is judged only by whether the point shows up in the list read
            ' below.
            Thread.Sleep(1000)

            ' Failed to get back publishing points many times, time to give up
            pubPoints = GetPublishingPoints()
            ' Counts retries after the first read. Trace when every read fails: the loop sleeps
            ' and retries with GetMax at 0, 1, 2 and 3, reaching 4, then 4 > 3 returns False. That
            ' is five reads in all and eight seconds of sleeping.
            Dim GetMax As Integer = 0
            While IsNothing(pubPoints)
                If GetMax > 3 Then
                    Log(String.Format("GetPublishingPoints failed for {0} times. return false!", GetMax.ToString))
                    Return False
                End If
                Thread.Sleep(2000)
                Log("Slept for 2 seconds...")
                pubPoints = GetPublishingPoints()
                GetMax += 1
            End While
            ' The list was read but may not contain the new point; that case throws and is turned
            ' into False by the Catch below.
            Dim targetPubPoint2 As IISPublishingPoint = GetTargetPublishingPoint(pubPoints, pubPoint.Name)

            If IsNothing(targetPubPoint2) Then
                Throw New Exception("Could not find target publishing point!")
            End If

            ' Start the publishing point.
            ' It automatically starts when you access it the first time, but that can 
            ' take a few seconds, which may lead to timeout during manifest file parsing. 

            Thread.Sleep(1000)

            ' Start is sent by name, so ExecuteCommand queries IIS again rather than using
            ' targetPubPoint2's state.
            If ExecuteCommand(targetPubPoint2.Name, IISPublishingPoint.PublishingPointCommand.Start) = False Then
                Log("Could not start publishing point!")
                Return False
            End If

            LogLn("StartPublishPoint DONE.")
            Return True

        Catch ex As Exception
            LogException(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Acts only when the named point exists and is not Idle: Stop, Shutdown, then delete its file.
    ''' An Idle point is left in place with its file. Errors are logged and swallowed, so the caller
    ''' cannot tell whether anything happened.
    ''' </summary>
    Public Sub StopAndShutdownPublishPoint(ByVal pubPointName As String)

        Try
            LnLog("StopAndShutdownPublishPoints...")

            ' Get all publishing points from IIS
            Dim pubPoints As List(Of IISPublishingPoint) = GetPublishingPoints()
            ' If the specified publishing point is already there
            Dim targetPubPoint As IISPublishingPoint = GetTargetPublishingPoint(pubPoints, pubPointName)
            If Not IsNothing(targetPubPoint) Then
                If targetPubPoint.PubState <> PublishingPointState.Idle Then
                    Log("Found an existing publishing point, stop it...")
                    ExecuteCommand(targetPubPoint.Name, IISPublishingPoint.PublishingPointCommand.Stop)
                    ExecuteCommand(targetPubPoint.Name, IISPublishingPoint.PublishingPointCommand.Shutdown)
                    DeletePublishingPoint(targetPubPoint)
                End If
            End If

            LogLn("StopAndShutdownPublishPoints DONE.")

        Catch ex As Exception
            LogException(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Same sequence as the name-based overload, but reports exceptions as False; it also returns
    ''' True when the point is missing or Idle and nothing was done.
    ''' </summary>
    Public Function StopAndShutdownPublishPoint(pubPoint As IISPublishingPoint) As Boolean
        Try
            LnLog("StopAndShutdownPublishPoint...")
            Log(pubPoint.ToString)

            ' Get all publishing points from IIS
            Dim pubPoints As List(Of IISPublishingPoint) = GetPublishingPoints()
            ' If the specified publishing point is already there
            Dim targetPubPoint As IISPublishingPoint = GetTargetPublishingPoint(pubPoints, pubPoint.Name)
            If Not IsNothing(targetPubPoint) Then
                If targetPubPoint.PubState <> PublishingPointState.Idle Then
                    Log("Found an existing publishing point, stop it...")
                    ExecuteCommand(targetPubPoint.Name, IISPublishingPoint.PublishingPointCommand.Stop)
                    ExecuteCommand(targetPubPoint.Name, IISPublishingPoint.PublishingPointCommand.Shutdown)
                    DeletePublishingPoint(targetPubPoint)
                End If
            End If

            LogLn("StopAndShutdownPublishPoint DONE.")

            Return True
        Catch ex As Exception
            LogException(ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sends only Stop, without Shutdown, then deletes the definition file; missing or Idle points
    ''' are skipped and still give True.
    ''' </summary>
    Public Function StopPublishPoint(pubPoint As IISPublishingPoint) As Boolean
        Try
            LnLog("StopPublishPoint...")
            Log(pubPoint.ToString)

            ' Get all publishing points from IIS
            Dim pubPoints As List(Of IISPublishingPoint) = GetPublishingPoints()
            ' If the specified publishing point is already there
            Dim targetPubPoint As IISPublishingPoint = GetTargetPublishingPoint(pubPoints, pubPoint.Name)
            If Not IsNothing(targetPubPoint) Then
                If targetPubPoint.PubState <> PublishingPointState.Idle Then
                    Log("Found an existing publishing point, stop it...")
                    ExecuteCommand(targetPubPoint.Name, IISPublishingPoint.PublishingPointCommand.Stop)
                    DeletePublishingPoint(targetPubPoint)
                End If
            End If

            LogLn("StopPublishPoint DONE.")

            Return True

        Catch ex As Exception
            LogException(ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns an empty list when no site application answered and Nothing when an exception
    ''' occurred; callers such as StartPublishPoint rely on that difference to decide whether to
    ''' retry.
    ''' </summary>
    Public Function GetPublishingPoints() As List(Of IISPublishingPoint)

        Try
            LnLog("GetPublishingPoints...")

            Dim pubPoints As New List(Of IISPublishingPoint)
            ' Find target liveStreaming configuration element
            Dim iisPubPoint As New IISPublishingPoint
            ' GetConfigurationElement writes the found site name and virtual path onto this
            ' template object before the loop clones it.
            Dim configElement As ConfigurationElement = GetConfigurationElement(iisPubPoint)
            If Not IsNothing(configElement) Then
                ' Iterate the GetPublishingPoints output, and populate the array
                For Each point As Microsoft.Web.Administration.ConfigurationElement In configElement.GetCollection
                    ' Each entry starts from a clone of the filled template, so it carries the
                    ' location that GetPaysicalPathToPublishingPointFolder later needs.
                    Dim pubPoint As IISPublishingPoint = iisPubPoint.Clone
                    pubPoint.Name = point.Attributes.Item(ATTR_NAME).Value.ToString
                    ' Attribute strings are turned into the enum types by the Parse extension; any
                    ' exception in this loop makes the whole method return Nothing rather than a
                    ' partial list.
                    pubPoint.ArchiveState = CV247ExtensionModule.Parse(Of IISPublishingPoint.State)(point.Attributes.Item(ATTR_ARCHIVES).Value.ToString)
                    pubPoint.FragmentState = CV247ExtensionModule.Parse(Of IISPublishingPoint.State)(point.Attributes.Item(ATTR_FRAGMENTS).Value.ToString)
                    pubPoint.StreamState = CV247ExtensionModule.Parse(Of IISPublishingPoint.State)(point.Attributes.Item(ATTR_STREAMS).Value.ToString)
                    pubPoint.PubState = CV247ExtensionModule.Parse(Of IISPublishingPoint.PublishingPointState)(point.Attributes.Item(ATTR_STATE).Value.ToString)
                    pubPoint.LiveSourceType = CV247ExtensionModule.Parse(Of IISPublishingPoint.LiveSourceTypes)(point.Attributes.Item(ATTR_SOURCETYPE).Value.ToString)
                    pubPoint.Title = CV247Utility.Instance.GetTunerPublishingPointTitle(TunerFriendlyID)
                    pubPoints.Add(pubPoint)
                Next
            End If

            Log("Found " & pubPoints.Count.ToString & " publishing points.")
            LogLn("GetPublishingPoints DONE.")

            Return pubPoints

        Catch ex As Exception
            LogException(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Re-reads the live list and runs the configuration method whose name is the enum member's
    ''' text, e.g. PublishingPointCommand.Start runs the "Start" method. Returns True only when a
    ''' point with exactly that name was found and the method did not throw.
    ''' </summary>
    Public Function ExecuteCommand(ByVal pubPointName As String, ByVal cmd As IISPublishingPoint.PublishingPointCommand) As Boolean
        Try
            LnLog("ExecuteCommand...")
            Log("Command: " & cmd.ToString)

            Dim isCompleted As Boolean = False

            ' Find target liveStreaming configuration element
            Dim iisPubPoint As New IISPublishingPoint
            Dim configElement As ConfigurationElement = GetConfigurationElement(iisPubPoint)
            If Not IsNothing(configElement) Then
                For Each point As Microsoft.Web.Administration.ConfigurationElement In configElement.GetCollection

                    Dim name As String = point.Attributes.Item(ATTR_NAME).Value.ToString
                    ' Case-sensitive comparison; only the first matching entry receives the
                    ' command.
                    If name.Equals(pubPointName) Then
                        point.Methods(cmd.ToString).CreateInstance.Execute()
                        isCompleted = True
                        Exit For
                    End If
                Next
            End If

            LogLn("ExecuteCommand DONE.")
            Return isCompleted

        Catch ex As Exception
            LogException(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Walks the IIS sites named DefaultWebSite and, for each application, calls
    ''' GetPublishingPoints with the site name and virtual path. The first application whose call
    ''' succeeds supplies the result, and its location is stored on pubPoint. Failing applications
    ''' are logged and skipped, and Nothing is returned when none succeeds.
    ''' </summary>
    Protected Function GetConfigurationElement(ByRef pubPoint As IISPublishingPoint) As Microsoft.Web.Administration.ConfigurationElement

        LnLog("GetConfigurationElement...")
        Dim configElement As Microsoft.Web.Administration.ConfigurationElement = Nothing

        Dim sm As ServerManager = New ServerManager()
        Dim appHostConfig As Microsoft.Web.Administration.Configuration = sm.GetApplicationHostConfiguration()
        Try
            Dim section As ConfigurationSection = appHostConfig.GetSection(LiveStreamingSectionPath)
            Dim site As Site
            For Each site In sm.Sites
                If site.Name.Equals(DefaultWebSite) Then
                    Log("Found target web site: " & site.Name)

                    Log("Number of applications: " & site.Applications.Count.ToString())

                    For Each as1 As Microsoft.Web.Administration.Application In site.Applications
                        Try
                            Log("Found target application: " & as1.ToString)

                            ' A new method instance is created for each application, so inputs
                            ' from a failed attempt do not carry over.
                            Dim method As Microsoft.Web.Administration.ConfigurationMethodInstance = section.Methods(METHODGETPUBPOINTS).CreateInstance()
                            method.Input.Item(ATTR_SITENAME) = site.Name
                            method.Input.Item(ATTR_VIRTUALPATH) = as1.Path

                            method.Execute()
                            ' The output collection element; callers enumerate its GetCollection
                            ' to get one element per publishing point.
                            configElement = method.Output.GetCollection()

                            pubPoint.SiteName = site.Name
                            pubPoint.VirtualPath = as1.Path

                            ' Leaves only the application loop; the site loop keeps scanning
                            ' remaining sites.
                            Exit For
                        Catch ex As Exception
                            LogException(ex)
                        End Try
                    Next
                End If
            Next

            LogLn("GetConfigurationElement DONE.")
            Return configElement
        Catch ex As Exception
            ' Errors here are passed on to the caller, which logs them.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Resolves the folder from the SiteName and VirtualPath stored on the object and uses only the
    ''' application's first virtual directory. Environment variables in its path are expanded, e.g.
    ''' %SystemDrive%\inetpub\wwwroot becomes C:\inetpub\wwwroot where SystemDrive is C:. Lookup
    ''' errors are not caught here and reach the caller.
    ''' </summary>
    Protected Function GetPaysicalPathToPublishingPointFolder(pubPoint As IISPublishingPoint) As String
        LnLog("GetPaysicalPathToPublishingPointFolder...")

        Dim path As String
        ' The Using block disposes this ServerManager once the path string has been read.
        Using serverManager As ServerManager = New ServerManager
            Dim as1 As Microsoft.Web.Administration.Application = serverManager.Sites(pubPoint.SiteName).Applications(pubPoint.VirtualPath)
            Dim vd As Microsoft.Web.Administration.VirtualDirectory = as1.VirtualDirectories(0)
            path = Environment.ExpandEnvironmentVariables(vd.PhysicalPath)
        End Using

        Log("Physical path to publishing piont folder: " & path)
        LogLn("GetPaysicalPathToPublishingPointFolder DONE.")

        Return path
    End Function

    ''' <summary>
    ''' Linear search for the first entry whose Name equals the target exactly, case included; a
    ''' Nothing list or name yields Nothing.
    ''' </summary>
    Protected Function GetTargetPublishingPoint(pubPoints As List(Of IISPublishingPoint), targetPubPointName As String) As IISPublishingPoint
        LnLog("GetTargetPublishingPoint...")
        Log("Target publishing point: " & targetPubPointName)

        Dim targetPubPoint As IISPublishingPoint = Nothing
        If Not IsNothing(pubPoints) AndAlso Not IsNothing(targetPubPointName) Then
            For Each pp As IISPublishingPoint In pubPoints
                If pp.Name.Equals(targetPubPointName) Then
                    targetPubPoint = pp
                    Exit For
                End If
            Next
        End If

        If Not IsNothing(targetPubPoint) Then
            Log("Found target publishing point: " & targetPubPoint.Name)
        Else
            Log("Could not find target publishing point! ")
        End If

        LogLn("GetTargetPublishingPoint DONE.")

        Return targetPubPoint
    End Function

    ''' <summary>
    ''' Add a smooth streaming broadcast
    ''' </summary>
    Private Function AddPublishingPoint(pubPoint As IISPublishingPoint, duration As String) As Boolean
        ' Writes the definition file, named after the point, into the application's physical
        ' folder, creating the folder if needed. FileMode.Create overwrites an existing file of
        ' that name. Errors are logged, not thrown, so callers must check the result by other
        ' means.
        LnLog("AddPublishingPoint...")

        Dim success As Boolean = False
        Dim writer As CVXmlTextWriter = Nothing
        Try
            Dim path As String = GetPaysicalPathToPublishingPointFolder(pubPoint)

            If Not Directory.Exists(path) Then
                Directory.CreateDirectory(path)
            End If

            Dim name As String = pubPoint.Name
            Dim filePath As String = System.IO.Path.Combine(path, name)
            writer = New CVXmlTextWriter(New FileStream(Environment.ExpandEnvironmentVariables(filePath), FileMode.Create), Encoding.UTF8)
            writer.Formatting = Formatting.Indented

            Dim smil As New smil
            ' Fixed settings written into the definition as meta values; they are strings because
            ' meta content is serialized as text.
            Dim lookaheadChunks As String = "2"
            Dim manifestWindowLength As String = "0"
            Dim startOnFirstRequest As String = "True"
            Dim archiveSegmentLength As String = "0"
            Dim formats As String = ""
            Dim filters As String = ""

            ' The "publishing" value is "Fragments;Streams", plus ";Archives" only when
            ' ArchiveState is Stopped; e.g. ArchiveState Started gives "Fragments;Streams".
            smil.metaData = New smil.meta() {New smil.meta() With {.name = "title", .content = pubPoint.Title},
                                            New smil.meta() With {.name = "module", .content = "liveSmoothStreaming"},
                                            New smil.meta() With {.name = "sourceType", .content = pubPoint.LiveSourceType.ToString},
                                            New smil.meta() With {.name = "publishing", .content = "Fragments;Streams" & If(pubPoint.ArchiveState = IISPublishingPoint.State.Stopped, ";Archives", "")},
                                            New smil.meta() With {.name = "estimatedTime", .content = duration},
                                            New smil.meta() With {.name = "lookaheadChunks", .content = lookaheadChunks},
                                            New smil.meta() With {.name = "manifestWindowLength", .content = manifestWindowLength},
                                            New smil.meta() With {.name = "startOnFirstRequest", .content = startOnFirstRequest},
                                            New smil.meta() With {.name = "archiveSegmentLength", .content = archiveSegmentLength},
                                            New smil.meta() With {.name = "formats", .content = formats},
                                            New smil.meta() With {.name = "filters", .content = filters}}
            smil.xmlBody = New smil.body()


            ' The SMIL 2.0 namespace is the serializer's default, so the smil elements are written
            ' in that namespace.
            Dim serializer As New XmlSerializer(GetType(smil), "http://www.w3.org/2001/SMIL20/Language")


            serializer.Serialize(writer, smil)

            Log("Successfully created a publishing point: " & pubPoint.Name)

        Catch ex As Exception
            LogException(ex)
        Finally
            ' Closing in Finally releases the file handle even when serialization fails, so a
            ' later overwrite or DeletePublishingPoint is not blocked by an open file.
            If Not IsNothing(writer) Then
                writer.Close()
                writer = Nothing
            End If
            LogLn("AddPublishingPoint DONE.")
        End Try

        Return success
    End Function

    ''' <summary>
    ''' Matches the RemoteCertificateValidationCallback signature and accepts a certificate only
    ''' when SSL policy reported no errors.
    ''' </summary>
    Public Function AcceptAllCertifications(ByVal sender As Object, ByVal certificationas As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
        Return sslPolicyErrors = SslPolicyErrors.None
    End Function

    ''' <summary>
    ''' Removes only the definition file; it sends no command to IIS, does nothing when the file is
    ''' absent, and lets folder-lookup errors propagate because it has no Try block.
    ''' </summary>
    Public Sub DeletePublishingPoint(pubPoint As IISPublishingPoint)
        LnLog("DeletePublishingPoint...")
        Log("Publishing point: " & pubPoint.Name)

        Dim targetFile As String = System.IO.Path.Combine(GetPaysicalPathToPublishingPointFolder(pubPoint), pubPoint.Name)

        If File.Exists(targetFile) Then
            File.Delete(targetFile)
        End If

        LogLn("DeletePublishingPoint DONE.")
    End Sub

    ''' <summary>
    ''' Serializes into an in-memory stream and decodes the resulting bytes with the same encoding
    ''' passed in, returning the XML as a string.
    ''' </summary>
    Protected Function Serialize(serializer As XmlSerializer, encoding As Encoding, objectToSerialize As Object) As String
        Dim stream As New MemoryStream
        Dim writer As New CVXmlTextWriter(stream, encoding)

        writer.Formatting = Formatting.Indented

        serializer.Serialize(writer, objectToSerialize)

        stream = writer.BaseStream

        Return encoding.GetString(stream.ToArray)
    End Function


    ''' <summary>
    ''' Shared across all instances, so lines from concurrent managers writing to the same listener
    ''' do not interleave.
    ''' </summary>
    Private Shared _logSyncLockObj As New Object

    ''' <summary>
    ''' Writes the full exception text, including the stack trace, with a timestamp prefix; listener
    ''' failures are swallowed so logging never breaks the calling operation.
    ''' </summary>
    Public Sub LogException(ByVal ex As Exception)
        SyncLock _logSyncLockObj
            Try
                If Not IsNothing(ex) AndAlso
                    Not IsNothing(Logger) Then
                    Logger.WriteLine(CV247Utility.Instance.NowTimeString + ex.ToString())
                    Logger.Flush()
                End If
            Catch excep As Exception
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Every log helper flushes after each line, so entries reach the listener's output even if the
    ''' process ends right after.
    ''' </summary>
    Public Sub Log(ByVal msg As String)
        SyncLock _logSyncLockObj
            Try
                If Not IsNothing(msg) AndAlso
                    Not IsNothing(Logger) Then
                    Logger.WriteLine(CV247Utility.Instance.NowTimeString + msg)
                    Logger.Flush()
                End If
            Catch excep As Exception
            End Try
        End SyncLock
    End Sub
    ''' <summary>
    ''' Adds a blank line before the message; operations call this on entry and LogLn on exit, so
    ''' each operation's log lines form a separated block.
    ''' </summary>
    Public Sub LnLog(ByVal msg As String)
        SyncLock _logSyncLockObj
            Try
                If Not IsNothing(msg) AndAlso
                    Not IsNothing(Logger) Then
                    Logger.WriteLine(vbCrLf + CV247Utility.Instance.NowTimeString + msg)
                    Logger.Flush()
                End If
            Catch excep As Exception
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Adds a blank line after the message, closing the block that LnLog opened.
    ''' </summary>
    Public Sub LogLn(ByVal msg As String)
        SyncLock _logSyncLockObj
            Try
                If Not IsNothing(msg) AndAlso
                    Not IsNothing(Logger) Then
                    Logger.WriteLine(CV247Utility.Instance.NowTimeString + msg + vbCrLf)
                    Logger.Flush()
                End If
            Catch excep As Exception
            End Try
        End SyncLock
    End Sub
End Class
