Imports System.Collections

Public Class SimpleIntComparer
    Implements IComparer

    ''' <summary>
    ''' Compares the integers between the last "(" and last ")", so "Cam (10)" sorts after
    ''' "Cam (9)" rather than before it as plain text.
    ''' </summary>
    Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Try
            Dim s1 As String = x
            Dim s2 As String = y

            'Trim to get number
            Dim index As Integer = s1.LastIndexOf("(")
            Dim last As Integer = s1.LastIndexOf(")")
            s1 = s1.Substring(index + 1, last - index - 1)

            index = s2.LastIndexOf("(")
            last = s2.LastIndexOf(")")
            s2 = s2.Substring(index + 1, last - index - 1)
            'Then compare
            Dim i1 As Integer = s1
            Dim i2 As Integer = s2
            If i1 > i2 Then
                Return 1
            ElseIf i1 = i2 Then
                Return 0
            Else
                Return -1
            End If
        Catch
            ' Any failure, such as Nothing, a missing ")" or non-numeric text, sorts
            ' before numbered entries, and such entries sort among themselves as plain text.
            Dim n1 As Integer
            Dim n2 As Integer
            Dim ok1 As Boolean = TryGetNumber(x, n1)
            Dim ok2 As Boolean = TryGetNumber(y, n2)
            If ok1 Then
                Return 1
            ElseIf ok2 Then
                Return -1
            End If
            Return String.CompareOrdinal(Convert.ToString(x), Convert.ToString(y))
        End Try

    End Function

    Private Function TryGetNumber(ByVal o As Object, ByRef n As Integer) As Boolean
        Try
            Dim s As String = o
            Dim index As Integer = s.LastIndexOf("(")
            Dim last As Integer = s.LastIndexOf(")")
            s = s.Substring(index + 1, last - index - 1)
            n = s
            Return True
        Catch
            Return False
        End Try
    End Function
End Class
