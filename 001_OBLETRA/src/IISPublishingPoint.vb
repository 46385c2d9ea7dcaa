''' <summary>
''' Holds a publishing point's location, source type, title and state values as a plain settable
''' record, with a field-by-field Clone, a multi-line ToString and value equality. Equality and
''' hashing use only Name, SiteName, VirtualPath, LiveSourceType, ArchiveState and Title. Two points
''' that differ only in PubState, StreamState or FragmentState therefore compare equal and hash
''' alike.
''' </summary>
Public Class IISPublishingPoint : Implements IEquatable(Of IISPublishingPoint)
    Public Enum LiveSourceTypes
        Push
        Pull
    End Enum
    Public Enum State
        Disabled
        Started
        Stopped
        Unknown
    End Enum
    Public Enum PublishingPointState
        Idle
        Starting
        Started
        Stopping
        Stopped
        Shuttingdown
        [Error]
        Unknown
    End Enum
    Public Enum PublishingPointCommand
        Start
        [Stop]
        Shutdown
    End Enum


    Public Property StreamState As State
    Public Property ArchiveState As State
    Public Property FragmentState As State
    Public Property PubState As PublishingPointState
    Public Property SiteName As String = String.Empty
    Public Property VirtualPath As String = String.Empty
    Public Property Name As String = String.Empty
    Public Property LiveSourceType As LiveSourceTypes = LiveSourceTypes.Push
    Public Property Title As String = String.Empty

    ''' <summary>
    ''' Enum values are copied and strings are immutable, so changing the clone's properties never
    ''' affects the original.
    ''' </summary>
    Public Function Clone() As IISPublishingPoint
        Return New IISPublishingPoint With {
            .Name = Me.Name,
            .SiteName = Me.SiteName,
            .VirtualPath = Me.VirtualPath,
            .PubState = Me.PubState,
            .StreamState = Me.StreamState,
            .ArchiveState = Me.ArchiveState,
            .FragmentState = Me.FragmentState,
            .Title = Me.Title,
            .LiveSourceType = Me.LiveSourceType
        }
    End Function
    Public Overrides Function ToString() As String
        ' Each label is padded to 20 characters so the values line up; "Name:" (5 characters) gets
        ' 15 trailing spaces.
        Dim len As Integer = 20

        Return ("Name:".PadRight(len) + Me.Name & vbCrLf & _
        "Title:".PadRight(len) + Me.Title & vbCrLf & _
        "SiteName:".PadRight(len) + Me.SiteName & vbCrLf & _
        "VirtualPath:".PadRight(len) + Me.VirtualPath & vbCrLf & _
        "LiveSourceType:".PadRight(len) + Me.LiveSourceType.ToString & vbCrLf & _
        "PubState:".PadRight(len) + Me.PubState.ToString & vbCrLf & _
        "StreamState:".PadRight(len) + Me.StreamState.ToString & vbCrLf & _
        "ArchiveState:".PadRight(len) + Me.ArchiveState.ToString & vbCrLf & _
        "FragmentState:".PadRight(len) + Me.FragmentState.ToString())
    End Function
    ''' <summary>
    ''' String.Equals is ordinal and case-sensitive here, so titles "Live" and "live" make two
    ''' points unequal.
    ''' </summary>
    Public Overloads Function Equals(other As IISPublishingPoint) As Boolean Implements IEquatable(Of IISPublishingPoint).Equals
        If other Is Nothing Then
            Return False
        End If
        Return Name.Equals(other.Name) AndAlso SiteName.Equals(other.SiteName) AndAlso VirtualPath.Equals(other.VirtualPath) _
        AndAlso LiveSourceType = other.LiveSourceType AndAlso ArchiveState = other.ArchiveState AndAlso Title.Equals(other.Title)
    End Function
    Public Overrides Function Equals(value As Object) As Boolean
        ' The TypeOf test also accepts subclasses, which then go through the typed comparison
        ' above.
        If value Is Nothing OrElse Not TypeOf value Is IISPublishingPoint Then
            Return False
        End If
        Return Me.Equals(DirectCast(value, IISPublishingPoint))
    End Function
    Public Overrides Function GetHashCode() As Integer
        ' Nothing strings hash as empty strings, and the XOR covers exactly the fields compared in
        ' Equals, so equal points always get equal hashes.
        Return If(Name, String.Empty).GetHashCode() Xor If(SiteName, String.Empty).GetHashCode() _
        Xor If(VirtualPath, String.Empty).GetHashCode() Xor LiveSourceType.GetHashCode() _
        Xor ArchiveState.GetHashCode() Xor If(Title, String.Empty).GetHashCode()
    End Function
End Class
