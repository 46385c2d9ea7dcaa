' Declares the contracts shared by the upload manager's forms and panels: a root form that creates
' and shows child forms, filter data pairing a predicate with a parameter, service lookup, library
' install details, and summary and queue displays. The flag enums let options combine bitwise.
Imports ElvaRiaPackageUtil

Public Interface IRootForm
    ''' <summary>
    ''' The constraint requires T to be a Form with a public parameterless constructor, so
    ''' implementations can create it with New.
    ''' </summary>
    Function GetChildForm(Of T As {Form, New})(ByVal data As Object) As T
    Function ShowChildForm(ByVal childForm As Form, ByVal showAsDialog As Boolean) As DialogResult
    Sub Minimize()
End Interface

Friend Interface IFilterData
    ''' <summary>
    ''' The predicate takes an object and a record and returns whether that record passes.
    ''' </summary>
    Property FilterMethod As Func(Of Object, ICvdbRecord, Boolean)
    Property Parameter As Object
End Interface

Friend Interface IFilter
    Function IsValid(ByVal objCriteriaData As Object, ByVal objTargetData As Object) As Boolean
End Interface

Friend Interface ICvdbRecordWithChapter
    Inherits ICvdbRecord

    Property Chapters As Dictionary(Of Integer, ICvdbChapter)
End Interface

Friend Interface IWithServices
    Inherits IServiceProvider

    Property Services As IServiceProvider

    Function GetServiceInType(Of T)() As T
End Interface

Friend Interface ILibraryInfo
    Property LibraryServiceInstalled As Boolean
    Property OnlineServiceInstalled As Boolean
    Property DatabaseFilePath As String
    Property BinaryDirPath As String
    Property LicenceName As String
    Property LocalCacheDirPath As String
End Interface

Friend Interface IFilterHost
    Event SelectedFiltersChanged As EventHandler(Of SelectedFiltersChangedEventArgs)

    Function GetFilterList() As List(Of IFilterData)
    Sub SetFilterList(ByVal filterList As List(Of IFilterData))
End Interface

Friend Interface IFileProcessDisplayer
    Function SelectFilesDisplayed(ByVal recordId As Integer) As List(Of ICvdbChapter)
End Interface

Friend Interface IWithRecord
    Property Record As ICvdbRecordWithChapter
End Interface

Friend Interface IOptionPanelSwither
    Property SelectedOption As PanelSelectionOptions
    Property AvailableOptions As PanelSelectionOptions

    Event SelectionChanged As EventHandler
End Interface

''' <summary>
''' Each option is a distinct bit, so Summary Or Settings gives 5; Unselected is 0, meaning no bits
''' set.
''' </summary>
<Flags()> Friend Enum PanelSelectionOptions
    Unselected = 0
    Summary = 1 << 0
    Scheduling = 1 << 1
    Settings = 1 << 2
    ConversionQueue = 1 << 3
End Enum

''' <summary>
''' Normal starts at 1, so ErrorOccurred is 2 and an unset value of 0 matches neither member.
''' </summary>
Friend Enum ProcessStateInfoRowIndictor
    Normal = 1
    ErrorOccurred
End Enum

Friend Interface IVideoSyncSummaryDisplayer
    Property NumberOfVideosInLibrary As Integer
    Property NumberOfVideosQueued As Integer
    Property NumberOfVideosQueuedNotCompatibleForUpload As Integer
    Property NumberOfVideosSync As Integer
End Interface

Friend Interface IQueueFilter
    Event SelectedOptionChanged As EventHandler
    Property SelectedOption As QueueDisplayOptions
End Interface

''' <summary>
''' With no zero member, an unset value matches neither option; Upload Or Caching gives 3.
''' </summary>
<Flags()> Friend Enum QueueDisplayOptions
    [Upload] = 1 << 0
    [Caching] = 1 << 1
End Enum
