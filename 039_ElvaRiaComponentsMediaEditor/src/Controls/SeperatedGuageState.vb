' Names one state of a separated gauge and owns its palette. A new name, or any Changed event from
' the palette, is passed on as this state's own Changed event, and ToString returns the name.
Imports System.ComponentModel
Imports System.Drawing

Namespace Controls
<DesignTimeVisible(False)> _
Public Class SeperatedGuageState
  Inherits Component

#Region " Public "

#Region " Methods "

  Public Overrides Function ToString() As String
    Return _stateName
  End Function

#End Region

#Region " Properties "

  Private _palette As New SeperatedGuagePalette()
  ''' <summary>
  ''' Serialized as content, so the designer writes the settings inside the read-only palette
  ''' instead of replacing it.
  ''' </summary>
  <DesignerSerializationVisibility(DesignerSerializationVisibility.Content)> _
  Public ReadOnly Property Palette() As SeperatedGuagePalette
    Get
      Return _palette
    End Get
  End Property


  Private _stateName As String
  Public Property StateName() As String
    Get
      Return _stateName
    End Get
    Set(ByVal value As String)
      If Not Object.Equals(value, _stateName) Then
        _stateName = value
        OnChanged()
      End If
    End Set
  End Property

#Region " Events "

  Public Event Changed(ByVal sender As Object, ByVal e As EventArgs)

  Private Sub OnChanged()
    RaiseEvent Changed(Me, EventArgs.Empty)
  End Sub

#End Region

#End Region

#End Region

#Region " Private "

  Public Sub New()
    ' The palette exists from field initialisation, so its handler is wired once for the life of
    ' the state.
    AddHandler _palette.Changed, AddressOf PaletteChanged
  End Sub

  Private Sub PaletteChanged(ByVal sender As Object, ByVal e As EventArgs)
    OnChanged()
  End Sub

#End Region

End Class
End Namespace
