''' <summary>
''' Enum to represent the functions to be logged.
''' </summary>
<Flags()> _
Public Enum LogOptions
    ''' <summary>
    ''' Values are powers of two so options can be combined.
    ''' </summary>
    Entry = 1
    [Exit] = 2
    ExecutionTime = 4
    ''' <summary>
    ''' &amp;HFF sets all eight low bits, covering every defined flag.
    ''' </summary>
    All = &HFF
End Enum
