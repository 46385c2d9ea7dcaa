''' -----------------------------------------------------------------------------
''' Project	 : ElvaRia.CvIO
''' Class	 : CvState
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Singleton class that maintains the state information during the extraction 
''' process.
''' </summary>
''' <remarks>
''' </remarks>
''' <history>
''' 	[Administrator]	4/14/2005	Created
''' </history>
''' -----------------------------------------------------------------------------
Friend Class CvState

#Region " Member Variable"

    ''' ---------------------------------------------------------------------
    ''' <summary>
    ''' Member variable referenced to itself.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	[Administrator]	4/14/2005	Created
    ''' </history>
    ''' ---------------------------------------------------------------------
    Private Shared cntState As CvState

#End Region

#Region " Private Member"

    ''' ---------------------------------------------------------------------
    ''' <summary>
    ''' Variable holding the extracted number of videos
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	[Administrator]	4/14/2005	Created
    ''' </history>
    ''' ---------------------------------------------------------------------
    Private intNumExtracted As Integer = 0

    ''' ---------------------------------------------------------------------
    ''' <summary>
    ''' Memeber variable holding the extraction configuration settings.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	[Administrator]	4/14/2005	Created
    ''' </history>
    ''' ---------------------------------------------------------------------
    Private cntOption As Integer

    ''' ---------------------------------------------------------------------
    ''' <summary>
    ''' Member variable holding the elvaria dvd's binary folder path.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	[Administrator]	4/18/2005	Created
    ''' </history>
    ''' ---------------------------------------------------------------------
    Private cntBiPath As String

    ''' ---------------------------------------------------------------------
    ''' <summary>
    ''' Member variable holding the elvaria dvd's database file path.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	[Administrator]	4/18/2005	Created
    ''' </history>
    ''' ---------------------------------------------------------------------
    Private cntDbPath As String

    ''' ---------------------------------------------------------------------
    ''' <summary>
    ''' Member variable holding the destination output folder.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	[Administrator]	4/18/2005	Created
    ''' </history>
    ''' ---------------------------------------------------------------------
    Private cntDesPath As String

    ''' ---------------------------------------------------------------------
    ''' <summary>
    ''' Member variable holding the root category.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	[Administrator]	4/18/2005	Created
    ''' </history>
    ''' ---------------------------------------------------------------------
    Private cntRootCate As LibraryCategory

    ''' ---------------------------------------------------------------------
    ''' <summary>
    ''' Enumeration use to to specify the extraction options. Flags on each extraction
    ''' options.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	[Administrator]	4/15/2005	Created
    ''' </history>
    ''' ---------------------------------------------------------------------
    <Flags()> Enum ExtractOption
        ''' <summary>
        ''' Each value is a separate power of two, so each option owns one bit of cntOption, and
        ''' all five together make 31. A new option needs the next free bit, 32.
        ''' </summary>
        CoverImage = 1
        Chapter = 2
        Subtitle = 4
        Resource = 8
        ClkFile = 16
    End Enum

#End Region

#Region " Public Property"

    ''' ---------------------------------------------------------------------
    ''' <summary>
    ''' Property used to get or set the number of extracted videos.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	[Administrator]	4/14/2005	Created
    ''' </history>
    ''' ---------------------------------------------------------------------
    Public Property NumExtractedVideos() As Integer
        Get
            ' A plain counter with no range check. Initialize is the only place that resets it
            ' to 0.
            Return intNumExtracted
        End Get

        Set(ByVal Value As Integer)
            intNumExtracted = Value
        End Set
    End Property

    ''' ---------------------------------------------------------------------
    ''' <summary>
    ''' Property used to get or set the cover image extraction option.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	[Administrator]	4/14/2005	Created
    ''' </history>
    ''' ---------------------------------------------------------------------
    Public Property ExtractCover() As Boolean
        Get
            ' A nonzero masked result means the bit is set. For example, with cntOption = 17
            ' (ClkFile + CoverImage), 17 And 1 = 1 gives True and 17 And 2 = 0 gives False.
            If (cntOption And ExtractOption.CoverImage) > 0 Then
                Return True
            Else : Return False
            End If
        End Get

        Set(ByVal Value As Boolean)
            ' Subtracting is only correct because the bit is known to be set. Subtracting 1
            ' from 16 would give 15 and turn on Chapter, Subtitle and Resource instead.
            If ExtractCover And (Value = False) Then
                cntOption = cntOption - ExtractOption.CoverImage
            ElseIf (ExtractCover = False) And Value Then
                ' Adding equals Or here only because the bit is known to be clear. Setting a
                ' value it already has leaves cntOption unchanged.
                cntOption = cntOption + ExtractOption.CoverImage
            End If
        End Set
    End Property

    ''' ---------------------------------------------------------------------
    ''' <summary>
    ''' Property used to get or set the chapter extraction option.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	[Administrator]	4/14/2005	Created
    ''' </history>
    ''' ---------------------------------------------------------------------
    Public Property ExtractChapter() As Boolean
        Get
            If (cntOption And ExtractOption.Chapter) > 0 Then
                Return True
            Else : Return False
            End If
        End Get

        Set(ByVal Value As Boolean)
            ' Same guarded subtract and add as ExtractCover, using bit value 2.
            If ExtractChapter And (Value = False) Then
                cntOption = cntOption - ExtractOption.Chapter
            ElseIf (ExtractChapter = False) And Value Then
                cntOption = cntOption + ExtractOption.Chapter
            End If
        End Set
    End Property

    ''' ---------------------------------------------------------------------
    ''' <summary>
    ''' Property used to get or set the subtitle extraction option.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	[Administrator]	4/14/2005	Created
    ''' </history>
    ''' ---------------------------------------------------------------------
    Public Property ExtractSubtitle() As Boolean
        Get
            If (cntOption And ExtractOption.Subtitle) > 0 Then
                Return True
            Else : Return False
            End If
        End Get

        Set(ByVal Value As Boolean)
            ' Same guarded subtract and add as ExtractCover, using bit value 4.
            If ExtractSubtitle And (Value = False) Then
                cntOption = cntOption - ExtractOption.Subtitle
            ElseIf (ExtractSubtitle = False) And Value Then
                cntOption = cntOption + ExtractOption.Subtitle
            End If
        End Set
    End Property

    ''' ---------------------------------------------------------------------
    ''' <summary>
    ''' Property used to get or set the resource extraction option.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	[Administrator]	4/14/2005	Created
    ''' </history>
    ''' ---------------------------------------------------------------------
    Public Property ExtractResource() As Boolean
        Get
            If (cntOption And ExtractOption.Resource) > 0 Then
                Return True
            Else : Return False
            End If
        End Get

        Set(ByVal Value As Boolean)
            ' Same guarded subtract and add as ExtractCover, using bit value 8.
            If ExtractResource And (Value = False) Then
                cntOption = cntOption - ExtractOption.Resource
            ElseIf (ExtractResource = False) And Value Then
                cntOption = cntOption + ExtractOption.Resource
            End If
        End Set
    End Property

    ''' ---------------------------------------------------------------------
    ''' <summary>
    ''' Property used to get or set the clk file extraction option.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	[Administrator]	4/14/2005	Created
    ''' </history>
    ''' ---------------------------------------------------------------------
    Public Property ExtractClkFile() As Boolean
        Get
            If (cntOption And ExtractOption.ClkFile) > 0 Then
                Return True
            Else : Return False
            End If
        End Get

        Set(ByVal Value As Boolean)
            ' Same guarded subtract and add as ExtractCover, using bit value 16, which
            ' Initialize turns on by default.
            If ExtractClkFile And (Value = False) Then
                cntOption = cntOption - ExtractOption.ClkFile
            ElseIf (ExtractClkFile = False) And Value Then
                cntOption = cntOption + ExtractOption.ClkFile
            End If
        End Set
    End Property

    ''' ---------------------------------------------------------------------
    ''' <summary>
    ''' Property used to get or set the elvaria dvd's binary folder path.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	[Administrator]	4/14/2005	Created
    ''' </history>
    ''' ---------------------------------------------------------------------
    Public Property BinaryPath() As String
        Get
            Return cntBiPath
        End Get

        Set(ByVal Value As String)
            If Value Is Nothing Then
                cntBiPath = String.Empty
            Else
                Dim lpStrPath As String = String.Empty
                Dim lpFileDir As System.IO.DirectoryInfo = Nothing
                ' Trailing separators are removed and exactly one is added back, so "D:\Bin\\"
                ' and "D:\Bin" both become "D:\Bin\".
                lpStrPath = Value.TrimEnd(System.IO.Path.DirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
                lpFileDir = New System.IO.DirectoryInfo(lpStrPath)
                ' FullName resolves a relative path against the current directory when the
                ' property is set, not when it is used. Unlike DestinationPath, the folder is
                ' not checked or created.
                cntBiPath = lpFileDir.FullName
            End If
        End Set
    End Property

    ''' ---------------------------------------------------------------------
    ''' <summary>
    ''' Property used to get or set the elvaria dvd's database file path.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	[Administrator]	4/14/2005	Created
    ''' </history>
    ''' ---------------------------------------------------------------------
    Public Property DatabasePath() As String
        Get
            Return cntDbPath
        End Get

        Set(ByVal Value As String)
            If Value Is Nothing Then
                cntDbPath = String.Empty
            Else
                Dim lpFileDB As System.IO.FileInfo = Nothing
                ' The path is made absolute but the file need not exist, and no separator is
                ' added because the path names a file.
                lpFileDB = New System.IO.FileInfo(Value)
                cntDbPath = lpFileDB.FullName
            End If
        End Set
    End Property

    ''' ---------------------------------------------------------------------
    ''' <summary>
    ''' Property used to get or set the destination directory string.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	[Administrator]	4/14/2005	Created
    ''' </history>
    ''' ---------------------------------------------------------------------
    Public Property DestinationPath() As String
        Get
            Return cntDesPath
        End Get

        Set(ByVal Value As String)
            If Value Is Nothing Then
                cntDesPath = String.Empty
            Else
                Dim lpStrPath As String = String.Empty
                Dim lpFileDir As System.IO.DirectoryInfo = Nothing
                lpStrPath = Value.TrimEnd(System.IO.Path.DirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
                lpFileDir = New System.IO.DirectoryInfo(lpStrPath)
                ' Setting this property creates the folder as a side effect. If Create throws,
                ' the exception leaves the setter before the assignment below, so the previous
                ' path is kept.
                If lpFileDir.Exists = False Then
                    lpFileDir.Create()
                End If
                cntDesPath = lpFileDir.FullName
            End If
        End Set
    End Property

    ''' ---------------------------------------------------------------------
    ''' <summary>
    ''' Property used to get the root category.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	[Administrator]	4/18/2005	Created
    ''' </history>
    ''' ---------------------------------------------------------------------
    Public ReadOnly Property RootCategory() As LibraryCategory
        Get
            ' Read-only. Only Initialize replaces it, and anyone holding the old category
            ' keeps that old object.
            Return cntRootCate
        End Get
    End Property

#End Region

#Region " Public Shared Method"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Returns the instance of this class.
    ''' </summary>
    ''' <returns>
    ''' CvState 
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	[Administrator]	4/14/2005	Created
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetCurrentState() As CvState
        Try
            ' The instance is created on the first call, and every later call returns the same
            ' object. That is how the options dialog and the rest of the program share
            ' settings.
            If (cntState Is Nothing) Then
                cntState = New CvState()
            End If
            Return cntState
        Catch lpEx As System.Threading.ThreadAbortException
            Throw lpEx
        Catch lpEx As System.Exception
            Throw lpEx
        End Try
    End Function

#End Region

#Region " Private Construtor"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Instantiate an instance of this class.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	[Administrator]	4/14/2005	Created
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Private Sub New()
        ' Private, so GetCurrentState is the only way to get an instance.
        MyBase.New()
        Me.Initialize()
    End Sub

#End Region

#Region " Public Sub"
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Initialize the state of this object.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	[Administrator]	4/14/2005	Created
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Sub Initialize()
        ' By default only the CLK file option is on (16). Initialize is public and also resets
        ' the counter, the paths and the root category, so calling it discards every setting.
        cntOption = ExtractOption.ClkFile
        intNumExtracted = 0
        cntRootCate = New LibraryCategory()
        cntBiPath = String.Empty
        cntDbPath = String.Empty
        cntDesPath = String.Empty
    End Sub

#End Region

End Class 'END CLASS DEFINITION CvState
