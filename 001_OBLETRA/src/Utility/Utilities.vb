' Two helpers live here. A lazily created singleton lists the container file extensions for the
' recording formats and checks whether a capture file with any of them exists in a folder, logging
' through an optional trace listener when none is found. The XML helper converts objects to and
' from XmlElements, caching serializers built with a custom root name, and strips the xsd and xsi
' namespace declarations from serialized output before creating the element in the caller's
' document.
Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO

Namespace Utility
Public Class SupportedCaptureFormat

    Implements IDisposable

#Region "Private Members..."

    Private _disposed As Boolean = False
    ''' <summary>
    ''' Created on the first call to Instance; the Protected constructor keeps other code going
    ''' through Instance.
    ''' </summary>
    Private Shared _instance As SupportedCaptureFormat = Nothing
    Private _log As Diagnostics.TextWriterTraceListener = Nothing
    Private Shared _logSyncLockObj As Object = New Object

#End Region

#Region "Properties..."

    ''' <summary>
    ''' Optional; with no listener set, the Log methods write nothing.
    ''' </summary>
    Public Property LogFile() As Diagnostics.TextWriterTraceListener
        Get
            Return _log
        End Get
        Set(ByVal value As Diagnostics.TextWriterTraceListener)
            _log = value
        End Set
    End Property

#End Region

#Region "Constructors..."

    Protected Sub New()

    End Sub

#End Region

#Region "Public Methods..."

    Public Sub Dispose() Implements System.IDisposable.Dispose
        ' Dispose of unmanaged resources.
        Dispose(True)
        ' Suppress finalization.
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Only records the flag: the instance holds no resources of its own, and the log listener is
    ''' not closed here.
    ''' </summary>
    Private Sub Dispose(ByVal disposing As Boolean)
        Try
            If Not _disposed Then
            End If
            _disposed = True
        Catch ex As Exception
        End Try

    End Sub

    Public Shared Function Instance() As SupportedCaptureFormat
        If (IsNothing(_instance)) Then
            _instance = New SupportedCaptureFormat()
        End If
        Return _instance
    End Function

    ''' <summary>
    ''' Returns True for the first extension whose file exists, trying them in list order; for
    ''' folder "C:\rec" and name "news", each try is "C:\rec\news" with an extension appended.
    ''' </summary>
    Public Function FoundAnySupportedCaptureFile(ByVal captureFolder As String, ByVal captureFileNameWithoutExtension As String) As Boolean

        Dim b As Boolean = False
        Dim filePath As String = String.Empty
        For Each ext As String In GetCaptureContainerFileExtensionList
            filePath = System.IO.Path.Combine(captureFolder, captureFileNameWithoutExtension + ext)
            If System.IO.File.Exists(filePath) Then
                b = True
                Exit For
            End If
        Next
        ' On a miss, filePath holds the last path tried, so only that path is logged.
        If Not b Then
            Log("Could not find capture file: " + filePath)
        End If

        Return b

    End Function

    Public Function GetCaptureContainerFileExtensionList() As List(Of String)
        Dim l As List(Of String) = New List(Of String)
        ' Enum.GetValues returns members in value order, so the list follows that order, and
        ' members other than dvrms, ts and wtv add nothing; the list is rebuilt on every call.
        For Each f As CaptureAndConvert.DTTRecordFormat In [Enum].GetValues(GetType(CaptureAndConvert.DTTRecordFormat))
            Select Case f
                Case CaptureAndConvert.DTTRecordFormat.dvrms
                    l.Add(CaptureAndConvert.Constants.FILE_EXTENSION_DVRMS)
                Case CaptureAndConvert.DTTRecordFormat.ts
                    l.Add(CaptureAndConvert.Constants.FILE_EXTENSION_TS)
                Case CaptureAndConvert.DTTRecordFormat.wtv
                    l.Add(CaptureAndConvert.Constants.FILE_EXTENSION_WTV)
            End Select
        Next
        Return l
    End Function

#End Region

#Region "Private Methods..."

    Private Sub Log(ByVal msg As String)
        SyncLock _logSyncLockObj
            Try
                ' And evaluates both tests, which does no harm here because IsNothing cannot
                ' throw.
                If Not IsNothing(_log) And Not IsNothing(msg) Then
                    _log.WriteLine(OBLETRA.Utility.CV247Utility.Instance().NowTimeString + msg)
                    _log.Flush()
                End If
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub

    Private Sub LnLog(ByVal msg As String)
        SyncLock _logSyncLockObj
            Try
                If Not IsNothing(_log) And Not IsNothing(msg) Then
                    _log.WriteLine(vbCrLf + OBLETRA.Utility.CV247Utility.Instance().NowTimeString + msg)
                    _log.Flush()
                End If
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub

    Private Sub LogLn(ByVal msg As String)
        SyncLock _logSyncLockObj
            Try
                If Not IsNothing(_log) And Not IsNothing(msg) Then
                    _log.WriteLine(OBLETRA.Utility.CV247Utility.Instance().NowTimeString + msg + vbCrLf)
                    _log.Flush()
                End If
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub

#End Region

End Class

End Namespace

Namespace Utility
Public Class XmlSerializeHelper

    ''' <summary>
    ''' Each XmlSerializer built with an XmlRootAttribute generates its own assembly, so one is kept
    ''' per type and root name for the life of the process.
    ''' </summary>
    Private Shared _serializerCache As New System.Collections.Generic.Dictionary(Of String, XmlSerializer)
    Private Shared _serializerCacheLock As New Object

    Private Sub New()

    End Sub

    Private Shared Function GetSerializer(ByVal t As Type, ByVal rootName As String) As XmlSerializer
        ' The null character separates the type name from the root name, so two different pairs
        ' cannot form the same key.
        Dim key As String = t.AssemblyQualifiedName & vbNullChar & rootName
        SyncLock _serializerCacheLock
            Dim xs As XmlSerializer = Nothing
            If Not _serializerCache.TryGetValue(key, xs) Then
                xs = New XmlSerializer(t, New XmlRootAttribute(rootName))
                _serializerCache.Add(key, xs)
            End If
            Return xs
        End SyncLock
    End Function

    Public Shared Function Deserialize(ByVal t As Type, ByVal element As XmlElement) As Object
        ' Using the element's own name as the root lets an element with any tag name deserialize
        ' into t.
        Dim serializer As XmlSerializer = GetSerializer(t, element.Name)
        Dim nodeReader As New XmlNodeReader(element)
        Return serializer.Deserialize(nodeReader)
    End Function

    Public Shared Function Serialize(ByVal o As Object, ByVal doc As XmlDocument, Optional ByVal elementName As String = Nothing) As XmlElement
        Dim xs As XmlSerializer

        ' Without a name, the default constructor is used; the framework caches those serializers
        ' itself, so no dictionary entry is needed.
        If ((elementName IsNot Nothing) AndAlso (elementName <> String.Empty)) Then
            xs = GetSerializer(o.GetType(), elementName)
        Else
            xs = New XmlSerializer(o.GetType())
        End If

        Dim ms As MemoryStream
        Dim xmlString As String
        Dim nsDoc As XmlDocument

        ms = New MemoryStream
        xs.Serialize(ms, o)
        ms.Position = 0
        Dim sr As StreamReader = New StreamReader(ms)
        xmlString = sr.ReadToEnd()
        sr.Close()

        nsDoc = New XmlDocument()
        nsDoc.LoadXml(xmlString)

        ' Removes only the two namespace declarations the serializer adds to the root; other
        ' attributes stay.
        nsDoc.DocumentElement.RemoveAttribute("xmlns:xsd")
        nsDoc.DocumentElement.RemoveAttribute("xmlns:xsi")

        ' Setting InnerXml on an element created by doc parses the XML in doc's context, so the
        ' returned element belongs to doc but is not attached to it, and the caller must append
        ' it.
        Dim n As XmlNode = doc.CreateElement("outer")

        n.InnerXml = nsDoc.DocumentElement.OuterXml

        Return CType(n.ChildNodes(0), XmlElement)
    End Function

End Class
End Namespace
