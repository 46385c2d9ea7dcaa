Option Strict On
Option Explicit On

Imports ElvaRiaPackageUtil

''' <summary>
''' General combo box item whose text defaults to its filter parameter's ToString.
''' </summary>
Friend Class ComboBoxFilterItem
    Implements IComboBoxFilterItem

    ''' <summary>
    ''' Gets/sets the text of this item.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DisplayText() As String Implements IComboBoxFilterItem.DisplayText
        Get
            ' While FilterData or Parameter is Nothing, the text stays Nothing and is retried on
            ' every read. Once computed, it is cached, so later changes to Parameter do not show.
            If String.IsNullOrEmpty(itemDisplayText) Then
                If Not Me.FilterData Is Nothing AndAlso Not Me.FilterData.Parameter Is Nothing Then
                    itemDisplayText = Me.FilterData.Parameter.ToString
                End If
            End If
            Return itemDisplayText
        End Get
        Set(ByVal value As String)
            itemDisplayText = value
        End Set
    End Property
    Private itemDisplayText As String

    ''' <summary>
    ''' Gets/sets the filter data of this item.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property FilterData() As IFilterData Implements IComboBoxFilterItem.FilterData

End Class
