''' <summary>
''' Holds the service settings, read once from the elvaRia.247/settings configuration section and
''' cached in a shared field. CV247SettingsHandler has the base XmlSerializer section handler
''' deserialize that section into this class, so the XML attributes and the tuners array map onto
''' the properties below. A field keeps its default when its attribute is absent.
''' </summary>
Public Class CV247Settings
    Private Shared _settings As CV247Settings
    Public Shared ReadOnly Property Settings() As CV247Settings
        Get
            ' Loaded lazily on first access; if GetSection returns Nothing, the field stays
            ' Nothing and the next access tries again.
            If _settings Is Nothing Then
                ' Deliberately throwing this exception out as we want a quick exit.
                Try
                    _settings = CType(System.Configuration.ConfigurationManager.GetSection("elvaRia.247/settings"), CV247Settings)
                Catch ex As Exception
                    Throw ex
                End Try
            End If
            Return _settings
        End Get
    End Property

    ''' <summary>
    ''' Defaults used when the section omits the matching attribute.
    ''' </summary>
    Private _queueFile As String = "DVREventQueue.xml"
    Private _maxProcesses As Integer = 4
    Private _retryTimes As Integer = 1
    Private _persistQueue As Boolean = True
    Private _tuners As TunerInfoCollection = New TunerInfoCollection

    <Xml.Serialization.XmlAttribute("DVREventQueueFile")> _
    Public Property DVREventQueueFile() As String
        Get
            Return _queueFile
        End Get
        Set(ByVal Value As String)
            Value = Environment.ExpandEnvironmentVariables(Value)
            If System.Object.Equals(_queueFile, Value) = False Then
                _queueFile = Value
            End If
        End Set
    End Property
    <Xml.Serialization.XmlAttribute("MaxProcesses")> _
    Public Property MaxProcesses() As Integer
        Get
            Return _maxProcesses
        End Get
        Set(ByVal Value As Integer)
            If System.Object.Equals(_maxProcesses, Value) = False Then
                _maxProcesses = Value
            End If
        End Set
    End Property
    <Xml.Serialization.XmlAttribute("RetryTimes")> _
    Public Property RetryTimes() As Integer
        Get
            Return _retryTimes
        End Get
        Set(ByVal Value As Integer)
            If System.Object.Equals(_retryTimes, Value) = False Then
                _retryTimes = Value
            End If
        End Set
    End Property
    <Xml.Serialization.XmlAttribute("persistQueue")> _
    Public Property PersistQueue() As Boolean
        Get
            Return _persistQueue
        End Get
        Set(ByVal Value As Boolean)
            If System.Object.Equals(_persistQueue, Value) = False Then
                _persistQueue = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Read-only, so the serializer adds each tuner element to the existing collection rather than
    ''' assigning a new one.
    ''' </summary>
    <Xml.Serialization.XmlArray("tuners"), Xml.Serialization.XmlArrayItem("tuner", GetType(TunerInfo))> _
    Public ReadOnly Property Tuners() As TunerInfoCollection
        Get
            Return _tuners
        End Get
    End Property
End Class
''' <summary>
''' Section handler whose only override names CV247Settings as the type the XML section is
''' deserialized into.
''' </summary>
Public Class CV247SettingsHandler
    Inherits Configuration.XmlSerializerConfigurationSectionHandler
    Public Overrides ReadOnly Property ConfigurationType() As System.Type
        Get
            Return GetType(CV247Settings)
        End Get
    End Property

End Class
