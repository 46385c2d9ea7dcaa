Imports ElvaRiaPackageUtil

''' <summary>
''' Builds the template filter data of a combo box: its FilterMethod is the IsValid test of one
''' filter instance; each item then only sets its own Parameter.
''' </summary>
Friend Class CvFilter
    Public Shared Function CreateTemplateFilterData(Of TFilter As {IFilter, New}, TData As {IFilterData, New})() As TData
        Dim filter As New TFilter()
        Return New TData() With {.FilterMethod = Function(criteria As Object, record As ICvdbRecord) filter.IsValid(criteria, record)}
    End Function

    Protected Shared Function HasHomeStatus(ByVal record As ICvdbRecord, ByVal bit As CvDbConstants.HomeStatus) As Boolean
        Return (record.HomeStatus And bit) = bit
    End Function
End Class

''' <summary>
''' Keeps records of the chosen category or of any category below it.
''' </summary>
Friend Class CvCategroyFilter
    Implements IFilter

    Public Function IsValid(ByVal objCriteriaData As Object, ByVal objTargetData As Object) As Boolean Implements IFilter.IsValid
        Dim category = TryCast(objCriteriaData, ICvCategory)
        If category Is Nothing Then Return True
        Return Contains(category, CType(objTargetData, ICvdbRecord).CategoryID)
    End Function

    Private Shared Function Contains(ByVal category As ICvCategory, ByVal categoryId As Integer) As Boolean
        If category.ID = categoryId Then Return True
        If category.Children Is Nothing Then Return False
        Return category.Children.Any(Function(child) Contains(child, categoryId))
    End Function
End Class

''' <summary>
''' Keeps records in the chosen processing status ("All", "Uploaded", "Processing", "Queued",
''' "Aborted"), read from the record's HomeStatus bits.
''' </summary>
Friend Class CvRowStatusFilter
    Inherits CvFilter
    Implements IFilter

    Public Function IsValid(ByVal objCriteriaData As Object, ByVal objTargetData As Object) As Boolean Implements IFilter.IsValid
        Dim record = CType(objTargetData, ICvdbRecord)
        Dim uploaded = HasHomeStatus(record, CvDbConstants.HomeStatus.Uploaded)
        Dim aborted = HasHomeStatus(record, CvDbConstants.HomeStatus.CompressError)
        Select Case CStr(objCriteriaData)
            Case "Uploaded"
                Return uploaded
            Case "Aborted"
                Return aborted
            Case "Processing"
                Return Not uploaded AndAlso Not aborted AndAlso HasHomeStatus(record, CvDbConstants.HomeStatus.CacheCreated)
            Case "Queued"
                Return Not uploaded AndAlso Not aborted AndAlso Not HasHomeStatus(record, CvDbConstants.HomeStatus.CacheCreated)
            Case Else
                Return True
        End Select
    End Function
End Class

''' <summary>
''' Keeps records with (ErrorOccurred) or without (Normal) a conversion error; 0 keeps all.
''' </summary>
Friend Class CvRowErrorIndicatorFilter
    Inherits CvFilter
    Implements IFilter

    Public Function IsValid(ByVal objCriteriaData As Object, ByVal objTargetData As Object) As Boolean Implements IFilter.IsValid
        Dim hasError = HasHomeStatus(CType(objTargetData, ICvdbRecord), CvDbConstants.HomeStatus.CompressError)
        Select Case CInt(objCriteriaData)
            Case ProcessStateInfoRowIndictor.Normal
                Return Not hasError
            Case ProcessStateInfoRowIndictor.ErrorOccurred
                Return hasError
            Case Else
                Return True
        End Select
    End Function
End Class
