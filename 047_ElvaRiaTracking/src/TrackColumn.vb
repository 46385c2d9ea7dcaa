' Describes list columns for the designer. A TrackColumn holds a caption, a width, a bound
' property name, a format string and a flag for custom evaluation. TrackColumnCollection is a
' typed list of these columns, edited through TrackColumnCollectionEditor. TrackColumnEvalArgs
' hands a column index and a track listener to code that supplies the text for a custom column.
Imports System
Imports System.Collections
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.ComponentModel.Design

#Region " Classes "

''' <summary>
''' Serializable and hidden from the designer's component tray. Its setters only store values and
''' raise no change events.
''' </summary>
<Serializable(), DesignTimeVisible(False)> Public Class TrackColumn
    Inherits Component

    Private _caption As String
    ''' <summary>
    ''' Matches the DefaultValue(50) on Width, so the designer omits an unchanged width. Change both
    ''' together.
    ''' </summary>
    Private _width As Integer = 50
    Private _propertyName As String = Nothing
    Private _formatString As String
    Private _customEval As Boolean = False

    Public Property Caption() As String
        Get
            Return _caption
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(_caption, Value) Then
                _caption = Value
            End If
        End Set
    End Property

    <DefaultValue(50)> Public Property Width() As Integer
        Get
            Return _width
        End Get
        Set(ByVal Value As Integer)
            If Not Object.Equals(_width, Value) Then
                _width = Value
            End If
        End Set
    End Property

    Public Property PropertyName() As String
        Get
            Return _propertyName
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(_propertyName, Value) Then
                _propertyName = Value
            End If
        End Set
    End Property

    Public Property FormatString() As String
        Get
            Return _formatString
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(_formatString, Value) Then
                _formatString = Value
            End If
        End Set
    End Property

    <DefaultValue(False)> Public Property CustomEval() As Boolean
        Get
            Return _customEval
        End Get
        Set(ByVal Value As Boolean)
            If Not Object.Equals(_customEval, Value) Then
                _customEval = Value
            End If
        End Set
    End Property

    Public Overrides Function ToString() As String
        ' VB string comparison treats Nothing as "", so a missing caption and an empty caption
        ' both show "(unknown)".
        Return CType(IIf(Caption <> "", Caption, "(unknown)"), String)
    End Function

End Class

''' <summary>
''' The handler reads ColumnIndex and TrackListener, then writes the text to show into Value, which
''' starts empty rather than Nothing.
''' </summary>
Public Class TrackColumnEvalArgs
    Inherits EventArgs

    Private _columnIndex As Integer
    Private _trackListener As ITrackListener
    Private _value As String = String.Empty

    Public Sub New(ByVal index As Integer, ByVal listener As ITrackListener)
        _columnIndex = index
        _trackListener = listener
    End Sub

    Public ReadOnly Property ColumnIndex() As Integer
        Get
            Return _columnIndex
        End Get
    End Property

    Public ReadOnly Property TrackListener() As ITrackListener
        Get
            Return _trackListener
        End Get
    End Property

    Public Property Value() As String
        Get
            Return _value
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(_value, Value) Then
                _value = Value
            End If
        End Set
    End Property
End Class

''' <summary>
''' Each member forwards to CollectionBase's inner list, so Add returns the new position and Item
''' throws for an index out of range.
''' </summary>
Public Class TrackColumnCollection
    Inherits CollectionBase

    Public Function Add(ByVal value As TrackColumn) As Integer
        Return MyBase.List.Add(value)
    End Function

    Public Function Contains(ByVal value As TrackColumn) As Boolean
        Return MyBase.List.Contains(value)
    End Function

    Public Function IndexOf(ByVal value As TrackColumn) As Integer
        Return MyBase.List.IndexOf(value)
    End Function

    Public Sub Insert(ByVal index As Integer, ByVal value As TrackColumn)
        MyBase.List.Insert(index, value)
    End Sub

    Default Public ReadOnly Property Item(ByVal index As Integer) As TrackColumn
        Get
            Return CType(MyBase.List.Item(index), TrackColumn)
        End Get
    End Property

    Public Sub Remove(ByVal value As TrackColumn)
        MyBase.List.Remove(value)
    End Sub
End Class

Public Class TrackColumnCollectionEditor
    Inherits CollectionEditor

    Public Sub New()
        ' Tells the designer which collection type this editor works on.
        MyBase.New(GetType(TrackColumnCollection))
    End Sub
End Class

#End Region
