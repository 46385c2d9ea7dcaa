' Holds a position and a state name for one item of a separated gauge. Setting either to a new
' value raises Changed, which carries no detail of which property changed.
Imports System.ComponentModel

Namespace Controls
Public Class SeperatedGuageItem
  Inherits Component

#Region " Public "


#Region " Events "

  Public Event Changed(ByVal sender As Object, ByVal e As EventArgs)

  Private Sub OnChanged()
    RaiseEvent Changed(Me, EventArgs.Empty)
  End Sub

#End Region

#Region " Properties "

  Private _positin As Single
  Public Property Position() As Single
    Get
      Return _positin
    End Get
    Set(ByVal value As Single)
      If Not Object.Equals(value, _positin) Then
        _positin = value
        OnChanged()
      End If
    End Set
  End Property

  Private _state As String
  Public Property State() As String
    Get
      Return _state
    End Get
    Set(ByVal value As String)
      If Not Object.Equals(value, _state) Then
        _state = value
        OnChanged()
      End If
    End Set
  End Property

#End Region

#End Region

End Class
End Namespace
