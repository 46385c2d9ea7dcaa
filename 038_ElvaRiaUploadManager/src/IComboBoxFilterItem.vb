''' <summary>
''' Contract for entries shown in a filter combo box.
''' </summary>
Friend Interface IComboBoxFilterItem
	'''<summary>A link back to the object that the item represents.</summary>
	Property [FilterData]() As IFilterData
	'''<summary>The text to display in the combo box for this item.</summary>
	Property [DisplayText]() As String
End Interface
