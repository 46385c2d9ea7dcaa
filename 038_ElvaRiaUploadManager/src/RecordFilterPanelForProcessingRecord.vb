' Panel with three combo boxes, for category, processing status and error indicator, whose
' selected items each carry one filter. On load it builds the category list from library data as a
' flattened tree, then fills fixed status and indicator lists, then publishes the current
' selections. Every selection change rebuilds the filter list from the three controls and assigns
' it through SelectedFilters. SelectedFilters raises SelectedFiltersChanged only when the new list
' differs in count or membership from the stored one.
Imports ElvaRia.Upload.Components
Imports ElvaRia.Upload.Forms
Imports ElvaRia.Data.Local
Imports ElvaRia.Upload.Manager.My.Resources
Friend Class RecordFilterPanelForProcessingRecord
    Inherits ContentPanel
    Implements IFilterHost
#Region "IFilterHost"

    Public Event SelectedFiltersChanged As EventHandler(Of SelectedFiltersChangedEventArgs) Implements IFilterHost.SelectedFiltersChanged
    Private filterList As List(Of IFilterData)
    ''' <summary>
    ''' The comparison ignores order and uses each element's Equals through Contains. For example,
    ''' old [A,B] and new [B,A] give no event, while old [A] and new [A,B] differ in count and raise
    ''' one.
    ''' </summary>
    Private Property SelectedFilters As List(Of IFilterData)
        Get
            Return Me.filterList
        End Get
        Set(ByVal value As List(Of IFilterData))
            ' Both lists are copied, so later changes to the caller's list cannot alter the stored
            ' state or the lists carried by the event. A null value makes the List constructor
            ' throw.
            Dim oldListCopy = New List(Of IFilterData)(Me.filterList)
            Dim newListCopy = New List(Of IFilterData)(value)
            If oldListCopy.Count = newListCopy.Count Then
                Dim allContains As Boolean = True
                For Each old In oldListCopy
                    If newListCopy.Contains(old) = False Then
                        allContains = False
                    End If
                    ' Stops at the first old filter that is missing from the new list.
                    If allContains = False Then
                        Exit For
                    End If
                Next
                If allContains Then
                    Return '' no change for the list
                End If
            End If

            '' we record filter changed info
            Me.filterList = newListCopy
            ' The stored list and the event's NewFilters are the same copy instance.
            Dim eventArgs = New SelectedFiltersChangedEventArgs() With {.NewFilters = newListCopy, .OldFilters = oldListCopy}
            Me.OnSelectedFiltersChanged(eventArgs)

        End Set
    End Property

    ''' <summary>
    ''' Returns the stored list itself, not a copy, so changes a caller makes to it bypass change
    ''' detection and raise no event.
    ''' </summary>
    Public Function GetFilterList() As List(Of IFilterData) Implements IFilterHost.GetFilterList
        Return Me.SelectedFilters

    End Function


    Public Sub SetFilterList(newFilterList As List(Of IFilterData)) Implements IFilterHost.SetFilterList
        ' Goes through the property setter, so the same change check and event apply. The combo
        ' box selections are not updated to match.
        Me.SelectedFilters = newFilterList

    End Sub


    Protected Overridable Sub OnSelectedFiltersChanged(e As SelectedFiltersChangedEventArgs)
        RaiseEvent SelectedFiltersChanged(Me, e)
    End Sub

#End Region

    Public Sub New()
        ' The list must exist before any assignment to SelectedFilters, because the setter copies
        ' the current list; the combo box handlers can assign it.
        Me.filterList = New List(Of IFilterData)
        ' This call is required by the designer.
        Me.InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.cmbCategoryFilter.ForeColor = UiCss.NormalTextFontColor
        Me.cmbStatusFilter.ForeColor = UiCss.NormalTextFontColor
        Me.cmbIndicatorList.ForeColor = UiCss.NormalTextFontColor

    End Sub

    ''' <summary>
    ''' Setting a combo box DataSource can raise SelectedIndexChanged, so partial lists may be
    ''' published during loading. The final assignment publishes all three selections together.
    ''' </summary>
    Private Sub RecordFilterPanelForProcessingRecord_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim libraryDataSource As CvLibraryDataSource = Nothing
        ' If any step throws, the later lists stay unloaded and the exception does not leave this
        ' handler; it is logged and its message is shown to the user. The data source is still
        ' disposed.
        Try
            libraryDataSource = CvLibraryData.CreateDataSource()
            libraryDataSource.LoadAllLibraryVideos()

            Dim dataCollection As CvLibraryDataCollection = CvLibraryData.GetLibraryDataCollection(libraryDataSource)
            Me.LoadCategoryList(dataCollection)
            Me.LoadStatusList()
            Me.LoadIndicatorList()

            '' By default, filters are all enabled.
            Me.SelectedFilters = Me.GetCurrentFiltersFromControl()

        Catch ex As Exception
            ElvaRiaPackageUtil.Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, Nothing, "{FB58BAD2-B7D1-455C-930C-C51138A78360}")
            Me.ShowSimpleErrorMessage(ex.Message)
        Finally
            If libraryDataSource IsNot Nothing Then
                libraryDataSource.Dispose()
            End If
        End Try

    End Sub

    Private Sub cmbCategoryFilter_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbCategoryFilter.SelectedIndexChanged
        Me.SelectedFilters = Me.GetCurrentFiltersFromControl()
    End Sub

    Private Sub cmbStatusFilter_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbStatusFilter.SelectedIndexChanged
        Me.SelectedFilters = Me.GetCurrentFiltersFromControl()
    End Sub
    Private Sub cmbIndicatorList_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbIndicatorList.SelectedIndexChanged
        Me.SelectedFilters = Me.GetCurrentFiltersFromControl()
    End Sub
    ''' <summary>
    ''' Filters are collected in a fixed order: category, status, indicator. A combo box with no
    ''' SelectedValue, as before its DataSource is set, is skipped. With ValueMember "Filter",
    ''' SelectedValue is the item's Filter property, which DirectCast requires to implement
    ''' IComboBoxFilterItem.
    ''' </summary>
    Private Function GetCurrentFiltersFromControl() As List(Of IFilterData)
        Dim returnList = New List(Of IFilterData)
        If Me.cmbCategoryFilter.SelectedValue IsNot Nothing Then
            Dim templateStatusFilterItem = DirectCast(Me.cmbCategoryFilter.SelectedValue, IComboBoxFilterItem)
            returnList.Add(templateStatusFilterItem.FilterData)
        End If

        If Me.cmbStatusFilter.SelectedValue IsNot Nothing Then
            Dim templateStatusFilterItem = DirectCast(Me.cmbStatusFilter.SelectedValue, IComboBoxFilterItem)
            returnList.Add(templateStatusFilterItem.FilterData)
        End If

        If Me.cmbIndicatorList.SelectedValue IsNot Nothing Then
            Dim templateStatusFilterItem = DirectCast(Me.cmbIndicatorList.SelectedValue, IComboBoxFilterItem)
            returnList.Add(templateStatusFilterItem.FilterData)
        End If


        Return returnList
    End Function

    ''' <summary>
    ''' Only FilterMethod is taken from the template; each item gets a new FilterData with its own
    ''' Parameter. All items of one list therefore share a method and differ only by parameter.
    ''' </summary>
    Private Function CreateComboxDataItem(Of T As {New, IComboBoxFilterItem})(templateFilterData As IFilterData, paraInFilterData As [Object]) As T
        Dim dataItem = New FilterData() With {.FilterMethod = templateFilterData.FilterMethod, .Parameter = paraInFilterData}
        Dim itemToAdd = New T()
        itemToAdd.FilterData = dataItem
        Return itemToAdd
    End Function

#Region "Load Category List"


    Private Sub LoadCategoryList(dataCollection As CvLibraryDataCollection)
        ' DisplayMember and ValueMember are set before DataSource, so the binding uses them from
        ' the start.
        Me.cmbCategoryFilter.DisplayMember = "DisplayText"
        Me.cmbCategoryFilter.ValueMember = "Filter"
        Dim itemList As New List(Of CategoryComboBoxItem)
        Dim templateFilterData = CvFilter.CreateTemplateFilterData(Of CvCategroyFilter, FilterData)()
        ' The first category is treated as the root. An empty CategoryList throws here, and the
        ' Load handler catches it.
        Dim topLeveCategory = dataCollection.CategoryList(0)
        Me.BuidCategoryList(topLeveCategory, templateFilterData, itemList)
        Me.cmbCategoryFilter.DataSource = itemList
    End Sub

    ''' <summary>
    ''' Adds items depth first, with each parent before its children. For example, a root with
    ''' children A (which has child A1) and B gives root, A, A1, B. The parameter is the category
    ''' object itself.
    ''' </summary>
    Private Sub BuidCategoryList(category As CvCate(Of CvdbRecordWithChapter), templateFilterData As IFilterData, itemList As List(Of CategoryComboBoxItem))
        Dim itemToAdd As CategoryComboBoxItem = Me.CreateComboxDataItem(Of CategoryComboBoxItem)(templateFilterData, category)
        itemList.Add(itemToAdd)
        ' A category with a null or empty Children collection ends the recursion.
        If category.Children IsNot Nothing AndAlso category.Children.Count > 0 Then
            For Each child As CvCate(Of CvdbRecordWithChapter) In category.Children
                Me.BuidCategoryList(child, templateFilterData, itemList)
            Next
        End If
    End Sub

#End Region

#Region "Load processing state"
    Private Sub LoadStatusList()
        Me.cmbStatusFilter.DisplayMember = "DisplayText"
        Me.cmbStatusFilter.ValueMember = "Filter"
        Dim itemList As New List(Of ComboBoxFilterItem)
        Dim templateFilterData = CvFilter.CreateTemplateFilterData(Of CvRowStatusFilter, FilterData)()
        Me.BuildStatusList(templateFilterData, itemList)
        Me.cmbStatusFilter.DataSource = itemList

    End Sub
    Private Sub BuildStatusList(templateFilterData As IFilterData, itemList As List(Of ComboBoxFilterItem))
        Dim itemToAdd As ComboBoxFilterItem = Nothing
        ' Status parameters are plain strings matched by the status filter. "All" is first, so it
        ' is the item that shows when the bound list starts at index 0.
        itemToAdd = Me.CreateComboxDataItem(Of ComboBoxFilterItem)(templateFilterData, "All")
        itemList.Add(itemToAdd)

        itemToAdd = Me.CreateComboxDataItem(Of ComboBoxFilterItem)(templateFilterData, "Uploaded")
        itemList.Add(itemToAdd)

        ''Processing
        itemToAdd = Me.CreateComboxDataItem(Of ComboBoxFilterItem)(templateFilterData, "Processing")
        itemList.Add(itemToAdd)

        ''Queued
        itemToAdd = Me.CreateComboxDataItem(Of ComboBoxFilterItem)(templateFilterData, "Queued")
        itemList.Add(itemToAdd)

        ''Aborted
        itemToAdd = Me.CreateComboxDataItem(Of ComboBoxFilterItem)(templateFilterData, "Aborted")
        itemList.Add(itemToAdd)

    End Sub
#End Region


    Private Sub LoadIndicatorList()
        Me.cmbIndicatorList.DisplayMember = "DisplayText"
        Me.cmbIndicatorList.ValueMember = "Filter"
        Dim itemList As New List(Of ComboBoxFilterItem)
        Dim templateFilterData = CvFilter.CreateTemplateFilterData(Of CvRowErrorIndicatorFilter, FilterData)()
        Me.BuildIndicatorList(templateFilterData, itemList)
        Me.cmbIndicatorList.DataSource = itemList

    End Sub
    Private Sub BuildIndicatorList(templateFilterData As IFilterData, itemList As List(Of ComboBoxFilterItem))
        Dim itemToAdd As ComboBoxFilterItem = Nothing
        ' The "All" entry passes the integer 0 rather than an enum member and sets its DisplayText
        ' explicitly. The Normal and ErrorOccurred entries keep whatever DisplayText
        ' ComboBoxFilterItem gives them.
        itemToAdd = Me.CreateComboxDataItem(Of ComboBoxFilterItem)(templateFilterData, 0)
        itemToAdd.DisplayText = "All"
        itemList.Add(itemToAdd)

        itemToAdd = Me.CreateComboxDataItem(Of ComboBoxFilterItem)(templateFilterData, ProcessStateInfoRowIndictor.Normal)
        itemList.Add(itemToAdd)

        itemToAdd = Me.CreateComboxDataItem(Of ComboBoxFilterItem)(templateFilterData, ProcessStateInfoRowIndictor.ErrorOccurred)
        itemList.Add(itemToAdd)


    End Sub

End Class
