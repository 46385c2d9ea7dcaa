' Defines a four-sided integer padding value and a type converter that lets the property grid show
' it as an expandable node with Left, Right, Top and Bottom sub-properties. When one sub-property
' is edited, the grid builds a whole new value through CreateInstance from all four current
' values, since a structure cannot be changed in place through the grid.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D

Namespace Controls

    ''' <summary>
    ''' The attribute links the structure to PaddingConverter wherever it appears in the grid;
    ''' Serializable allows runtime serialization of the four fields.
    ''' </summary>
    <TypeConverter(GetType(PaddingConverter))> _
    <Serializable()> _
    Public Structure Padding
        Private _left As Integer
        Private _right As Integer
        Private _top As Integer
        Private _bottom As Integer

        ''' <summary>
        ''' Arguments run left, right, top, bottom, which is not clockwise order; callers must keep
        ''' this order.
        ''' </summary>
        Public Sub New(ByVal left As Integer, ByVal right As Integer, ByVal top As Integer, ByVal bottom As Integer)
            _left = left
            _right = right
            _top = top
            _bottom = bottom
        End Sub

        Public Property Left() As Integer
            Get
                Return _left
            End Get
            Set(ByVal value As Integer)
                _left = value
            End Set
        End Property

        Public Property Right() As Integer
            Get
                Return _right
            End Get
            Set(ByVal value As Integer)
                _right = value
            End Set
        End Property

        Public Property Top() As Integer
            Get
                Return _top
            End Get
            Set(ByVal value As Integer)
                _top = value
            End Set
        End Property

        Public Property Bottom() As Integer
            Get
                Return _bottom
            End Get
            Set(ByVal value As Integer)
                _bottom = value
            End Set
        End Property

        ''' <summary>
        ''' Prints the sides in constructor order, e.g. New Padding(1, 2, 3, 4) shows as "1, 2, 3,
        ''' 4".
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format("{0}, {1}, {2}, {3}", _
                                 Left, _
                                 Right, _
                                 Top, _
                                 Bottom)
        End Function
    End Structure

    Public Class PaddingConverter
        Inherits TypeConverter

        ''' <summary>
        ''' Returning True is what makes the grid offer the expand box for the sub-properties.
        ''' </summary>
        Public Overrides Function GetPropertiesSupported(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Reads the four values the grid collected by property name; a missing key unboxes Nothing
        ''' as 0 for that side.
        ''' </summary>
        Public Overrides Function CreateInstance(ByVal context As ITypeDescriptorContext, ByVal propertyValues As System.Collections.IDictionary) As Object
            Return New Padding(CType(propertyValues("Left"), Integer), _
                               CType(propertyValues("Right"), Integer), _
                               CType(propertyValues("Top"), Integer), _
                               CType(propertyValues("Bottom"), Integer))
        End Function

        Public Overrides Function GetCreateInstanceSupported(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetProperties(ByVal context As ITypeDescriptorContext, ByVal value As Object, ByVal attributes() As System.Attribute) As PropertyDescriptorCollection
            ' Sorting by this list shows the sides in constructor order instead of alphabetically;
            ' the value argument is ignored because every Padding has the same properties.
            Return TypeDescriptor.GetProperties(GetType(Padding), attributes).Sort(New String() {"Left", "Right", "Top", "Bottom"})
        End Function

    End Class
End Namespace
