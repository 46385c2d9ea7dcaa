''' <summary>
''' Represents the information for a media chapter event.
''' </summary>
Public Class MediaChapterEventArgs
    Inherits EventArgs


#Region " Fields "

    ''' <summary>
    ''' Chapter that raised the event or was added or removed.
    ''' </summary>
    Private _chapter As MediaChapter
    ''' <summary>
    ''' Nothing for collection add and remove events.
    ''' </summary>
    Private _propertyName As String

#End Region


#Region " Constructor "

    Public Sub New(ByVal chapter As MediaChapter, ByVal name As String)
        _chapter = chapter
        _propertyName = name
    End Sub

#End Region


#Region " Public Properties "

    Public ReadOnly Property Chapter() As MediaChapter
        Get
            Return _chapter
        End Get
    End Property

    Public ReadOnly Property PropertyName() As String
        Get
            Return _propertyName
        End Get
    End Property

#End Region

End Class


''' <summary>
''' Represents the information for a media vitual chapter event.
''' </summary>
Public Class MediaChapterEventArgs_VC
    Inherits MediaChapterEventArgs

#Region " Fields "

    ''' <summary>
    ''' Previous non-empty virtual chapter name. The new name is on Chapter.VirtualChapter.
    ''' </summary>
    Private _oldVirtualChapterName As String

#End Region


#Region " Constructor "

    Public Sub New(ByVal chapter As MediaChapter, ByVal name As String, ByVal oldVirtualChapterName As String)
        MyBase.New(chapter, name)
        _oldVirtualChapterName = oldVirtualChapterName
    End Sub

#End Region


#Region " Public Properties "

    Public ReadOnly Property OldVirtualChapterName() As String
        Get
            Return _oldVirtualChapterName
        End Get
    End Property

#End Region

End Class

''' <summary>
''' Handles a chapter's change, or a chapter added to or removed from a collection.
''' </summary>
Public Delegate Sub MediaChapterEventHandler(ByVal sender As Object, ByVal e As MediaChapterEventArgs)
