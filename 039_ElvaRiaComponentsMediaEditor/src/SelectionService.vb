Imports System.ComponentModel.Design

''' <summary>
''' The chapters selected in the editor, in the order they were selected. SelectionChanged is
''' raised only when the selection really changes.
''' </summary>
Public Class SelectionService

    Private _selected As New ArrayList()

    ''' <summary>
    ''' selection is the initial selection; Nothing starts empty.
    ''' </summary>
    Public Sub New(ByVal selection As ICollection)
        If selection IsNot Nothing Then _selected.AddRange(selection)
    End Sub

    Public Event SelectionChanged As EventHandler

    Public Function GetSelectedComponents() As ICollection
        Return _selected.ToArray()
    End Function

    Public Function GetComponentSelected(ByVal component As Object) As Boolean
        Return _selected.Contains(component)
    End Function

    ''' <summary>
    ''' Replace makes components the whole selection; Add, Remove and Toggle change only the given
    ''' components.
    ''' </summary>
    Public Sub SetSelectedComponents(ByVal components As ICollection, ByVal selectionType As SelectionTypes)
        Dim before As Object() = _selected.ToArray()

        If (selectionType And SelectionTypes.Replace) = SelectionTypes.Replace Then _selected.Clear()
        For Each c As Object In components
            If (selectionType And SelectionTypes.Remove) = SelectionTypes.Remove OrElse _
               ((selectionType And SelectionTypes.Toggle) = SelectionTypes.Toggle AndAlso _selected.Contains(c)) Then
                _selected.Remove(c)
            ElseIf Not _selected.Contains(c) Then
                _selected.Add(c)
            End If
        Next

        If Not before.Cast(Of Object)().SequenceEqual(_selected.Cast(Of Object)()) Then
            RaiseEvent SelectionChanged(Me, EventArgs.Empty)
        End If
    End Sub

    Public Sub RemoveSelection(ByVal component As Object)
        If _selected.Contains(component) Then
            _selected.Remove(component)
            RaiseEvent SelectionChanged(Me, EventArgs.Empty)
        End If
    End Sub

End Class
