' Base for the manager's background controllers, adding a service container on top of the
' ThreadController base so subclasses can look up shared services. A controller built with a
' parent provider wraps it in a new ServiceContainer, so lookups fall back to that parent. Without
' a parent, Services stays empty until CreateServices runs. ConvertParameter gives subclasses a
' typed view of the untyped Run parameter.
Imports ElvaRia.Upload.Components
Imports ElvaRia.Upload.Components.Controller
Imports System.ComponentModel.Design

Namespace Controller
  Friend MustInherit Class CvManagerThreadController
    Inherits ThreadController
    Implements IWithServices

    Private _CallingComponent As Object
    Public Property CallingComponent() As Object
      Get
        Return _CallingComponent
      End Get
      Set(ByVal value As Object)
        _CallingComponent = value
      End Set
    End Property

    Private serviceProvider As ServiceContainer
    Public Property Services() As System.IServiceProvider Implements IWithServices.Services
      Get
        Return serviceProvider
      End Get

      Set(ByVal value As System.IServiceProvider)
        serviceProvider = value
      End Set
    End Property

    ''' <summary>
    ''' Returns the type's default, Nothing for reference types, when no container exists or the
    ''' service is not registered.
    ''' </summary>
    Public Function GetServiceInType(Of T)() As T Implements IWithServices.GetServiceInType
      Dim service As T = Nothing
      If Services IsNot Nothing Then
        service = CType(Services.GetService(GetType(T)), T)
      End If

      Return service
    End Function

    Public Function GetService(ByVal serviceType As System.Type) As Object Implements System.IServiceProvider.GetService
      If Services IsNot Nothing Then
        Return Services.GetService(serviceType)
      End If

      Return Nothing
    End Function

    Protected Overridable Sub CreateServices()
      Try
        If Services Is Nothing Then
          Services = New ServiceContainer()
        End If
      Catch ex As Threading.ThreadAbortException
        Throw ex
      Catch ex As Exception
      End Try
    End Sub

    Protected Overridable Sub DisposeServices()
      Try
        'Dispose services
        If Services IsNot Nothing Then
          If TypeOf Services Is IDisposable Then
            DirectCast(Services, IDisposable).Dispose()
          End If
          ' Cleared after disposal, so GetService and GetServiceInType then return Nothing.
          Services = Nothing
        End If
      Catch ex As Threading.ThreadAbortException
        Throw ex
      Catch ex As Exception
      End Try
    End Sub

    Public Sub New()
    End Sub

    Public Sub New(existingServices As IServiceProvider)
      MyClass.New()
      If existingServices IsNot Nothing Then
        Services = New ServiceContainer(existingServices)
      End If
    End Sub

    Protected Overrides Sub Run(ByVal parameter As Object)

    End Sub

    Protected Shared Function ConvertParameter(Of T)(ByVal objValue As Object) As T
      ' A null or mismatched value yields default(T); for an enum that is 0, so a
      ' CvServiceController given Nothing only queries the status.
      If objValue IsNot Nothing AndAlso TypeOf objValue Is T Then
        Return CType(objValue, T)
      End If

      Return Nothing
    End Function

  End Class
End Namespace
