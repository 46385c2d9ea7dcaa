''' <summary>
''' Supplies empty overridable bodies for every IService lifecycle member, so a derived service
''' overrides only the steps it needs; the protected constructor limits creation to subclasses.
''' </summary>
Public MustInherit Class AbstractService
    Implements IService

    Protected Sub New()
    End Sub

    Public Overridable Sub Initialize() Implements IService.Initialize
    End Sub

    Public Overridable Sub OnEnd() Implements IService.OnEnd
    End Sub

    Public Overridable Sub OnPause() Implements IService.OnPause
    End Sub

    Public Overridable Sub OnStart() Implements IService.OnStart
    End Sub

    Public Overridable Sub Uninitialize() Implements IService.Uninitialize
    End Sub

    Public Overridable Sub OnContinue() Implements IService.OnContinue
    End Sub

End Class
