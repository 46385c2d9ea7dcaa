Option Strict On
Option Explicit On

Imports ElvaRiaPackageUtil

''' <summary>
''' Combo box item for a category filter. Its text is indented by the category's depth below the
''' root.
''' </summary>
Friend Class CategoryComboBoxItem
    Implements IComboBoxFilterItem

    ''' <summary>
    ''' Gets/sets the filter data for this item.
    ''' </summary>
    Public Property FilterData() As IFilterData Implements IComboBoxFilterItem.FilterData

    ''' <summary>
    ''' Gets/sets the display text of this item.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DisplayText() As String Implements IComboBoxFilterItem.DisplayText
        Get
            ' Computed once and cached. FilterData must be set before the first read. Parameter
            ' must be a CvCategory or Nothing, or the CType throws. An empty text set from outside
            ' is recomputed on the next read.
            If String.IsNullOrEmpty(itemDisplayText) Then
                itemDisplayText = GetCategoryDisplayText(CType(Me.FilterData.Parameter, CvCategory))
            End If
            Return itemDisplayText
        End Get
        Set(ByVal value As String)
            itemDisplayText = value
        End Set
    End Property
    Private itemDisplayText As String

    ''' <summary>
    ''' Gets the display text of the specified CvCategory object.
    ''' </summary>
    ''' <param name="category"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetCategoryDisplayText(ByVal category As CvCategory) As String
        Dim result As String = String.Empty

        If Not category Is Nothing Then
            ' Three spaces per level. A category directly under the root or without a parent gets
            ' 3 spaces, and its child gets 6.
            For i As Integer = 0 To GetNumberOfParents(category) - 1
                result &= "   "
            Next
            If category.ID = 0 Then
                ' The root (ID 0) drops any padding and shows "All".
                result = CategoryComboBoxItem.ALL_CATEGORY
            Else
                result &= category.Title
            End If
        End If

        Return result
    End Function

    Private Function GetNumberOfParents(ByVal category As CvCategory) As Integer
        Dim result As Integer = 0

        If Not category Is Nothing Then
            If category.ID = 0 Then
                result = 0
            ElseIf category.Parent Is Nothing OrElse category.Parent.ID = 0 Then
                result = 1
            Else
                ' Recurses up the Parent chain until it reaches the root or a missing parent.
                result = GetNumberOfParents(CType(category.Parent, CvCategory)) + 1
            End If
        End If

        Return result
    End Function


#Region " Declarations "
    ''' <summary>
    ''' The display text for the "All" category.
    ''' </summary>
    ''' <remarks></remarks>
    Public Const ALL_CATEGORY As String = "All"
#End Region

End Class
