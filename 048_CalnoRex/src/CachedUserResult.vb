''' <summary>
''' Two plain data holders. AmCacheDataStamp records the last modified times of the host and profile
''' XML files together with a user status string, and CachedUserResult pairs a user name with an
''' integer permission value. A new stamp starts at DateTime.MinValue with an empty status, so any
''' real file time compares later than it. Neither class checks its values or shares state, and
''' callers set each property themselves.
''' </summary>
Friend Class AmCacheDataStamp
    Private _HostXmlLastModifiedTime As DateTime
    Public Property HostXmlLastModifiedTime() As DateTime
        Get
            Return Me._HostXmlLastModifiedTime
        End Get
        Set(ByVal value As DateTime)
            Me._HostXmlLastModifiedTime = value
        End Set
    End Property

    Private _ProfileXmlLastModifiedTime As DateTime
    Public Property ProfileXmlLastModifiedTime() As DateTime
        Get
            Return Me._ProfileXmlLastModifiedTime
        End Get
        Set(ByVal value As DateTime)
            Me._ProfileXmlLastModifiedTime = value
        End Set
    End Property


    Private _UserStatusStamp As String
    Public Property UserStatusStamp() As String
        Get
            Return Me._UserStatusStamp
        End Get
        Set(ByVal value As String)
            Me._UserStatusStamp = value
        End Set
    End Property

    Public Sub New()
        Me.HostXmlLastModifiedTime = DateTime.MinValue
        Me.ProfileXmlLastModifiedTime = DateTime.MinValue
        Me.UserStatusStamp = String.Empty
    End Sub

End Class

Friend Class CachedUserResult
    Private _UserName As String
    Public Property UserName() As String
        Get
            Return Me._UserName
        End Get
        Set(ByVal value As String)
            Me._UserName = value
        End Set
    End Property

    Private _PermissionValue As Integer
    Public Property PermissionValue() As Integer
        Get
            Return Me._PermissionValue
        End Get
        Set(ByVal value As Integer)
            Me._PermissionValue = value
        End Set
    End Property

    Public Sub New()

    End Sub

    ''' <summary>
    ''' The parameterless constructor leaves UserName as Nothing and PermissionValue as 0; this one
    ''' sets both.
    ''' </summary>
    Public Sub New(ByVal username As String, ByVal permissionValue As Integer)
        Me.UserName = username
        Me.PermissionValue = permissionValue
    End Sub
End Class
