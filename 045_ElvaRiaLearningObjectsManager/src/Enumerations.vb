''' <summary>
''' Specifies whether an an object is an Instance of LearningObject, to determine where to find the object (In-house or at ElvaRia.ActivationDB)
''' </summary>
''' <exclude />
Public Enum LearningObjectLocation
    ''' <summary>
    ''' Zero is the default for an unassigned value, so an unset location reads as Undefined.
    ''' </summary>
    Undefined = 0
    ''' <summary>
    ''' The object is located at ElvaRia.ActivationDB
    ''' </summary>
    Lorax = 1
    ''' <summary>
    ''' The object is to be downloaded from the Internet or another external source
    ''' </summary>
    ''' <remarks>If no database is specified, the Default will be used (see <see cref="NodeDataServer.DefaultDatabase"></see> for more info)</remarks>
    Belts = 2
    ''' <summary>
    ''' The object is somewhere on local disk
    ''' </summary>
    Local = 3
End Enum
''' <exclude />
Public Enum CVNodeType
    ''' <summary>
    ''' Zero is the default, so an unset node type reads as a category.
    ''' </summary>
    CVCategory = 0
    ' Category
    CVObject = 1
End Enum
''' <exclude />
Public Enum Status As Integer
    ''' <summary>
    ''' Values are implicit, counting from 0 in declaration order (Queued = 0,
    ''' ErrorUpdatingDatabase = 16), so inserting or moving a member renumbers every member
    ''' after it.
    ''' </summary>
    Queued
    Downloaded
    ' Item has been downloaded
    Downloading
    ' Item is being downloaded
    Paused
    Cancelled
    NotFound
    ' Not found at given location
    Failed
    Interupted
    TimeOut
    Importing
    CorruptZip
    Completed
    ' Import complete
    NoBytesReceived
    ErrorImporting
    Connecting
    CannotWriteFile
    ErrorUpdatingDatabase
End Enum
''' <summary>
''' The tree icons (treeIconList) of a learning object while it is downloaded.
''' </summary>
''' <exclude />
Public Enum nodeState
    unttDownloaded = 0
    unttQueued = 1
    unttSearch = 4
End Enum
