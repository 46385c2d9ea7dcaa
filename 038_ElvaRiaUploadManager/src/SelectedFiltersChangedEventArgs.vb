' Carries the filter lists from before and after one selection change.
Imports ElvaRia.Upload.Forms
Class SelectedFiltersChangedEventArgs
    Inherits EventArgs
    Public Property OldFilters As List(Of IFilterData)


    Public Property NewFilters As List(Of IFilterData)

End Class
