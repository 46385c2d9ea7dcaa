' Extends the designer's collection editor so each new item gets a default name that no existing
' item already uses, built from its type name plus a counter. EditValue keeps the edited
' collection in a field for the length of the base edit. CreateInstance is called from inside that
' edit and reads the current items from the field. The name is written to the String property
' named in the constructor.
Imports System.Drawing.Design
Imports System.ComponentModel.Design
Namespace Controls

    Public Class NamedItemCollectionEditor
        Inherits System.ComponentModel.Design.CollectionEditor

        ''' <summary>
        ''' Found once and then reused for later item types without checking them again; it stays
        ''' Nothing while no suitable property has been found.
        ''' </summary>
        Private _property As Reflection.PropertyInfo
        Private _editValue As Object
        Private _propertyName As String

        Public Sub New(ByVal t As Type, ByVal propertyName As String)
            MyBase.New(t)
            _propertyName = propertyName
        End Sub

        Public Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As System.IServiceProvider, ByVal value As Object) As Object
            ' CreateInstance runs within this base call and reads _editValue; the field is cleared
            ' afterwards.
            _editValue = value
            Dim result As Object = MyBase.EditValue(context, provider, value)
            _editValue = Nothing
            Return result
        End Function

        Private Sub TypeGetPropertyInfo(ByVal t As Type)
            If _property Is Nothing Then
                Dim p As Reflection.PropertyInfo = t.GetProperty(_propertyName)
                ' Accepts only a public property that can be both read and written and whose type
                ' is exactly String; otherwise new items keep whatever name the base gave them.
                If (p IsNot Nothing) AndAlso (p.CanWrite And p.CanRead And Object.ReferenceEquals(p.PropertyType, GetType(String))) Then
                    _property = p
                End If
            End If
        End Sub

        Protected Overrides Function CreateInstance(ByVal itemType As System.Type) As Object
            Dim result As Object = MyBase.CreateInstance(itemType)

            TypeGetPropertyInfo(itemType)

            If _property IsNot Nothing Then
                Dim items() As Object = GetItems(_editValue)

                Dim name As String

                Dim i As Integer = 0
                ' Tries the bare type name first, then appends 1, 2 and so on; e.g. for type Clip
                ' with Clip and Clip1 already present, the new item becomes Clip2.
                Do
                    name = GetName(itemType, i)
                    i += 1
                Loop While IsNameExists(name, items)

                _property.SetValue(result, name, Nothing)

            End If

            Return result
        End Function


        Private Function IsNameExists(ByVal name As String, ByVal items() As Object) As Boolean
            For Each item As Object In items
                ' String.Compare without options is case-sensitive, so clip and Clip count as
                ' different names.
                If String.Compare(name, CStr(_property.GetValue(item, Nothing))) = 0 Then
                    Return True
                End If
            Next
            Return False
        End Function

        Private Function GetName(ByVal itemType As Type, ByVal index As Integer) As String
            Dim result As String = itemType.Name
            If index > 0 Then
                result &= index.ToString()
            End If
            Return result
        End Function

    End Class
End Namespace
