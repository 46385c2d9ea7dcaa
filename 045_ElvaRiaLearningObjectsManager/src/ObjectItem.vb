Imports System.IO
Imports System.Xml

''' <summary>
''' A learning object (IMS content package) of a source: the LORAX ID and title of the source's list,
''' and the metadata (IMS LOM) of the package's manifest, kept as &lt;ID&gt;.xml in StatusDirectory.
''' Its package, once downloaded, is &lt;ID&gt;.zip in the same folder.
''' </summary>
Public Class ObjectItem

    Public Property ID As String = String.Empty
    Public Property Name As String = String.Empty
    Public Property Catalogue As String = String.Empty
    ''' <summary>
    ''' Nothing until the metadata names one (loadFromSource then files the object under "Local Resource").
    ''' </summary>
    Public Property Category As String
    Public Property SubCategories As String = String.Empty
    Public Property Tags As String = String.Empty
    Public Property VersionID As String = String.Empty
    Public Property VersionDate As String = String.Empty
    Public Property Description As String = String.Empty
    Public Property Producer As String = String.Empty
    ''' <summary>
    ''' The package's size in bytes.
    ''' </summary>
    Public Property FileSize As Long
    Public Property WebAddressDetails As WebAddressDetails
    Public Property DestinationCategory As New CVCategory
    Public Property StatusDirectory As String = String.Empty

    Private blMetadata As Boolean

    ''' <summary>
    ''' Reads the metadata from the manifest in StatusDirectory; with download, first fetches the manifest
    ''' from the object's server as &lt;ID&gt;.xml. Returns 1 when the metadata was read, 2 when the object
    ''' is listed on its server but its metadata could not be had, 0 when there is no manifest.
    ''' </summary>
    Public Function Load(ByVal download As Boolean) As Integer
        If String.IsNullOrEmpty(Me.ID) Then Return 0
        Dim manifestPath As String = Path.Combine(Me.StatusDirectory, Me.ID & ".xml")

        If download AndAlso Me.WebAddressDetails IsNot Nothing Then
            Dim con As New WebAddressConnection(New WebAddressDetails(Me.WebAddressDetails.ServerName))
            If con.getWebRequest(con.ServerName & "/" & Me.ID & ".xml") > 0 Then con.writeToStream(manifestPath, False)
        End If
        If Not File.Exists(manifestPath) Then Return If(download, 2, 0)

        Try
            Dim doc As New XmlDocument
            doc.XmlResolver = Nothing
            doc.Load(manifestPath)

            Dim title As String = LomText(doc, "general/title")
            If title.Length > 0 Then Me.Name = title
            Me.Description = LomText(doc, "general/description")
            Me.Tags = String.Join(", ", LomTexts(doc, "general/keyword"))
            Me.Catalogue = LomText(doc, "general/catalogentry/catalog")
            If Me.Catalogue.Length = 0 Then Me.Catalogue = LomText(doc, "general/identifier/catalog")
            Me.VersionID = LomText(doc, "lifecycle/version")
            Me.VersionDate = LomText(doc, "lifecycle/contribute/date")
            Me.Producer = LomText(doc, "lifecycle/contribute/centity")
            If Me.Producer.Length = 0 Then Me.Producer = LomText(doc, "lifecycle/contribute/entity")
            ' A vCard entity is shown by its formatted name.
            Dim fn As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(Me.Producer, "FN:([^\r\n]*)")
            If fn.Success Then Me.Producer = fn.Groups(1).Value.Trim()
            Long.TryParse(LomText(doc, "technical/size"), Me.FileSize)
            ' The first taxon of the classification is the category, the deeper ones its sub-categories.
            Dim taxons As List(Of String) = LomTexts(doc, "classification/taxonpath/taxon/entry")
            If taxons.Count > 0 Then
                Me.Category = taxons(0)
                Me.SubCategories = String.Join(", ", taxons.Skip(1))
            End If
            blMetadata = title.Length > 0
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
            blMetadata = False
        End Try
        Return If(blMetadata, 1, 2)
    End Function

    Public Function HasMetadata() As Boolean
        Return blMetadata
    End Function

    ''' <summary>
    ''' True when the package (&lt;ID&gt;.zip) is in StatusDirectory.
    ''' </summary>
    Public Function HasDownloaded() As Boolean
        Return File.Exists(Path.Combine(Me.StatusDirectory, Me.ID & ".zip"))
    End Function

    ''' <summary>
    ''' The texts of the manifest's LOM elements on a path (found by local name, whatever the namespace).
    ''' </summary>
    Private Shared Function LomTexts(ByVal doc As XmlDocument, ByVal lomPath As String) As List(Of String)
        Dim xpath As String = "//*[local-name()='lom']/" & String.Join("/", lomPath.Split("/"c).Select(Function(p) "*[local-name()='" & p & "']"))
        Return (From node As XmlNode In doc.SelectNodes(xpath) Let t = node.InnerText.Trim() Where t.Length > 0 Select t).ToList()
    End Function

    Private Shared Function LomText(ByVal doc As XmlDocument, ByVal lomPath As String) As String
        Return If(LomTexts(doc, lomPath).FirstOrDefault(), String.Empty)
    End Function
End Class
