Imports System.DirectoryServices

''' <summary>
''' Caches group and members relationship
''' </summary>
''' <remarks>This performance enhancement is based on assumption that
''' the total number of groups should be less than the
''' number of members</remarks>
Friend Class CacheGroupCollection
    Implements IDisposable

    Private _ParentList As ArrayList
    Private _ChildList As ArrayList
    Private _UserList As ArrayList

#Region " IDisposable Support "
    Private disposedValue As Boolean ' To detect redundant calls
    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            ' Each list is cleared in its own Try, so a failure on one list still lets the others
            ' be cleared.
            Try
                If Me.ParentList IsNot Nothing Then
                    Me.ParentList.Clear()
                End If
            Catch ex As Exception

            End Try
            Try
                If Me.ChildList IsNot Nothing Then
                    Me.ChildList.Clear()
                End If
            Catch ex As Exception

            End Try
            Try
                If Me.UserList IsNot Nothing Then
                    Me.UserList.Clear()
                End If
            Catch ex As Exception

            End Try
        End If
        ' Set outside the If, so the first call marks the object disposed and later calls skip the
        ' clearing.
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Cleanup has run, so the runtime need not call a finalizer for this object.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region

    ''' <summary>
    ''' Gets or sets the store the group object
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ParentList() As ArrayList
        Get
            Return _ParentList
        End Get
        Set(ByVal Value As ArrayList)
            _ParentList = Value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the parent group collection
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ChildList() As ArrayList
        Get
            Return _ChildList
        End Get
        Set(ByVal Value As ArrayList)
            _ChildList = Value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the member collection
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property UserList() As ArrayList
        Get
            Return _UserList
        End Get
        Set(ByVal Value As ArrayList)
            _UserList = Value
        End Set
    End Property

    ''' <summary>
    ''' initialize the Collection object
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        ' All three lists start empty and non-null. Reset and Dispose rely on this; setting a list
        ' property to Nothing makes Reset throw.
        ParentList = New ArrayList
        ChildList = New ArrayList
        UserList = New ArrayList
    End Sub

    ''' <summary>
    ''' clear the collection's values
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Reset()
        ' Keeps the same list instances and only empties them, so references held elsewhere see
        ' the empty lists.
        ParentList.Clear()
        ChildList.Clear()
        UserList.Clear()
    End Sub

End Class

Friend Class LdapGroupInfo
    Private _GroupName As String
    Private _ChildList As ArrayList

    Public Property GroupName() As String
        Get
            Return _GroupName
        End Get
        Set(ByVal Value As String)
            _GroupName = Value
        End Set
    End Property

    Public Property ChildList() As ArrayList
        Get
            Return _ChildList
        End Get
        Set(ByVal Value As ArrayList)
            _ChildList = Value
        End Set
    End Property

    ''' <summary>
    ''' The list is stored by reference, not copied, so later changes the caller makes to it show up
    ''' here.
    ''' </summary>
    Sub New(ByVal groupName As String, ByVal childList As ArrayList)
        Me.GroupName = groupName
        Me.ChildList = childList
    End Sub
End Class

Friend Class GroupComparer
    Implements IComparer
    ''' <summary>
    ''' compare two object by group name
    ''' </summary>
    ''' <param name="x"></param>
    ''' <param name="y"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        ' Case-sensitive, culture-aware comparison; a null GroupName sorts before any name. Items
        ' that are not LdapGroupInfo throw InvalidCastException, and a Nothing item throws
        ' NullReferenceException.
        Return String.Compare(DirectCast(x, LdapGroupInfo).GroupName, DirectCast(y, LdapGroupInfo).GroupName, False)
    End Function
End Class
