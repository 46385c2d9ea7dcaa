''' <summary>
''' Exposes only the permission value of a category.
''' </summary>
Interface ICategoryInfo
    Property PermissionValue() As Integer
End Interface
