Option Explicit On
Imports ElvaRiaPackageUtil.Log
Imports ElvaRia.Upload.Components.Controller.Database

Partial Friend Class CvState
    Implements ILibraryInfo

    ''' <summary>
    ''' Single shared instance. It is created on first use by GetCurrentState and never replaced
    ''' afterwards.
    ''' </summary>
    Private Shared state As CvState

#Region " Private Methods "

    ''' <summary>
    ''' Initialize the parameters stored in the state object.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub New()

        ' Parameters are loaded once, when the single instance is first built. The constructor is
        ' private, so GetCurrentState is the only way to get an instance.
        InitializeParameters()

    End Sub

#End Region


#Region " Public Methods "

    ''' <summary>
    ''' Get the library information of the current state.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property LibraryInfo() As ILibraryInfo
        Get
            ' Returns the same object as GetCurrentState, seen through ILibraryInfo only.
            Return GetCurrentState()
        End Get
    End Property

    ''' <summary>
    ''' Get the current state instance.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetCurrentState() As CvState
        Try
            If state Is Nothing Then
                state = New CvState()
            End If
            Return state
        Catch thrEx As Threading.ThreadAbortException
            ' Caught first so that an abort passes through without being logged as an error.
            Throw thrEx

        Catch ex As Exception
            ' If building the instance fails, state stays Nothing, so the next call tries again.
            ' The failure is logged with this fixed tag and rethrown.
            LoggerManager(Of ManagerLogger).RecordMessage(ex, "Error occurred while getting current state.", "{FA142F37-B81D-4529-A613-2FA3CC977890}")
            Throw ex

        End Try
    End Function

#End Region

#Region " State parameters "

    ''' <summary>
    ''' Private, so this flag is reachable only through ILibraryInfo.LibraryServiceInstalled and not
    ''' on CvState itself.
    ''' </summary>
    Private Property ElvaRiaLibraryServiceInstalled() As Boolean Implements ILibraryInfo.LibraryServiceInstalled
        Get
            Return _ElvaRiaLibraryServiceInstalled
        End Get
        Set(ByVal value As Boolean)
            _ElvaRiaLibraryServiceInstalled = value
        End Set
    End Property


    Private _ElvaRiaLibraryServiceInstalled As Boolean

    ''' <summary>
    ''' Gets/sets a value indicating if the online service is installed (or currently running).
    ''' </summary>
    Private Property ElvaRiaOnlineServiceInstalled() As Boolean Implements ILibraryInfo.OnlineServiceInstalled
        Get
            ' Also private: read and write it through ILibraryInfo.OnlineServiceInstalled.
            Return _ElvaRiaOnlineServiceInstalled
        End Get
        Set(ByVal value As Boolean)
            _ElvaRiaOnlineServiceInstalled = value
        End Set
    End Property
    Private _ElvaRiaOnlineServiceInstalled As Boolean

    ''' <summary>
    ''' Gets/sets the path to the database file.
    ''' </summary>
    Public Property DatabaseFilePath() As String Implements ILibraryInfo.DatabaseFilePath
        Get
            Return _DatabasePath
        End Get
        Set(ByVal value As String)
            _DatabasePath = value
        End Set
    End Property
    Private _DatabasePath As String

    ''' <summary>
    ''' Gets/sets the path to the binary directory.
    ''' </summary>
    Public Property BinaryDirPath() As String Implements ILibraryInfo.BinaryDirPath
        Get
            Return _BinaryDirPath
        End Get
        Set(ByVal value As String)
            _BinaryDirPath = value
        End Set
    End Property
    Private _BinaryDirPath As String

    ''' <summary>
    ''' Gets/sets the name of the associated licence.
    ''' </summary>
    Public Property LicenceName() As String Implements ILibraryInfo.LicenceName
        Get
            Return _LicenceName
        End Get
        Set(ByVal value As String)
            _LicenceName = value
        End Set
    End Property
    Private _LicenceName As String

    ''' <summary>
    ''' Gets/sets the local cache dir path.
    ''' </summary>
    Public Property LocalCacheDirPath() As String Implements ILibraryInfo.LocalCacheDirPath
        Get
            Return _LocalCacheDirPath
        End Get
        Set(ByVal value As String)
            _LocalCacheDirPath = value
        End Set
    End Property
    Private _LocalCacheDirPath As String


    ''' <summary>
    ''' Gets/sets the default online location.
    ''' </summary>
    Public Property DefaultOnlineLocation() As DataLocations
        Get
            Return _DefaultOnlineLocation
        End Get
        Set(ByVal value As DataLocations)
            _DefaultOnlineLocation = value
        End Set
    End Property
    ''' <summary>
    ''' Not part of ILibraryInfo, so callers need the CvState from GetCurrentState rather than
    ''' LibraryInfo.
    ''' </summary>
    Private _DefaultOnlineLocation As DataLocations

#End Region
End Class
