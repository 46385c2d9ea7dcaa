'''<summary>
'''Represents a strongly typed in-memory cache of data.
'''</summary>
<Global.System.Serializable(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.Diagnostics.DebuggerStepThrough(),  _
 Global.System.ComponentModel.ToolboxItem(true)>  _
Partial Public Class ElvaRiaVideo
    Inherits Global.System.Data.DataSet
    
    Private tableCV_Videos As CV_VideosDataTable
    
    Private tableCV_VideoChapters As CV_VideoChaptersDataTable
    
    Private tableCV_Resources As CV_ResourcesDataTable
    
    Private tableVideoDetails As VideoDetailsDataTable
    
    Private tableVideoChapters As VideoChaptersDataTable
    
    Private tableResources As ResourcesDataTable
    
    Private tableCV_AccessRatings As CV_AccessRatingsDataTable
    
    Private tableVideoChapterSubtitles As VideoChapterSubtitlesDataTable
    
    Private tableCV_ImageFiles As CV_ImageFilesDataTable
    
    Private tableCV_AudioChapters As CV_AudioChaptersDataTable
    
    Private tableCV_Categories As CV_CategoriesDataTable
    
    Private tableCV_Series As CV_SeriesDataTable
    
    Private tableCV_Tags As CV_TagsDataTable
    
    Private tableDrive As DriveDataTable
    
    Private tableTags As TagsDataTable
    
    Private tableCV_TagMaps As CV_TagMapsDataTable
    
    Private relationCV_CategoriesCV_Videos As Global.System.Data.DataRelation
    
    Private relationCV_VideosCV_VideoChapters As Global.System.Data.DataRelation
    
    Private relationCV_VideosCV_Resources As Global.System.Data.DataRelation
    
    Private relationCV_VideosCV_ImageFiles As Global.System.Data.DataRelation
    
    Private relationCV_VideosCV_AudioChapters As Global.System.Data.DataRelation
    
    Private relationCV_SeriesCV_Videos As Global.System.Data.DataRelation
    
    Private relationCV_VideosCV_TagMaps As Global.System.Data.DataRelation
    
    Private relationCV_TagsCV_TagMaps As Global.System.Data.DataRelation
    
    Public Sub New()
        MyBase.New
        Me.InitClass
        Dim schemaChangedHandler As Global.System.ComponentModel.CollectionChangeEventHandler = AddressOf Me.SchemaChanged
        AddHandler Me.Tables.CollectionChanged, schemaChangedHandler
        AddHandler Me.Relations.CollectionChanged, schemaChangedHandler
    End Sub
    
    Protected Sub New(ByVal info As Global.System.Runtime.Serialization.SerializationInfo, ByVal context As Global.System.Runtime.Serialization.StreamingContext)
        MyBase.New
        Dim strSchema As String = CType(info.GetValue("XmlSchema", GetType(String)),String)
        If (Not (strSchema) Is Nothing) Then
            Dim ds As Global.System.Data.DataSet = New Global.System.Data.DataSet
            ds.ReadXmlSchema(New Global.System.Xml.XmlTextReader(New Global.System.IO.StringReader(strSchema)))
            If (Not (ds.Tables("CV_Videos")) Is Nothing) Then
                Me.Tables.Add(New CV_VideosDataTable(ds.Tables("CV_Videos")))
            End If
            If (Not (ds.Tables("CV_VideoChapters")) Is Nothing) Then
                Me.Tables.Add(New CV_VideoChaptersDataTable(ds.Tables("CV_VideoChapters")))
            End If
            If (Not (ds.Tables("CV_Resources")) Is Nothing) Then
                Me.Tables.Add(New CV_ResourcesDataTable(ds.Tables("CV_Resources")))
            End If
            If (Not (ds.Tables("VideoDetails")) Is Nothing) Then
                Me.Tables.Add(New VideoDetailsDataTable(ds.Tables("VideoDetails")))
            End If
            If (Not (ds.Tables("VideoChapters")) Is Nothing) Then
                Me.Tables.Add(New VideoChaptersDataTable(ds.Tables("VideoChapters")))
            End If
            If (Not (ds.Tables("Resources")) Is Nothing) Then
                Me.Tables.Add(New ResourcesDataTable(ds.Tables("Resources")))
            End If
            If (Not (ds.Tables("CV_AccessRatings")) Is Nothing) Then
                Me.Tables.Add(New CV_AccessRatingsDataTable(ds.Tables("CV_AccessRatings")))
            End If
            If (Not (ds.Tables("VideoChapterSubtitles")) Is Nothing) Then
                Me.Tables.Add(New VideoChapterSubtitlesDataTable(ds.Tables("VideoChapterSubtitles")))
            End If
            If (Not (ds.Tables("CV_ImageFiles")) Is Nothing) Then
                Me.Tables.Add(New CV_ImageFilesDataTable(ds.Tables("CV_ImageFiles")))
            End If
            If (Not (ds.Tables("CV_AudioChapters")) Is Nothing) Then
                Me.Tables.Add(New CV_AudioChaptersDataTable(ds.Tables("CV_AudioChapters")))
            End If
            If (Not (ds.Tables("CV_Categories")) Is Nothing) Then
                Me.Tables.Add(New CV_CategoriesDataTable(ds.Tables("CV_Categories")))
            End If
            If (Not (ds.Tables("CV_Series")) Is Nothing) Then
                Me.Tables.Add(New CV_SeriesDataTable(ds.Tables("CV_Series")))
            End If
            If (Not (ds.Tables("CV_Tags")) Is Nothing) Then
                Me.Tables.Add(New CV_TagsDataTable(ds.Tables("CV_Tags")))
            End If
            If (Not (ds.Tables("Drive")) Is Nothing) Then
                Me.Tables.Add(New DriveDataTable(ds.Tables("Drive")))
            End If
            If (Not (ds.Tables("Tags")) Is Nothing) Then
                Me.Tables.Add(New TagsDataTable(ds.Tables("Tags")))
            End If
            If (Not (ds.Tables("CV_TagMaps")) Is Nothing) Then
                Me.Tables.Add(New CV_TagMapsDataTable(ds.Tables("CV_TagMaps")))
            End If
            Me.DataSetName = ds.DataSetName
            Me.Prefix = ds.Prefix
            Me.Namespace = ds.Namespace
            Me.Locale = ds.Locale
            Me.CaseSensitive = ds.CaseSensitive
            Me.EnforceConstraints = ds.EnforceConstraints
            Me.Merge(ds, false, Global.System.Data.MissingSchemaAction.Add)
            Me.InitVars
        Else
            Me.InitClass
        End If
        Me.GetSerializationData(info, context)
        Dim schemaChangedHandler As Global.System.ComponentModel.CollectionChangeEventHandler = AddressOf Me.SchemaChanged
        AddHandler Me.Tables.CollectionChanged, schemaChangedHandler
        AddHandler Me.Relations.CollectionChanged, schemaChangedHandler
    End Sub
    
    <Global.System.ComponentModel.Browsable(false),  _
     Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>  _
    Public ReadOnly Property CV_Videos() As CV_VideosDataTable
        Get
            Return Me.tableCV_Videos
        End Get
    End Property
    
    <Global.System.ComponentModel.Browsable(false),  _
     Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>  _
    Public ReadOnly Property CV_VideoChapters() As CV_VideoChaptersDataTable
        Get
            Return Me.tableCV_VideoChapters
        End Get
    End Property
    
    <Global.System.ComponentModel.Browsable(false),  _
     Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>  _
    Public ReadOnly Property CV_Resources() As CV_ResourcesDataTable
        Get
            Return Me.tableCV_Resources
        End Get
    End Property
    
    <Global.System.ComponentModel.Browsable(false),  _
     Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>  _
    Public ReadOnly Property VideoDetails() As VideoDetailsDataTable
        Get
            Return Me.tableVideoDetails
        End Get
    End Property
    
    <Global.System.ComponentModel.Browsable(false),  _
     Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>  _
    Public ReadOnly Property VideoChapters() As VideoChaptersDataTable
        Get
            Return Me.tableVideoChapters
        End Get
    End Property
    
    <Global.System.ComponentModel.Browsable(false),  _
     Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>  _
    Public ReadOnly Property Resources() As ResourcesDataTable
        Get
            Return Me.tableResources
        End Get
    End Property
    
    <Global.System.ComponentModel.Browsable(false),  _
     Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>  _
    Public ReadOnly Property CV_AccessRatings() As CV_AccessRatingsDataTable
        Get
            Return Me.tableCV_AccessRatings
        End Get
    End Property
    
    <Global.System.ComponentModel.Browsable(false),  _
     Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>  _
    Public ReadOnly Property VideoChapterSubtitles() As VideoChapterSubtitlesDataTable
        Get
            Return Me.tableVideoChapterSubtitles
        End Get
    End Property
    
    <Global.System.ComponentModel.Browsable(false),  _
     Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>  _
    Public ReadOnly Property CV_ImageFiles() As CV_ImageFilesDataTable
        Get
            Return Me.tableCV_ImageFiles
        End Get
    End Property
    
    <Global.System.ComponentModel.Browsable(false),  _
     Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>  _
    Public ReadOnly Property CV_AudioChapters() As CV_AudioChaptersDataTable
        Get
            Return Me.tableCV_AudioChapters
        End Get
    End Property
    
    <Global.System.ComponentModel.Browsable(false),  _
     Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>  _
    Public ReadOnly Property CV_Categories() As CV_CategoriesDataTable
        Get
            Return Me.tableCV_Categories
        End Get
    End Property
    
    <Global.System.ComponentModel.Browsable(false),  _
     Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>  _
    Public ReadOnly Property CV_Series() As CV_SeriesDataTable
        Get
            Return Me.tableCV_Series
        End Get
    End Property
    
    <Global.System.ComponentModel.Browsable(false),  _
     Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>  _
    Public ReadOnly Property CV_Tags() As CV_TagsDataTable
        Get
            Return Me.tableCV_Tags
        End Get
    End Property
    
    <Global.System.ComponentModel.Browsable(false),  _
     Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>  _
    Public ReadOnly Property Drive() As DriveDataTable
        Get
            Return Me.tableDrive
        End Get
    End Property
    
    <Global.System.ComponentModel.Browsable(false),  _
     Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>  _
    Public ReadOnly Property Tags() As TagsDataTable
        Get
            Return Me.tableTags
        End Get
    End Property
    
    <Global.System.ComponentModel.Browsable(false),  _
     Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>  _
    Public ReadOnly Property CV_TagMaps() As CV_TagMapsDataTable
        Get
            Return Me.tableCV_TagMaps
        End Get
    End Property
    
    Public Overrides Function Clone() As Global.System.Data.DataSet
        Dim cln As ElvaRiaVideo = CType(MyBase.Clone,ElvaRiaVideo)
        cln.InitVars
        Return cln
    End Function
    
    Protected Overrides Function ShouldSerializeTables() As Boolean
        Return false
    End Function
    
    Protected Overrides Function ShouldSerializeRelations() As Boolean
        Return false
    End Function
    
    Protected Overrides Sub ReadXmlSerializable(ByVal reader As Global.System.Xml.XmlReader)
        Me.Reset
        Dim ds As Global.System.Data.DataSet = New Global.System.Data.DataSet
        ds.ReadXml(reader)
        If (Not (ds.Tables("CV_Videos")) Is Nothing) Then
            Me.Tables.Add(New CV_VideosDataTable(ds.Tables("CV_Videos")))
        End If
        If (Not (ds.Tables("CV_VideoChapters")) Is Nothing) Then
            Me.Tables.Add(New CV_VideoChaptersDataTable(ds.Tables("CV_VideoChapters")))
        End If
        If (Not (ds.Tables("CV_Resources")) Is Nothing) Then
            Me.Tables.Add(New CV_ResourcesDataTable(ds.Tables("CV_Resources")))
        End If
        If (Not (ds.Tables("VideoDetails")) Is Nothing) Then
            Me.Tables.Add(New VideoDetailsDataTable(ds.Tables("VideoDetails")))
        End If
        If (Not (ds.Tables("VideoChapters")) Is Nothing) Then
            Me.Tables.Add(New VideoChaptersDataTable(ds.Tables("VideoChapters")))
        End If
        If (Not (ds.Tables("Resources")) Is Nothing) Then
            Me.Tables.Add(New ResourcesDataTable(ds.Tables("Resources")))
        End If
        If (Not (ds.Tables("CV_AccessRatings")) Is Nothing) Then
            Me.Tables.Add(New CV_AccessRatingsDataTable(ds.Tables("CV_AccessRatings")))
        End If
        If (Not (ds.Tables("VideoChapterSubtitles")) Is Nothing) Then
            Me.Tables.Add(New VideoChapterSubtitlesDataTable(ds.Tables("VideoChapterSubtitles")))
        End If
        If (Not (ds.Tables("CV_ImageFiles")) Is Nothing) Then
            Me.Tables.Add(New CV_ImageFilesDataTable(ds.Tables("CV_ImageFiles")))
        End If
        If (Not (ds.Tables("CV_AudioChapters")) Is Nothing) Then
            Me.Tables.Add(New CV_AudioChaptersDataTable(ds.Tables("CV_AudioChapters")))
        End If
        If (Not (ds.Tables("CV_Categories")) Is Nothing) Then
            Me.Tables.Add(New CV_CategoriesDataTable(ds.Tables("CV_Categories")))
        End If
        If (Not (ds.Tables("CV_Series")) Is Nothing) Then
            Me.Tables.Add(New CV_SeriesDataTable(ds.Tables("CV_Series")))
        End If
        If (Not (ds.Tables("CV_Tags")) Is Nothing) Then
            Me.Tables.Add(New CV_TagsDataTable(ds.Tables("CV_Tags")))
        End If
        If (Not (ds.Tables("Drive")) Is Nothing) Then
            Me.Tables.Add(New DriveDataTable(ds.Tables("Drive")))
        End If
        If (Not (ds.Tables("Tags")) Is Nothing) Then
            Me.Tables.Add(New TagsDataTable(ds.Tables("Tags")))
        End If
        If (Not (ds.Tables("CV_TagMaps")) Is Nothing) Then
            Me.Tables.Add(New CV_TagMapsDataTable(ds.Tables("CV_TagMaps")))
        End If
        Me.DataSetName = ds.DataSetName
        Me.Prefix = ds.Prefix
        Me.Namespace = ds.Namespace
        Me.Locale = ds.Locale
        Me.CaseSensitive = ds.CaseSensitive
        Me.EnforceConstraints = ds.EnforceConstraints
        Me.Merge(ds, false, Global.System.Data.MissingSchemaAction.Add)
        Me.InitVars
    End Sub
    
    Protected Overrides Function GetSchemaSerializable() As Global.System.Xml.Schema.XmlSchema
        Dim stream As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream
        Me.WriteXmlSchema(New Global.System.Xml.XmlTextWriter(stream, Nothing))
        stream.Position = 0
        Return Global.System.Xml.Schema.XmlSchema.Read(New Global.System.Xml.XmlTextReader(stream), Nothing)
    End Function
    
    Friend Sub InitVars()
        Me.tableCV_Videos = CType(Me.Tables("CV_Videos"),CV_VideosDataTable)
        If (Not (Me.tableCV_Videos) Is Nothing) Then
            Me.tableCV_Videos.InitVars
        End If
        Me.tableCV_VideoChapters = CType(Me.Tables("CV_VideoChapters"),CV_VideoChaptersDataTable)
        If (Not (Me.tableCV_VideoChapters) Is Nothing) Then
            Me.tableCV_VideoChapters.InitVars
        End If
        Me.tableCV_Resources = CType(Me.Tables("CV_Resources"),CV_ResourcesDataTable)
        If (Not (Me.tableCV_Resources) Is Nothing) Then
            Me.tableCV_Resources.InitVars
        End If
        Me.tableVideoDetails = CType(Me.Tables("VideoDetails"),VideoDetailsDataTable)
        If (Not (Me.tableVideoDetails) Is Nothing) Then
            Me.tableVideoDetails.InitVars
        End If
        Me.tableVideoChapters = CType(Me.Tables("VideoChapters"),VideoChaptersDataTable)
        If (Not (Me.tableVideoChapters) Is Nothing) Then
            Me.tableVideoChapters.InitVars
        End If
        Me.tableResources = CType(Me.Tables("Resources"),ResourcesDataTable)
        If (Not (Me.tableResources) Is Nothing) Then
            Me.tableResources.InitVars
        End If
        Me.tableCV_AccessRatings = CType(Me.Tables("CV_AccessRatings"),CV_AccessRatingsDataTable)
        If (Not (Me.tableCV_AccessRatings) Is Nothing) Then
            Me.tableCV_AccessRatings.InitVars
        End If
        Me.tableVideoChapterSubtitles = CType(Me.Tables("VideoChapterSubtitles"),VideoChapterSubtitlesDataTable)
        If (Not (Me.tableVideoChapterSubtitles) Is Nothing) Then
            Me.tableVideoChapterSubtitles.InitVars
        End If
        Me.tableCV_ImageFiles = CType(Me.Tables("CV_ImageFiles"),CV_ImageFilesDataTable)
        If (Not (Me.tableCV_ImageFiles) Is Nothing) Then
            Me.tableCV_ImageFiles.InitVars
        End If
        Me.tableCV_AudioChapters = CType(Me.Tables("CV_AudioChapters"),CV_AudioChaptersDataTable)
        If (Not (Me.tableCV_AudioChapters) Is Nothing) Then
            Me.tableCV_AudioChapters.InitVars
        End If
        Me.tableCV_Categories = CType(Me.Tables("CV_Categories"),CV_CategoriesDataTable)
        If (Not (Me.tableCV_Categories) Is Nothing) Then
            Me.tableCV_Categories.InitVars
        End If
        Me.tableCV_Series = CType(Me.Tables("CV_Series"),CV_SeriesDataTable)
        If (Not (Me.tableCV_Series) Is Nothing) Then
            Me.tableCV_Series.InitVars
        End If
        Me.tableCV_Tags = CType(Me.Tables("CV_Tags"),CV_TagsDataTable)
        If (Not (Me.tableCV_Tags) Is Nothing) Then
            Me.tableCV_Tags.InitVars
        End If
        Me.tableDrive = CType(Me.Tables("Drive"),DriveDataTable)
        If (Not (Me.tableDrive) Is Nothing) Then
            Me.tableDrive.InitVars
        End If
        Me.tableTags = CType(Me.Tables("Tags"),TagsDataTable)
        If (Not (Me.tableTags) Is Nothing) Then
            Me.tableTags.InitVars
        End If
        Me.tableCV_TagMaps = CType(Me.Tables("CV_TagMaps"),CV_TagMapsDataTable)
        If (Not (Me.tableCV_TagMaps) Is Nothing) Then
            Me.tableCV_TagMaps.InitVars
        End If
        Me.relationCV_CategoriesCV_Videos = Me.Relations("CV_CategoriesCV_Videos")
        Me.relationCV_VideosCV_VideoChapters = Me.Relations("CV_VideosCV_VideoChapters")
        Me.relationCV_VideosCV_Resources = Me.Relations("CV_VideosCV_Resources")
        Me.relationCV_VideosCV_ImageFiles = Me.Relations("CV_VideosCV_ImageFiles")
        Me.relationCV_VideosCV_AudioChapters = Me.Relations("CV_VideosCV_AudioChapters")
        Me.relationCV_SeriesCV_Videos = Me.Relations("CV_SeriesCV_Videos")
        Me.relationCV_VideosCV_TagMaps = Me.Relations("CV_VideosCV_TagMaps")
        Me.relationCV_TagsCV_TagMaps = Me.Relations("CV_TagsCV_TagMaps")
    End Sub
    
    Private Sub InitClass()
        Me.DataSetName = "ElvaRiaVideo"
        Me.Prefix = ""
        Me.Namespace = "http://tempuri.org/ElvaRiaVideo.xsd"
        Me.Locale = New Global.System.Globalization.CultureInfo("en-US")
        Me.CaseSensitive = false
        Me.EnforceConstraints = true
        Me.tableCV_Videos = New CV_VideosDataTable
        Me.Tables.Add(Me.tableCV_Videos)
        Me.tableCV_VideoChapters = New CV_VideoChaptersDataTable
        Me.Tables.Add(Me.tableCV_VideoChapters)
        Me.tableCV_Resources = New CV_ResourcesDataTable
        Me.Tables.Add(Me.tableCV_Resources)
        Me.tableVideoDetails = New VideoDetailsDataTable
        Me.Tables.Add(Me.tableVideoDetails)
        Me.tableVideoChapters = New VideoChaptersDataTable
        Me.Tables.Add(Me.tableVideoChapters)
        Me.tableResources = New ResourcesDataTable
        Me.Tables.Add(Me.tableResources)
        Me.tableCV_AccessRatings = New CV_AccessRatingsDataTable
        Me.Tables.Add(Me.tableCV_AccessRatings)
        Me.tableVideoChapterSubtitles = New VideoChapterSubtitlesDataTable
        Me.Tables.Add(Me.tableVideoChapterSubtitles)
        Me.tableCV_ImageFiles = New CV_ImageFilesDataTable
        Me.Tables.Add(Me.tableCV_ImageFiles)
        Me.tableCV_AudioChapters = New CV_AudioChaptersDataTable
        Me.Tables.Add(Me.tableCV_AudioChapters)
        Me.tableCV_Categories = New CV_CategoriesDataTable
        Me.Tables.Add(Me.tableCV_Categories)
        Me.tableCV_Series = New CV_SeriesDataTable
        Me.Tables.Add(Me.tableCV_Series)
        Me.tableCV_Tags = New CV_TagsDataTable
        Me.Tables.Add(Me.tableCV_Tags)
        Me.tableDrive = New DriveDataTable
        Me.Tables.Add(Me.tableDrive)
        Me.tableTags = New TagsDataTable
        Me.Tables.Add(Me.tableTags)
        Me.tableCV_TagMaps = New CV_TagMapsDataTable
        Me.Tables.Add(Me.tableCV_TagMaps)
        Dim fkc As Global.System.Data.ForeignKeyConstraint
        fkc = New Global.System.Data.ForeignKeyConstraint("CV_CategoriesCV_Videos", New Global.System.Data.DataColumn() {Me.tableCV_Categories.IDColumn}, New Global.System.Data.DataColumn() {Me.tableCV_Videos.CategoryIDColumn})
        Me.tableCV_Videos.Constraints.Add(fkc)
        fkc.AcceptRejectRule = Global.System.Data.AcceptRejectRule.None
        fkc.DeleteRule = Global.System.Data.Rule.Cascade
        fkc.UpdateRule = Global.System.Data.Rule.Cascade
        fkc = New Global.System.Data.ForeignKeyConstraint("CV_SeriesCV_Videos", New Global.System.Data.DataColumn() {Me.tableCV_Series.IDColumn}, New Global.System.Data.DataColumn() {Me.tableCV_Videos.SeriesIDColumn})
        Me.tableCV_Videos.Constraints.Add(fkc)
        fkc.AcceptRejectRule = Global.System.Data.AcceptRejectRule.None
        fkc.DeleteRule = Global.System.Data.Rule.Cascade
        fkc.UpdateRule = Global.System.Data.Rule.Cascade
        fkc = New Global.System.Data.ForeignKeyConstraint("CV_VideosCV_VideoChapters", New Global.System.Data.DataColumn() {Me.tableCV_Videos.IDColumn}, New Global.System.Data.DataColumn() {Me.tableCV_VideoChapters.VideoIDColumn})
        Me.tableCV_VideoChapters.Constraints.Add(fkc)
        fkc.AcceptRejectRule = Global.System.Data.AcceptRejectRule.None
        fkc.DeleteRule = Global.System.Data.Rule.Cascade
        fkc.UpdateRule = Global.System.Data.Rule.Cascade
        fkc = New Global.System.Data.ForeignKeyConstraint("CV_VideosCV_Resources", New Global.System.Data.DataColumn() {Me.tableCV_Videos.IDColumn}, New Global.System.Data.DataColumn() {Me.tableCV_Resources.VideoIDColumn})
        Me.tableCV_Resources.Constraints.Add(fkc)
        fkc.AcceptRejectRule = Global.System.Data.AcceptRejectRule.None
        fkc.DeleteRule = Global.System.Data.Rule.Cascade
        fkc.UpdateRule = Global.System.Data.Rule.Cascade
        fkc = New Global.System.Data.ForeignKeyConstraint("CV_VideosCV_ImageFiles", New Global.System.Data.DataColumn() {Me.tableCV_Videos.IDColumn}, New Global.System.Data.DataColumn() {Me.tableCV_ImageFiles.ImageIDColumn})
        Me.tableCV_ImageFiles.Constraints.Add(fkc)
        fkc.AcceptRejectRule = Global.System.Data.AcceptRejectRule.None
        fkc.DeleteRule = Global.System.Data.Rule.Cascade
        fkc.UpdateRule = Global.System.Data.Rule.Cascade
        fkc = New Global.System.Data.ForeignKeyConstraint("CV_VideosCV_AudioChapters", New Global.System.Data.DataColumn() {Me.tableCV_Videos.IDColumn}, New Global.System.Data.DataColumn() {Me.tableCV_AudioChapters.AudioIDColumn})
        Me.tableCV_AudioChapters.Constraints.Add(fkc)
        fkc.AcceptRejectRule = Global.System.Data.AcceptRejectRule.None
        fkc.DeleteRule = Global.System.Data.Rule.Cascade
        fkc.UpdateRule = Global.System.Data.Rule.Cascade
        fkc = New Global.System.Data.ForeignKeyConstraint("CV_VideosCV_TagMaps", New Global.System.Data.DataColumn() {Me.tableCV_Videos.IDColumn}, New Global.System.Data.DataColumn() {Me.tableCV_TagMaps.VideoIDColumn})
        Me.tableCV_TagMaps.Constraints.Add(fkc)
        fkc.AcceptRejectRule = Global.System.Data.AcceptRejectRule.None
        fkc.DeleteRule = Global.System.Data.Rule.Cascade
        fkc.UpdateRule = Global.System.Data.Rule.Cascade
        fkc = New Global.System.Data.ForeignKeyConstraint("CV_TagsCV_TagMaps", New Global.System.Data.DataColumn() {Me.tableCV_Tags.IDColumn}, New Global.System.Data.DataColumn() {Me.tableCV_TagMaps.TagIDColumn})
        Me.tableCV_TagMaps.Constraints.Add(fkc)
        fkc.AcceptRejectRule = Global.System.Data.AcceptRejectRule.None
        fkc.DeleteRule = Global.System.Data.Rule.Cascade
        fkc.UpdateRule = Global.System.Data.Rule.Cascade
        Me.relationCV_CategoriesCV_Videos = New Global.System.Data.DataRelation("CV_CategoriesCV_Videos", New Global.System.Data.DataColumn() {Me.tableCV_Categories.IDColumn}, New Global.System.Data.DataColumn() {Me.tableCV_Videos.CategoryIDColumn}, false)
        Me.Relations.Add(Me.relationCV_CategoriesCV_Videos)
        Me.relationCV_VideosCV_VideoChapters = New Global.System.Data.DataRelation("CV_VideosCV_VideoChapters", New Global.System.Data.DataColumn() {Me.tableCV_Videos.IDColumn}, New Global.System.Data.DataColumn() {Me.tableCV_VideoChapters.VideoIDColumn}, false)
        Me.Relations.Add(Me.relationCV_VideosCV_VideoChapters)
        Me.relationCV_VideosCV_Resources = New Global.System.Data.DataRelation("CV_VideosCV_Resources", New Global.System.Data.DataColumn() {Me.tableCV_Videos.IDColumn}, New Global.System.Data.DataColumn() {Me.tableCV_Resources.VideoIDColumn}, false)
        Me.Relations.Add(Me.relationCV_VideosCV_Resources)
        Me.relationCV_VideosCV_ImageFiles = New Global.System.Data.DataRelation("CV_VideosCV_ImageFiles", New Global.System.Data.DataColumn() {Me.tableCV_Videos.IDColumn}, New Global.System.Data.DataColumn() {Me.tableCV_ImageFiles.ImageIDColumn}, false)
        Me.Relations.Add(Me.relationCV_VideosCV_ImageFiles)
        Me.relationCV_VideosCV_AudioChapters = New Global.System.Data.DataRelation("CV_VideosCV_AudioChapters", New Global.System.Data.DataColumn() {Me.tableCV_Videos.IDColumn}, New Global.System.Data.DataColumn() {Me.tableCV_AudioChapters.AudioIDColumn}, false)
        Me.Relations.Add(Me.relationCV_VideosCV_AudioChapters)
        Me.relationCV_SeriesCV_Videos = New Global.System.Data.DataRelation("CV_SeriesCV_Videos", New Global.System.Data.DataColumn() {Me.tableCV_Series.IDColumn}, New Global.System.Data.DataColumn() {Me.tableCV_Videos.SeriesIDColumn}, false)
        Me.Relations.Add(Me.relationCV_SeriesCV_Videos)
        Me.relationCV_VideosCV_TagMaps = New Global.System.Data.DataRelation("CV_VideosCV_TagMaps", New Global.System.Data.DataColumn() {Me.tableCV_Videos.IDColumn}, New Global.System.Data.DataColumn() {Me.tableCV_TagMaps.VideoIDColumn}, false)
        Me.Relations.Add(Me.relationCV_VideosCV_TagMaps)
        Me.relationCV_TagsCV_TagMaps = New Global.System.Data.DataRelation("CV_TagsCV_TagMaps", New Global.System.Data.DataColumn() {Me.tableCV_Tags.IDColumn}, New Global.System.Data.DataColumn() {Me.tableCV_TagMaps.TagIDColumn}, false)
        Me.Relations.Add(Me.relationCV_TagsCV_TagMaps)
    End Sub
    
    Private Function ShouldSerializeCV_Videos() As Boolean
        Return false
    End Function
    
    Private Function ShouldSerializeCV_VideoChapters() As Boolean
        Return false
    End Function
    
    Private Function ShouldSerializeCV_Resources() As Boolean
        Return false
    End Function
    
    Private Function ShouldSerializeVideoDetails() As Boolean
        Return false
    End Function
    
    Private Function ShouldSerializeVideoChapters() As Boolean
        Return false
    End Function
    
    Private Function ShouldSerializeResources() As Boolean
        Return false
    End Function
    
    Private Function ShouldSerializeCV_AccessRatings() As Boolean
        Return false
    End Function
    
    Private Function ShouldSerializeVideoChapterSubtitles() As Boolean
        Return false
    End Function
    
    Private Function ShouldSerializeCV_ImageFiles() As Boolean
        Return false
    End Function
    
    Private Function ShouldSerializeCV_AudioChapters() As Boolean
        Return false
    End Function
    
    Private Function ShouldSerializeCV_Categories() As Boolean
        Return false
    End Function
    
    Private Function ShouldSerializeCV_Series() As Boolean
        Return false
    End Function
    
    Private Function ShouldSerializeCV_Tags() As Boolean
        Return false
    End Function
    
    Private Function ShouldSerializeDrive() As Boolean
        Return false
    End Function
    
    Private Function ShouldSerializeTags() As Boolean
        Return false
    End Function
    
    Private Function ShouldSerializeCV_TagMaps() As Boolean
        Return false
    End Function
    
    Private Sub SchemaChanged(ByVal sender As Object, ByVal e As Global.System.ComponentModel.CollectionChangeEventArgs)
        If (e.Action = Global.System.ComponentModel.CollectionChangeAction.Remove) Then
            Me.InitVars
        End If
    End Sub
    
End Class
