''' <summary>
''' Empty abstract base; its protected constructor lets only subclasses create instances.
''' </summary>
Public MustInherit Class MediaObject

#Region " Constructor "

    Protected Sub New()
    End Sub

#End Region

End Class
