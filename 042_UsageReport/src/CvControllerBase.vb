' Gives each thread controller its own service container and a typed lookup over it, which returns
' the type's default value when no matching service is registered.
Imports System.ComponentModel.Design
Imports ElvaRia.Data.Local
Imports ElvaRia.Upload.Components.Controller

Friend MustInherit Class CvControllerBase
    Inherits ThreadController

    Public Property Services() As ServiceContainer
    Public Sub New()
        Me.Services = New ServiceContainer()
    End Sub

    Public Sub New(ByVal serviceSet As System.IServiceProvider)
        ' Passing the provider in as the container's parent makes lookups that miss here fall
        ' through to it.
        Me.Services = New ServiceContainer(serviceSet)
    End Sub
    Protected Overridable Function GetService(Of T)() As T
        Dim resultItem As T = Nothing
        If Not (Me.Services Is Nothing) Then
            resultItem = CType(Me.Services.GetService(GetType(T)), T)
        End If
        Return resultItem
    End Function
End Class
