''' <summary>
''' Supplies empty overridable bodies for each IService lifecycle member it implements. A derived
''' service overrides only the hooks it needs, and any hook it leaves alone does nothing when
''' called.
''' </summary>
Public MustInherit Class AbstractService
    Implements OBLETRA.IService

#Region "IService Members"

    Public Overridable Sub Initialize() Implements IService.Initialize

    End Sub

    Public Overridable Sub OnEnd() Implements IService.OnEnd

    End Sub

    Public Overridable Sub OnPause() Implements IService.OnPause

    End Sub

    Public Overridable Sub OnStart(Optional args As String() = Nothing) Implements IService.OnStart

    End Sub

    Public Overridable Sub Uninitialize() Implements IService.Uninitialize

    End Sub

#End Region

    Public Overridable Sub OnContinue() Implements OBLETRA.IService.OnContinue

    End Sub
End Class
