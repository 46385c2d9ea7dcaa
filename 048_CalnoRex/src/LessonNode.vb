''' <summary>
''' Tree node for a single lesson, holding its name, owner, IP address, message, category ID and
''' lesson ID plus the inherited permission value. Unlike the other library nodes, it keeps both IDs
''' as integers rather than strings.
''' </summary>
Public Class LessonNode
    Inherits LibraryObjectPermissionNode

#Region "Constructor"

    ''' <summary>
    ''' Writes the backing fields directly rather than through the properties; the base constructor
    ''' first sets PermissionValue to "0", which is then replaced by the string form of
    ''' permissionValue.
    ''' </summary>
    Public Sub New(ByVal Name As String, ByVal Owner As String, ByVal IPAddress As String, ByVal Message As String, ByVal CategoryID As Integer, ByVal LessonID As Integer, ByVal permissionValue As Integer)
        mName = Name
        mOwner = Owner
        mIPAddress = IPAddress
        mMessage = Message
        mCategoryID = CategoryID
        mLessonID = LessonID
        Me.PermissionValue = CStr(permissionValue)
        ' The displayed label is copied from the name once; setting Name later leaves Text
        ' unchanged.
        Me.Text = mName
    End Sub

#End Region

#Region "Publics"
    Private mName As String
    Private mOwner As String
    Private mIPAddress As String
    Private mMessage As String
    Private mCategoryID As Integer
    Private mLessonID As Integer

    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal Value As String)
            mName = Value
        End Set
    End Property

    Public Property Owner() As String
        Get
            Return mOwner
        End Get
        Set(ByVal Value As String)
            mOwner = Value
        End Set
    End Property

    Public Property IPAddress() As String
        Get
            Return mIPAddress
        End Get
        Set(ByVal Value As String)
            mIPAddress = Value
        End Set
    End Property

    Public Property Message() As String
        Get
            Return mMessage
        End Get
        Set(ByVal Value As String)
            mMessage = Value
        End Set
    End Property

    Public Property CategoryID() As Integer
        Get
            Return mCategoryID
        End Get
        Set(ByVal Value As Integer)
            mCategoryID = Value
        End Set
    End Property

    Public Property LessonID() As Integer
        Get
            Return mLessonID
        End Get
        Set(ByVal Value As Integer)
            mLessonID = Value
        End Set
    End Property

#End Region
End Class
