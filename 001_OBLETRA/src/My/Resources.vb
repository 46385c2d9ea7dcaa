Namespace My.Resources
    ''' <summary>
    ''' The project's string resources. The licence public key is missing: an empty placeholder, so a licence can
    ''' never be verified (Permission.IsValid returns False).
    ''' </summary>
    Friend Module Resources
        Friend ReadOnly Property PublicKey() As String
            Get
                Return String.Empty
            End Get
        End Property
    End Module
End Namespace
