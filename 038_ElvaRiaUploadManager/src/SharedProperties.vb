''' <summary>
''' Stores one module-wide string, initially empty, that any caller reads or replaces through the
''' KnowledgeBaseUrl property.
''' </summary>
Public Module SharedProperties

    Private _knowledgeBaseUrl As String = String.Empty

    Public Property KnowledgeBaseUrl() As String
        Get
            Return SharedProperties._knowledgeBaseUrl
        End Get
        Set(ByVal value As String)
            ' VB treats Nothing as equal to an empty string here, so setting Nothing while the
            ' value is empty changes nothing.
            If value <> _knowledgeBaseUrl Then
                _knowledgeBaseUrl = value
            End If
        End Set
    End Property
End Module
