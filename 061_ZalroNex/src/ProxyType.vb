''' <summary>
''' Enumerates two proxy kinds: manually set (1) and automatically configured (2).
''' </summary>
Public Enum ProxyType
    ManualProxy = 1
    AutoProxy = 2
End Enum
