''' <summary>
''' Holds one catalogue record as a five-cell XPTable row so it can be shown in a grid and also
''' passed anywhere an ICvdbRecord is expected. Most record fields are plain auto-properties that
''' never reach the screen. ID, Title and HomeDirectLink are stored only in their cells, so the grid
''' and the record view share one value. Status and LastUpdate are row-only display values outside
''' the record interface. The parameterless constructor must build the cells before any cell-backed
''' property is touched, and the copying constructor relies on that by chaining to it first.
''' </summary>
Friend Class ProcessStateInfoRow
    Inherits XPTable.Models.Row
    Implements ElvaRiaPackageUtil.ICvdbRecord

    ''' <summary>
    ''' These auto-properties keep the record data that has no column, so copying a record into the
    ''' row and reading it back through ICvdbRecord loses nothing even though only five values are
    ''' shown.
    ''' </summary>
    Public Property Attributes As Integer Implements ElvaRiaPackageUtil.ICvdbRecord.Attributes
    Public Property AudienceRatingID As Integer Implements ElvaRiaPackageUtil.ICvdbRecord.AudienceRatingID
    Public Property CategoryID As Integer Implements ElvaRiaPackageUtil.ICvdbRecord.CategoryID
    Public Property CopyrightNotice As String Implements ElvaRiaPackageUtil.ICvdbRecord.CopyrightNotice
    Public Property CoverImageFileName As String Implements ElvaRiaPackageUtil.ICvdbRecord.CoverImageFileName
    Public Property Description As String Implements ElvaRiaPackageUtil.ICvdbRecord.Description
    Public Property Distributor As String Implements ElvaRiaPackageUtil.ICvdbRecord.Distributor
    Public Property Duration As String Implements ElvaRiaPackageUtil.ICvdbRecord.Duration
    Public Property GlobalID As Integer Implements ElvaRiaPackageUtil.ICvdbRecord.GlobalID
    Public Property GradeLevel As String Implements ElvaRiaPackageUtil.ICvdbRecord.GradeLevel
    Public Property HomeHtmlLink As String Implements ElvaRiaPackageUtil.ICvdbRecord.HomeHtmlLink
    Public Property HomeID As Integer Implements ElvaRiaPackageUtil.ICvdbRecord.HomeID
    Public Property HomeStatus As Integer Implements ElvaRiaPackageUtil.ICvdbRecord.HomeStatus
    Public Property Identifier As String Implements ElvaRiaPackageUtil.ICvdbRecord.Identifier
    Public Property IntendedAudienceValue As Integer Implements ElvaRiaPackageUtil.ICvdbRecord.IntendedAudienceValue
    Public Property IsExportable As Boolean Implements ElvaRiaPackageUtil.ICvdbRecord.IsExportable
    Public Property LicenseKey As String Implements ElvaRiaPackageUtil.ICvdbRecord.LicenseKey
    Public Property LocationReference As Long Implements ElvaRiaPackageUtil.ICvdbRecord.LocationReference
    Public Property Package_Type As ElvaRiaPackageUtil.ClkPackage.ObjectType Implements ElvaRiaPackageUtil.ICvdbRecord.Package_Type
    Public Property PermissionValue As Integer Implements ElvaRiaPackageUtil.ICvdbRecord.PermissionValue
    Public Property Producer As String Implements ElvaRiaPackageUtil.ICvdbRecord.Producer
    Public Property ProtectedKey As String Implements ElvaRiaPackageUtil.ICvdbRecord.ProtectedKey
    Public Property ProtectedValue As Integer Implements ElvaRiaPackageUtil.ICvdbRecord.ProtectedValue
    Public Property Publisher As String Implements ElvaRiaPackageUtil.ICvdbRecord.Publisher
    Public Property SeriesID As Integer Implements ElvaRiaPackageUtil.ICvdbRecord.SeriesID
    Public Property Source As String Implements ElvaRiaPackageUtil.ICvdbRecord.Source
    Public Property SourceUrl As String Implements ElvaRiaPackageUtil.ICvdbRecord.SourceUrl
    Public Property Year As String Implements ElvaRiaPackageUtil.ICvdbRecord.Year
    Public Property DateBroadcast As Date? Implements ElvaRiaPackageUtil.ICvdbRecord.DateBroadcast

#Region " Cells "

    ''' <summary>
    ''' Each cell is both the display and the only storage for its property, so these fields stay
    ''' Nothing until the parameterless constructor runs, and any property access before that fails.
    ''' </summary>
    Private numberCell As XPTable.Models.Cell
    Private titleCell As XPTable.Models.Cell
    Private statusCell As XPTable.Models.Cell
    Private linkCell As XPTable.Models.Cell
    Private lastUpdateCell As XPTable.Models.Cell

#End Region

#Region " Properties "

    Public Property ID As Integer Implements ElvaRiaPackageUtil.ICvdbRecord.ID
        Get
            ' A fresh cell has no Data, so an unset row reports ID 0 instead of failing in CInt.
            If numberCell.Data Is Nothing Then
                Return 0
            Else
                Return CInt(numberCell.Data)
            End If
        End Get
        Set(ByVal value As Integer)
            ' Writing only on change avoids touching the cell when the value is already shown.
            If numberCell.Data <> value Then
                numberCell.Data = value
            End If
        End Set
    End Property

    Public Property Title As String Implements ElvaRiaPackageUtil.ICvdbRecord.Title
        Get
            Return titleCell.Text
        End Get
        Set(ByVal value As String)
            ' Setting the title also resets the tooltip to the full text, so a custom TitleToolTip
            ' survives only until the title changes to a different value.
            If titleCell.Text <> value Then
                titleCell.Text = value
                titleCell.ToolTipText = value
            End If
        End Set
    End Property

    Public Property TitleToolTip As String
        Get
            Return titleCell.ToolTipText
        End Get
        Set(ByVal value As String)
            If titleCell.ToolTipText <> value Then
                titleCell.ToolTipText = value
            End If
        End Set
    End Property


    Public Property Status As String
        Get
            Return statusCell.Text
        End Get
        Set(ByVal value As String)
            ' Like Title, a status change overwrites any tooltip set through StatusToolTip, while
            ' setting the same status again leaves it alone.
            If statusCell.Text <> value Then
                statusCell.Text = value
                statusCell.ToolTipText = value
            End If
        End Set
    End Property

    Public Property StatusToolTip As String
        Get
            Return statusCell.ToolTipText
        End Get
        Set(ByVal value As String)
            If statusCell.ToolTipText <> value Then
                statusCell.ToolTipText = value
            End If
        End Set
    End Property

    Public Property HomeDirectLink As String Implements ElvaRiaPackageUtil.ICvdbRecord.HomeDirectLink
        Get
            Return linkCell.Text
        End Get
        Set(ByVal value As String)
            ' The link is shown as its own tooltip so a long link truncated in the column can
            ' still be read in full.
            If linkCell.Text <> value Then
                linkCell.Text = value
                linkCell.ToolTipText = value
            End If
        End Set
    End Property


    Public Property LastUpdate As Date
        Get
            ' This reads Data rather than Text, so callers get the original Date and not the
            ' displayed string.
            Return CDate(lastUpdateCell.Data)
        End Get
        Set(ByVal value As Date)
            ' The check compares display strings, not dates, so two times that differ only in
            ' milliseconds, such as 10:15:30.100 and 10:15:30.900, format alike, and the second
            ' value is not stored in Data.
            If lastUpdateCell.Text <> value.ToString Then
                lastUpdateCell.Text = value.ToString
                lastUpdateCell.Data = value
            End If
        End Set
    End Property

#End Region

#Region " Constructors "

    Public Sub New()
        MyBase.New()
        ' The cells are added in column order (number, title, status, link, last update), and the
        ' row matches cells to columns by position, so changing this order moves values into other
        ' columns.
        numberCell = New XPTable.Models.Cell
        MyBase.Cells.Add(numberCell)
        titleCell = New XPTable.Models.Cell
        MyBase.Cells.Add(titleCell)
        statusCell = New XPTable.Models.Cell
        MyBase.Cells.Add(statusCell)
        linkCell = New XPTable.Models.Cell
        MyBase.Cells.Add(linkCell)
        lastUpdateCell = New XPTable.Models.Cell
        MyBase.Cells.Add(lastUpdateCell)
    End Sub

    Public Sub New(ByVal record As ElvaRiaPackageUtil.ICvdbRecord)
        ' Chaining to the parameterless constructor first is required because ID, Title and
        ' HomeDirectLink write into cells that must already exist. Status and LastUpdate are not
        ' part of the record, so they stay empty after the copy.
        Me.New()
        Attributes = record.Attributes
        AudienceRatingID = record.AudienceRatingID
        CategoryID = record.CategoryID
        CopyrightNotice = record.CopyrightNotice
        CoverImageFileName = record.CoverImageFileName
        Description = record.Description
        Distributor = record.Distributor
        Duration = record.Duration
        GlobalID = record.GlobalID
        GradeLevel = record.GradeLevel
        HomeDirectLink = record.HomeDirectLink
        HomeHtmlLink = record.HomeHtmlLink
        HomeID = record.HomeID
        HomeStatus = record.HomeStatus
        ID = record.ID
        Identifier = record.Identifier
        IntendedAudienceValue = record.IntendedAudienceValue
        IsExportable = record.IsExportable
        LicenseKey = record.LicenseKey
        LocationReference = record.LocationReference
        Package_Type = record.Package_Type
        Producer = record.Producer
        ProtectedKey = record.ProtectedKey
        ProtectedValue = record.ProtectedValue
        Publisher = record.Publisher
        SeriesID = record.SeriesID
        Source = record.Source
        SourceUrl = record.SourceUrl
        ' Assigning Title through its setter also fills the title tooltip, so copied rows show the
        ' full title on hover.
        Title = record.Title
        Year = record.Year
        DateBroadcast = record.DateBroadcast
    End Sub

#End Region


End Class
