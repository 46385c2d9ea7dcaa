' Collection editor that passes its edited type and the property name "StateName" to
' NamedItemCollectionEditor.
Namespace Controls

    Public Class SeperatedGuageStateCollectionEditor
        Inherits NamedItemCollectionEditor

        Public Sub New(ByVal t As Type)
            MyBase.new(t, "StateName")
        End Sub

    End Class

End Namespace
