''' <summary>
''' Carries an ID, a type and a name, all set by its only constructor and all still writable
''' afterwards.
''' </summary>
Friend Class CVTreeNodeTag

    Public Sub New(ByVal id As String, ByVal name As String, ByVal type As String)
        Me.ID = id
        Me.Type = type
        Me.Name = name
    End Sub

    Public Property ID() As String

    Public Property Type() As String

    Public Property Name() As String

End Class
