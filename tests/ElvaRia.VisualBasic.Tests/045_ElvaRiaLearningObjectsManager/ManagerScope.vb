Imports System.IO
Imports System.IO.Compression
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports ElvaRia.LearningObjects.Manager
Imports ElvaRia.VisualBasic.Tests.SelvoRaTests
Imports Microsoft.Win32
Imports Xunit

Namespace LearningObjectsTests

    ''' <summary>
    ''' A LORAX stand-in serving three zips (L1001 "Volcano explorer" in Science, tags lava/earth; L1002
    ''' "Fractions game" in Mathematics, tag numbers; L1003 without a manifest), the library settings in HKLM
    ''' ElvaRia Library (a temp library, a temp learning-object folder, LoraxServer), message boxes answered,
    ''' and the manager window once Open is called.
    ''' </summary>
    Public NotInheritable Class ManagerScope
        Implements IDisposable

        Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "lom_" & Guid.NewGuid().ToString("N"))
        Public ReadOnly Zips As String = Path.Combine(Root, "zips")
        Public ReadOnly LoDir As String = Path.Combine(Root, "lo")
        Public ReadOnly Server As LoraxServer.LoraxServer
        Public ReadOnly Boxes As New MessageBoxAnswerer()
        Public ReadOnly Escaped As New List(Of Exception)
        Public Form As Manager
        Private ReadOnly _registry As New ZalroNexTests.RegistryScope()

        ''' <param name="loraxServer">The LoraxServer value; Nothing for the stand-in's address, "" for none.</param>
        Public Sub New(Optional loraxServer As String = Nothing)
            Directory.CreateDirectory(Zips)
            Directory.CreateDirectory(Path.Combine(Root, "lib"))
            File.WriteAllText(Path.Combine(Root, "lib", "CVDB.mdb"), "")
            WriteZip("L1001", Manifest("Volcano explorer", "How volcanoes erupt", {"lava", "earth"}, "Science"), "content/Index.html", "content/index.html")
            WriteZip("L1002", Manifest("Fractions game", "Add and compare fractions", {"numbers"}, "Mathematics"), "default.htm")
            WriteZip("L1003", Nothing, "readme.txt")
            Server = New LoraxServer.LoraxServer(Zips).Start()
            Using key = Registry.LocalMachine.CreateSubKey("SOFTWARE\ElvaRia\ElvaRia Library")
                key.SetValue("DatabasePath", Path.Combine(Root, "lib", "CVDB.mdb"))
                key.SetValue("DataPath", Path.Combine(Root, "lib"))
                key.SetValue("LearningObjectsDatapath", LoDir)
                If loraxServer <> "" OrElse loraxServer Is Nothing Then key.SetValue("LoraxServer", If(loraxServer, Server.Address))
            End Using
            AddHandler Application.ThreadException, AddressOf OnThreadException
        End Sub

        Private Sub OnThreadException(sender As Object, e As ThreadExceptionEventArgs)
            Escaped.Add(e.Exception)
        End Sub

        ''' <summary>Shows the manager and waits for its start-up loads.</summary>
        Public Function Open() As Manager
            Form = New Manager()
            Form.Show()
            FormDriver.PumpUntil(Function() Ctl(Of Button)("btnLoraxConnect").Enabled AndAlso Not Field(Of Thread)("thdConnect").IsAlive AndAlso Not Field(Of Thread)("thdLocalSearch").IsAlive)
            Return Form
        End Function

        Public Function Ctl(Of T As Control)(name As String) As T
            Return FormDriver.Ctl(Of T)(Form, name)
        End Function

        Public Function Field(Of T)(name As String) As T
            ' A WithEvents field (a menu item) is kept as "_" & name.
            Dim info = If(GetType(Manager).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance), GetType(Manager).GetField("_" & name, BindingFlags.NonPublic Or BindingFlags.Instance))
            Return CType(info.GetValue(Form), T)
        End Function

        Public Function CallPrivate(name As String, ParamArray args As Object()) As Object
            Return GetType(Manager).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Form, args)
        End Function

        ''' <summary>Clicks Connect and waits until the connection thread is done.</summary>
        Public Sub Connect()
            Ctl(Of Button)("btnLoraxConnect").PerformClick()
            Assert.True(FormDriver.PumpUntil(Function() Not Field(Of Boolean)("blLoraxConnect")))
            Application.DoEvents()
        End Sub

        ''' <summary>The texts of a node's children, with their own children as "category/child".</summary>
        Public Shared Function Texts(node As TreeNode) As String()
            Return node.Nodes.Cast(Of TreeNode)().SelectMany(Function(n) If(n.Nodes.Count = 0, {n.Text}, n.Nodes.Cast(Of TreeNode)().Select(Function(c) n.Text & "/" & c.Text))).ToArray()
        End Function

        Public Shared Function Find(node As TreeNode, text As String) As CVTreeNode
            For Each child As TreeNode In node.Nodes
                If child.Text = text Then Return CType(child, CVTreeNode)
                Dim found = Find(child, text)
                If found IsNot Nothing Then Return found
            Next
            Return Nothing
        End Function

        Public Sub WriteZip(id As String, manifest As String, ParamArray pages As String())
            Using zip = ZipFile.Open(Path.Combine(Zips, id & ".zip"), ZipArchiveMode.Create)
                If manifest IsNot Nothing Then Write(zip, "imsmanifest.xml", manifest)
                For Each page In pages
                    Write(zip, page, "<html>" & page & "</html>")
                Next
            End Using
        End Sub

        Private Shared Sub Write(zip As ZipArchive, name As String, text As String)
            Using writer As New StreamWriter(zip.CreateEntry(name).Open())
                writer.Write(text)
            End Using
        End Sub

        Public Shared Function Manifest(title As String, description As String, keywords As String(), category As String) As String
            Return "<manifest xmlns=""http://www.imsglobal.org/xsd/imscp_v1p1"" xmlns:m=""http://www.imsglobal.org/xsd/imsmd_v1p2""><metadata><m:lom>" &
                $"<m:general><m:title><m:langstring>{title}</m:langstring></m:title><m:description><m:langstring>{description}</m:langstring></m:description>" &
                String.Concat(keywords.Select(Function(k) $"<m:keyword><m:langstring>{k}</m:langstring></m:keyword>")) & "</m:general>" &
                "<m:lifecycle><m:version><m:langstring>3</m:langstring></m:version><m:contribute><m:centity><m:vcard>BEGIN:VCARD" & vbLf & "FN:Le@rning Federation" & vbLf & "END:VCARD</m:vcard></m:centity></m:contribute></m:lifecycle>" &
                "<m:technical><m:size>2048</m:size></m:technical>" &
                $"<m:classification><m:taxonpath><m:taxon><m:entry><m:langstring>{category}</m:langstring></m:entry></m:taxon></m:taxonpath></m:classification>" &
                "</m:lom></metadata></manifest>"
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If Form IsNot Nothing Then
                Form.Close()
                Form.Dispose()
            End If
            RemoveHandler Application.ThreadException, AddressOf OnThreadException
            Server.Dispose()
            Boxes.Dispose()
            _registry.Dispose()
            Try
                Directory.Delete(Root, True)
            Catch ex As IOException
            End Try
        End Sub
    End Class

End Namespace
