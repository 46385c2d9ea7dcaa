''' <summary>
''' Composite conditions that combine the Boolean results of child ICondition objects: And needs
''' every child true, Or needs any one, and Not inverts exactly one. Each passes the same context
''' table and service provider down to its children.
''' </summary>
Public Class AndCondition
    Implements ICondition

    Private _conditions As ICondition()

    Public Sub New(ByVal conditions As ICondition())
        If conditions.Length <= 1 Then
            Throw New ArgumentException("And must has least two child conditions")
        End If
        ' Make a copy
        Me._conditions = DirectCast(conditions.Clone(), ICondition())
    End Sub

    Public Function Execute(context As Hashtable, ByVal services As IServiceProvider) As Boolean Implements ICondition.Execute
        For Each condition As ICondition In _conditions
            ' Stops at the first false child, so later children are not executed.
            If Not condition.Execute(context, services) Then
                Return False
            End If
        Next
        Return True
    End Function
End Class

Public Class OrCondition
    Implements ICondition

    Private _conditions As ICondition()

    Public Sub New(ByVal conditions As ICondition())
        If conditions.Length <= 1 Then
            Throw New ArgumentException("Or must has least two child conditions")
        End If
        ' Make a copy
        Me._conditions = DirectCast(conditions.Clone(), ICondition())
    End Sub

    Public Function Execute(context As Hashtable, ByVal services As IServiceProvider) As Boolean Implements ICondition.Execute
        For Each condition As ICondition In _conditions
            ' Stops at the first true child; when none is true the result is False.
            If condition.Execute(context, services) Then
                Return True
            End If
        Next
        Return False
    End Function
End Class

Public Class NotCondition
    Implements ICondition

    Private _condition As ICondition

    Public Sub New(ByVal conditions As ICondition())
        If conditions.Length <> 1 Then
            Throw New ArgumentException("Or must has one child conditions")
        End If
        Me._condition = conditions(0)
    End Sub

    Public Function Execute(context As Hashtable, ByVal services As IServiceProvider) As Boolean Implements ICondition.Execute
        Return Not _condition.Execute(context, services)
    End Function
End Class
