Friend Class ObjectList

    ' Constants
    Friend Const BASE_NUMBER_OBJECT_ITEM = 10000

    ' Private variables
    Private arrObjItems As ArrayList
    Private loadedIndex As Integer
    Private dirPath As String
    Private filename As String
    Private lastEx As Exception
    Private srvName As String
    Private webAddress As WebAddressDetails
    Private strStatus As String = String.Empty
    Private getDownload As Boolean
    Private isDownloading As Boolean
    Private th As Threading.Thread

    Private type As String
#Region "Lucene Private Variables"
    Private iFound As Integer ' # number of objects found after an local index search
    Private iNotFound As Integer ' # number of objects that couldnt load after a local index search
    Private objindexWriter As Lucene.Net.Index.IndexWriter
    Private Const LUCENE_VERSION As Lucene.Net.Util.LuceneVersion = Lucene.Net.Util.LuceneVersion.LUCENE_48
#End Region


    Friend Property Found() As Integer
        Get
            Return iFound
        End Get
        Set(ByVal value As Integer)
            iFound = value
        End Set
    End Property
    Friend Property NotFound() As Integer
        Get
            Return iNotFound
        End Get
        Set(ByVal value As Integer)
            iNotFound = value
        End Set
    End Property

    Friend Property ObjectType() As String
        Get
            Return type
        End Get
        Set(ByVal value As String)
            type = value
        End Set
    End Property

    Friend Property ServerName() As String
        Get
            Return Me.srvName
        End Get
        Set(ByVal value As String)
            Me.srvName = value
        End Set
    End Property


    Friend Property WebAddressDetails() As WebAddressDetails
        Get
            Return Me.webAddress
        End Get
        Set(ByVal value As WebAddressDetails)
            Me.webAddress = value
        End Set
    End Property

    Friend ReadOnly Property IsDownloaded() As Boolean
        Get
            Return Not isDownloading
        End Get
    End Property
    Friend ReadOnly Property NumberOfObjectItems() As Integer
        Get
            Return Me.arrObjItems.Count
        End Get
    End Property
    Friend ReadOnly Property LoadedCount() As Integer
        Get
            Return Me.loadedIndex
        End Get
    End Property
    Friend ReadOnly Property Status() As String
        Get
            Return Me.strStatus
        End Get
    End Property
    Friend ReadOnly Property LastError() As Exception
        Get
            Return Me.lastEx
        End Get
    End Property

    Friend Sub New()
        Me.arrObjItems = New ArrayList(BASE_NUMBER_OBJECT_ITEM)
    End Sub

    Friend Sub New(ByVal lpSrcDirPath As String, ByVal lpSrcFileName As String)
        Me.New()
        Me.dirPath = IO.Path.GetFullPath(lpSrcDirPath)
        Me.filename = IO.Path.GetFileName(lpSrcFileName)
    End Sub

    Friend Sub Load(ByVal download As Boolean, Optional ByVal blThreaded As Boolean = False)
        Me.Abort()
        ' Wait for an earlier threaded load or save to see the flag and end, so that no two
        ' threads fill the list and the index at once.
        If Me.th IsNot Nothing Then Me.th.Join()

        ' Set flag to say we are currently downloading
        Me.isDownloading = True

        ' Whether to download contents of the object or not
        Me.getDownload = download

        If blThreaded Then
            Me.th = New Threading.Thread(New Threading.ThreadStart(AddressOf ThreadLoad))
            Me.th.Start()
        Else
            Me.ThreadLoad()
        End If
    End Sub

    Friend Sub Save(ByVal download As Boolean, Optional ByVal blThreaded As Boolean = False)
        Me.Abort()
        ' Wait for an earlier threaded load or save to see the flag and end, so that no two
        ' threads fill the list and the index at once.
        If Me.th IsNot Nothing Then Me.th.Join()

        ' Set flag to say we are currently downloading
        Me.isDownloading = True

        ' Whether to download contents of the object or not
        Me.getDownload = download

        If blThreaded Then
            Me.th = New Threading.Thread(New Threading.ThreadStart(AddressOf ThreadSave))
            Me.th.Start()
        Else
            Me.ThreadSave()
        End If
    End Sub

#Region "Lucene Functionality"
    Friend Sub AddDocument(ByVal obj As ObjectItem)
        Dim objDocument As New Lucene.Net.Documents.Document
        Try
            objDocument.Add(New Lucene.Net.Documents.TextField("objectId", obj.ID, Lucene.Net.Documents.Field.Store.YES))
            objDocument.Add(New Lucene.Net.Documents.StringField("objName", obj.Name, Lucene.Net.Documents.Field.Store.YES))
            objDocument.Add(New Lucene.Net.Documents.StringField("objCatalogue", obj.Catalogue, Lucene.Net.Documents.Field.Store.YES))
            objDocument.Add(New Lucene.Net.Documents.StringField("objCategory", obj.Category, Lucene.Net.Documents.Field.Store.YES))
            objDocument.Add(New Lucene.Net.Documents.TextField("objCategories", obj.SubCategories, Lucene.Net.Documents.Field.Store.YES))
            objDocument.Add(New Lucene.Net.Documents.TextField("objtags", obj.Tags, Lucene.Net.Documents.Field.Store.YES))
            objDocument.Add(New Lucene.Net.Documents.StringField("objVersion", obj.VersionID, Lucene.Net.Documents.Field.Store.YES))
            objDocument.Add(New Lucene.Net.Documents.TextField("objdesc", obj.Description, Lucene.Net.Documents.Field.Store.YES))
            objDocument.Add(New Lucene.Net.Documents.StringField("objflSize", CStr(obj.FileSize), Lucene.Net.Documents.Field.Store.YES))

            'Adding server name into this metadata field for multi-index searching support.
            objDocument.Add(New Lucene.Net.Documents.TextField("source", Me.srvName, Lucene.Net.Documents.Field.Store.YES))
            objindexWriter.AddDocument(objDocument)
        Catch objEx As Exception
            System.Console.WriteLine(objEx.ToString)
        End Try
    End Sub
#End Region

    Friend Sub Clear()
        Me.arrObjItems.Clear()
        Me.loadedIndex = 0
    End Sub

    Friend Sub Abort()
        Me.isDownloading = False
    End Sub

    Friend Sub Add(ByVal lpNewObj As ObjectItem)
        If lpNewObj Is Nothing Then Return
        If (Me.arrObjItems.Count + 1) >= Me.arrObjItems.Capacity Then
            Me.arrObjItems.Capacity += BASE_NUMBER_OBJECT_ITEM
        End If
        Me.arrObjItems.Add(lpNewObj)
    End Sub

    Friend Sub RemoveAt(ByVal intTargetIndex As Integer)
        If intTargetIndex >= Me.arrObjItems.Count Then Return
        Me.arrObjItems.RemoveAt(intTargetIndex)
    End Sub

    Friend Function GetObject(ByVal intTargetIndex As Integer) As ObjectItem
        If intTargetIndex >= Me.arrObjItems.Count Then Return Nothing
        Return CType(Me.arrObjItems(intTargetIndex), ObjectItem)
    End Function

    Friend Function GetObject(ByVal lpStrObjId As String) As ObjectItem
        If lpStrObjId Is Nothing Then Return Nothing
        For Each item As ObjectItem In Me.arrObjItems
            If String.Compare(item.ID, lpStrObjId, True) = 0 Then Return item
        Next
        Return Nothing
    End Function

    Friend Function TestConnection() As Boolean
        ' Query the files in the XML
        Dim con As New WebAddressConnection(Me.webAddress)
        con.getWebRequest(con.WebAddress & "/summary.xml", con.UserName, con.Password)

        Return Not (con.ContentLength < 0)
    End Function

    Private Sub InitaliseIndex()

        Dim dirStringPath As String
        Dim i As Integer = 0


        dirStringPath = dirPath & "\" & srvName & ".tmp"

        If IO.Directory.Exists(dirPath & "\" & srvName) = False Then
            Try
                IO.Directory.CreateDirectory(dirPath & "\" & srvName)
            Catch ex As Exception

            End Try
        End If

        If IO.Directory.Exists(dirPath & "\" & srvName & ".tmp") = False Then
            Try
                IO.Directory.CreateDirectory(dirPath & "\" & srvName & ".tmp")
            Catch ex As Exception

            End Try
        End If

        ' delete all of the files in the temp folder so it has an up to date download.

        Dim di As IO.DirectoryInfo
        Dim fiTmp As IO.FileInfo
        di = New IO.DirectoryInfo(dirPath & "\" & srvName & ".tmp")

        For Each fiTmp In di.GetFiles()
            Try
                fiTmp.Delete()
            Catch ex As Exception

            End Try
        Next

        ' copy the content of the current index to a temp folder.. (So if the download fails we still have a working index.)


        Dim dir As IO.DirectoryInfo
        Dim fi As IO.FileInfo
        dir = New IO.DirectoryInfo(dirPath & "\" & srvName)

        For Each fi In dir.GetFiles()
            Try
                fi.CopyTo(dirPath & "\" & srvName & ".tmp\" & fi.Name, True)
            Catch ex As Exception

            End Try
        Next

        Do While (True)
            Try
                Dim di2 As New IO.DirectoryInfo(dirStringPath)
                Dim aryFi2 As IO.FileInfo() = di2.GetFiles()
                Dim icount As Integer = aryFi2.Length
                If icount > 0 Then
                    objindexWriter = New Lucene.Net.Index.IndexWriter(Lucene.Net.Store.FSDirectory.Open(dirStringPath), New Lucene.Net.Index.IndexWriterConfig(LUCENE_VERSION, New Lucene.Net.Analysis.Core.StopAnalyzer(LUCENE_VERSION)) With {.OpenMode = Lucene.Net.Index.OpenMode.APPEND, .UseCompoundFile = True})
                Else
                    objindexWriter = New Lucene.Net.Index.IndexWriter(Lucene.Net.Store.FSDirectory.Open(dirStringPath), New Lucene.Net.Index.IndexWriterConfig(LUCENE_VERSION, New Lucene.Net.Analysis.Standard.StandardAnalyzer(LUCENE_VERSION)) With {.OpenMode = Lucene.Net.Index.OpenMode.CREATE, .UseCompoundFile = True})
                End If
                Exit Do

            Catch ex As Exception
                Try
                    Lucene.Net.Index.IndexWriter.Unlock(Lucene.Net.Store.FSDirectory.Open(dirStringPath))
                Catch ex2 As Exception
                End Try

                If i = 0 Then
                    i = i + 1
                Else
                    'no results: no writer, so the list is read without updating the index
                    objindexWriter = Nothing
                    Exit Do
                End If
            End Try
        Loop
    End Sub

    Private Sub ThreadLoad()
        Dim objDocument As Lucene.Net.Documents.Document
        Dim obj As ObjectItem

        Dim analyzer As New Lucene.Net.Analysis.Standard.StandardAnalyzer(LUCENE_VERSION)
        Dim queryP As New Lucene.Net.QueryParsers.Classic.QueryParser(LUCENE_VERSION, "source", analyzer)

        ' Check the source's index exists
        If Not Lucene.Net.Index.DirectoryReader.IndexExists(Lucene.Net.Store.FSDirectory.Open(dirPath & "\" & srvName)) Then
            Me.isDownloading = False
            Return
        End If

        ' Initialize of the variables for searching the local object list
        Dim mySearchQuery As Lucene.Net.Search.Query
        Dim objSearcher As Lucene.Net.Search.IndexSearcher

        Try
            objSearcher = New Lucene.Net.Search.IndexSearcher(Lucene.Net.Index.DirectoryReader.Open(Lucene.Net.Store.FSDirectory.Open(dirPath & "\" & srvName)))
        Catch ex As Exception
            Me.isDownloading = False
            Return
        End Try
        ' Load the object list from the cache
        mySearchQuery = queryP.Parse(Lucene.Net.QueryParsers.Classic.QueryParserBase.Escape(srvName))

        Dim objHits As Lucene.Net.Search.TopDocs = objSearcher.Search(mySearchQuery, Math.Max(1, objSearcher.IndexReader.MaxDoc))
        Dim iLength As Integer = objHits.ScoreDocs.Length

        For i As Integer = 0 To iLength - 1
            If Not Me.isDownloading Then Exit For
            objDocument = objSearcher.Doc(objHits.ScoreDocs(i).Doc)
            obj = New ObjectItem

            ' Set the default settings for the ObjectItem, including the server name
            obj.WebAddressDetails = Me.webAddress
            obj.StatusDirectory = Me.dirPath

            ' Set values for the object
            obj.ID = objDocument.Get("objectId")
            obj.Name = objDocument.Get("objName")
            obj.Catalogue = objDocument.Get("objCatalogue")
            obj.Category = objDocument.Get("objCategory")
            obj.SubCategories = objDocument.Get("objCategories")
            obj.Tags = objDocument.Get("objtags")

            obj.VersionID = objDocument.Get("objVersion")
            obj.Description = objDocument.Get("objdesc")
            obj.FileSize = CLng(objDocument.Get("objflSize"))

            ' Add the document to the list
            Me.Add(obj)

            Me.loadedIndex += 1
            Me.strStatus = Me.loadedIndex & "|" & iLength
        Next

        objSearcher.IndexReader.Dispose()

        Me.isDownloading = False
    End Sub

    Private Sub ThreadSave()
        Dim xmlDoc As New Xml.XmlDocument
        xmlDoc.XmlResolver = Nothing

        Try
            xmlDoc.Load(dirPath & "\" & filename)
        Catch ex As Exception
            Me.lastEx = ex
        End Try

        Dim xmlNodes As Xml.XmlNodeList = Nothing

        Try
            xmlNodes = xmlDoc.SelectNodes("/ObjectList/ObjectElement")
        Catch ex As Exception
            Me.lastEx = ex
        End Try

        Dim node As Xml.XmlNode
        Dim obj As ObjectItem
        Dim i As Integer

        Me.loadedIndex = 0
        InitaliseIndex()

        ' Query the files in the XML
        For Each node In xmlNodes
            If Not Me.isDownloading Then Exit For

            If Me.GetObject(node.ChildNodes.Item(1).InnerText) Is Nothing Then
                ' Set values for the object
                obj = New ObjectItem
                obj.ID = node.ChildNodes.Item(1).InnerText
                obj.Name = node.ChildNodes.Item(0).InnerText

                ' Set the default settings for the ObjectItem, including the server name
                obj.WebAddressDetails = Me.webAddress
                obj.StatusDirectory = Me.dirPath

                ' Load the object, check if the XML entry was supported
                i = obj.Load(Me.getDownload)
                If i > 0 Then Add(obj)
                'If the object is populated successfully, add a document in the index.
                If i = 1 AndAlso objindexWriter IsNot Nothing Then
                    AddDocument(obj)
                End If
            End If

            Me.loadedIndex += 1
            Me.strStatus = Me.loadedIndex & "|" & xmlNodes.Count
        Next

        If objindexWriter IsNot Nothing Then
            objindexWriter.ForceMerge(1)
            objindexWriter.Dispose()
        End If

        'merge the files into the orginal directory so the next time the program starts it has an up to date list.

        'first empty the orginal folder via deleting all of the files.

        Dim di As IO.DirectoryInfo
        Dim fiOrg As IO.FileInfo
        di = New IO.DirectoryInfo(dirPath & "\" & srvName)

        For Each fiOrg In di.GetFiles()
            Try
                fiOrg.Delete()
            Catch ex As Exception

            End Try
        Next


        ' copy the contents of the tmp folder into the orginal folder.

        Dim dir As IO.DirectoryInfo
        Dim fi As IO.FileInfo
        dir = New IO.DirectoryInfo(dirPath & "\" & srvName & ".tmp")

        For Each fi In dir.GetFiles()
            Try
                fi.CopyTo(dirPath & "\" & srvName & "\" & fi.Name, True)
            Catch

            End Try
        Next


        Me.isDownloading = False
    End Sub

End Class
