' Supports designer editing of track list columns. The header collection editor makes every new
' column a TrackColumnHeader, which adds binding and formatting settings to an ordinary column
' header. TrackListViewEvaluatorConverter fills the EvaluatorType drop-down with concrete classes
' that implement ITrackListViewEvaluator. It collects them from loaded assemblies and adds more as
' further assemblies load.
Imports System
Imports System.Collections
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Design
Imports System.Reflection

#Region " Classes "

Public Class TrackColumnHeaderCollectionEditor
    Inherits CollectionEditor

    Public Sub New()
        MyBase.New(GetType(ListView.ColumnHeaderCollection))
    End Sub

    ''' <summary>
    ''' Offering only TrackColumnHeader lets every designer-added column be cast to it when the list
    ''' view renders cells.
    ''' </summary>
    Protected Overrides Function CreateNewItemTypes() As Type()
        Return New Type() {GetType(TrackColumnHeader)}
    End Function

    Protected Overrides Function CreateInstance(ByVal itemType As Type) As Object
        ' itemType is ignored because TrackColumnHeader is the only type offered.
        Return New TrackColumnHeader
    End Function

End Class

<Serializable()> Public Class TrackColumnHeader
    Inherits ColumnHeader

    Private _propertyName As String = Nothing
    Private _formatString As String
    ''' <summary>
    ''' Instantiated each time a cell is formatted, so the type needs a public parameterless
    ''' constructor and must implement IFormatProvider.
    ''' </summary>
    Private _formatProvider As Type
    Private _customEval As Boolean = False
    ''' <summary>
    ''' Used only when CustomEval is true. It is instantiated for each cell, so it needs a public
    ''' parameterless constructor.
    ''' </summary>
    Private _customEvalType As Type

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

    Public Property FormatProvider() As Type
        Get
            Return _formatProvider
        End Get
        Set(ByVal Value As Type)
            If Not Object.Equals(_formatProvider, Value) Then
                _formatProvider = Value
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

    <TypeConverter(GetType(TrackListViewEvaluatorConverter))> Public Property EvaluatorType() As Type
        Get
            Return _customEvalType
        End Get
        Set(ByVal Value As Type)
            If Not Object.Equals(_customEvalType, Value) Then
                _customEvalType = Value
            End If
        End Set
    End Property

End Class

Public Class TrackListViewEvaluatorConverter
    Inherits TypeListConverter

    ''' <summary>
    ''' Shared by all converters and appended to from the AssemblyLoad event, hence the synchronized
    ''' wrapper.
    ''' </summary>
    Private Shared _types As ArrayList = ArrayList.Synchronized(New ArrayList)

    Shared Sub New()
        Dim asm As Assembly
        For Each asm In AppDomain.CurrentDomain.GetAssemblies
            AddTypes(asm)
        Next
        AddHandler AppDomain.CurrentDomain.AssemblyLoad, AddressOf AppDomainAssemblyLoad
    End Sub

    Private Shared Sub AddTypes(ByVal asm As Assembly)
        Dim t As Type
        Dim found As Type()
        Try
            ' When some types fail to load, the exception still lists the loadable ones, with
            ' Nothing in place of each failure; the null check below skips those.
            found = asm.GetTypes
        Catch ex As ReflectionTypeLoadException
            found = ex.Types
        End Try
        For Each t In found
            ' GetInterfaces includes inherited interfaces, so a class that gets
            ' ITrackListViewEvaluator from a base class is also accepted.
            If Not t Is Nothing AndAlso t.IsClass AndAlso Not t.IsAbstract AndAlso Array.IndexOf(t.GetInterfaces, GetType(ITrackListViewEvaluator)) >= 0 Then
                _types.Add(t)
            End If
        Next
    End Sub

    Private Shared Sub AppDomainAssemblyLoad(ByVal sender As Object, ByVal args As AssemblyLoadEventArgs)
        AddTypes(args.LoadedAssembly)
    End Sub

    Public Sub New()
        ' Each converter takes a snapshot of the types found so far. Assemblies loaded later
        ' appear only in converters created after them.
        MyBase.New(DirectCast(_types.ToArray(GetType(Type)), Type()))
    End Sub

End Class

#End Region
