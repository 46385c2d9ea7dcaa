''' <summary>
''' Holds four text values for one mapped entry as plain read-write properties, with no validation
''' or cross-field logic; callers fill it field by field after construction.
''' </summary>
Friend Class AmMappedInfo
    Private _Member As String
    Private _MemberOf As String
    Private _Cn As String
    Private _SAMAccountName As String

    Public Property Member() As String
        Get
            Return _Member
        End Get
        Set(ByVal value As String)
            _Member = value
        End Set
    End Property

    Public Property MemberOf() As String
        Get
            Return _MemberOf
        End Get
        Set(ByVal value As String)
            _MemberOf = value
        End Set
    End Property

    Public Property Cn() As String
        Get
            Return _Cn
        End Get
        Set(ByVal value As String)
            _Cn = value
        End Set
    End Property

    Public Property SAMAccountName() As String
        Get
            Return _SAMAccountName
        End Get
        Set(ByVal value As String)
            _SAMAccountName = value
        End Set
    End Property

    ''' <summary>
    ''' Starts every field as an empty string so reads return "" rather than Nothing until a caller
    ''' assigns a value; the setters still accept Nothing.
    ''' </summary>
    Public Sub New()
        _Member = String.Empty
        _MemberOf = String.Empty
        _Cn = String.Empty
        _SAMAccountName = String.Empty

    End Sub

End Class
