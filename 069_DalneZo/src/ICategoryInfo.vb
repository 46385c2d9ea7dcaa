''' <summary>
''' A library category: its ID (0 for My Library), title and permission value.
''' </summary>
Interface ICategoryInfo
    Property ID() As Integer
    Property Title() As String
    Property PermissionValue() As Integer
End Interface
