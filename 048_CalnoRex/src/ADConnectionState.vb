Imports System.Threading

''' <summary>
''' ADConnectionState - Holds information about what is happening asyncronously. 
''' </summary>
Friend Class ADConnectionState

    ''' <summary>
    ''' These properties store whatever is assigned, including Nothing, and make no checks.
    ''' </summary>
    Private _LdapAddress As String

    ''' <summary>
    ''' LdapAddress
    ''' </summary>
    Public Property LdapAddress() As String
        Get
            Return Me._LdapAddress
        End Get
        Set(ByVal value As String)
            Me._LdapAddress = value
        End Set
    End Property

    Private _UserName As String

    ''' <summary>
    ''' UserName
    ''' </summary>
    Public Property UserName() As String
        Get
            Return Me._UserName
        End Get
        Set(ByVal value As String)
            Me._UserName = value
        End Set
    End Property

    Private _Password As String

    ''' <summary>
    ''' Password
    ''' </summary>
    Public Property Password() As String
        Get
            Return Me._Password
        End Get
        Set(ByVal value As String)
            Me._Password = value
        End Set
    End Property


    ''' <summary>
    ''' An AutoResetEvent resets itself after releasing one waiting thread, so each Set wakes a
    ''' single WaitOne.
    ''' </summary>
    Private _Signaller As AutoResetEvent
    ''' <summary>
    ''' Signaller - That is set when an async operation completes
    ''' </summary>
    Public Property Signaller() As AutoResetEvent
        Get
            Return Me._Signaller
        End Get
        Set(ByVal value As AutoResetEvent)
            Me._Signaller = value
        End Set
    End Property

    ''' <summary>
    ''' Connected - True once the bind and search of the attempt have succeeded
    ''' </summary>
    Public Property Connected As Boolean

End Class
