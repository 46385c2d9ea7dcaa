' ContentPanel is a base user control that holds a service provider and passes it down a tree of
' nested panels, so child controls can look up shared services such as the root form or thread
' controllers. LoadContent runs in a fixed order: it registers receivers, gives each IWithServices
' child its own ServiceContainer over this panel's provider, then loads the child panels.
' UnloadContent works the other way round, unloading children first and unregistering last.
' DrawingControl holds shared helpers that pause and resume window repainting through a Win32
' message and fill areas with vertical or radial gradients.
Imports System.Windows.Forms
Imports System.Runtime.InteropServices


Friend Class ContentPanel
    Inherits UserControl
    Implements IWithServices

#Region "prop: Services"
    Private _Services As System.IServiceProvider
    Public Property Services() As System.IServiceProvider Implements IWithServices.Services
        Get
            Return _Services
        End Get
        Set(ByVal value As System.IServiceProvider)
            _Services = value
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing (the default of T) when no provider has been assigned or the provider has no
    ''' service of type T.
    ''' </summary>
    Public Function GetServiceInType(Of T)() As T Implements IWithServices.GetServiceInType
        Dim _result As T = Nothing
        If Services IsNot Nothing Then
            _result = CType(Services.GetService(GetType(T)), T)
        End If

        Return _result
    End Function
#End Region

#Region "Method: GetService (for Aerable Control just in case)"
    ''' <summary>
    ''' Implements IServiceProvider by passing the request to the assigned provider, returning
    ''' Nothing when none is set.
    ''' </summary>
    Public Function GetService(ByVal serviceType As System.Type) As Object Implements System.IServiceProvider.GetService
        Dim _result As Object = Nothing
        If Services IsNot Nothing Then
            _result = Services.GetService(serviceType)
        End If

        Return _result
    End Function
#End Region

#Region "Method: LoadContent|UnloadContent|RefreshContent"
    ''' <summary>
    ''' ProvideService must run before LoadChildContent, so each child panel already has its
    ''' container when its own LoadContent passes services further down.
    ''' </summary>
    Public Overridable Sub LoadContent()
        RegisterReceiver()
        ProvideService()
        LoadChildContent()
    End Sub
    ''' <summary>
    ''' Child panels are unloaded before this panel unregisters its receivers, the reverse of
    ''' LoadContent.
    ''' </summary>
    Public Overridable Sub UnloadContent()
        UnloadChildContent()
        UnregisterReceiver()

    End Sub

    Public Overridable Sub RefreshContent()
    End Sub
#End Region

    Private Sub ContentPanel_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

    Private Sub ContentPanel_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed

    End Sub

#Region "misc"
    Protected Sub ShowSimpleErrorMessage(ByVal msg As String)
        CvUiUtil.ShowMessageEx(Me.GetServiceInType(Of IRootForm)(), msg, "ElvaRia Online", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
    End Sub

#End Region

#Region "ChildComponent"
    Protected Overridable Sub RegisterReceiver()
    End Sub
    Protected Overridable Sub UnregisterReceiver()
    End Sub

    Protected Overridable Sub ProvideService()
        ' Only direct members of Controls are visited, so a panel inside an ordinary container
        ' control receives nothing. Each child gets a new ServiceContainer whose parent is this
        ' panel's provider: services added to it stay local, and other lookups fall through to the
        ' parent.
        For Each iUiElement As Control In Me.Controls
            If TypeOf iUiElement Is IWithServices Then
                CType(iUiElement, IWithServices).Services = New System.ComponentModel.Design.ServiceContainer(Me.Services)
            End If
        Next
    End Sub

    Protected Overridable Sub LoadChildContent()
        'Critical -> DO NOT REMOVE
        For Each iUiElement As Control In Me.Controls
            ' Each child ContentPanel repeats the whole register, provide and load sequence for
            ' its own subtree.
            If TypeOf iUiElement Is ContentPanel Then
                CType(iUiElement, ContentPanel).LoadContent()
            End If
        Next
    End Sub

    Protected Overridable Sub UnloadChildContent()
        For Each iUiElement As Control In Me.Controls
            If TypeOf iUiElement Is ContentPanel Then
                CType(iUiElement, ContentPanel).UnloadContent()
            End If
        Next
    End Sub
#End Region

    ''' <summary>
    ''' The result has three states: Nothing when no controller of type T is available, otherwise
    ''' the controller's Running value.
    ''' </summary>
    Protected Function IsControllerRunning(Of T As Controller.CvManagerThreadController)() As Boolean?
        Dim _IsRunning As Boolean? = Nothing
        Dim _theController As T = GetServiceInType(Of T)()
        If _theController IsNot Nothing Then
            _IsRunning = _theController.Running
        End If

        Return _IsRunning
    End Function

    Protected Function StartController(Of T As Controller.CvManagerThreadController)(ByVal parameter As Object, ByVal callingCompoent As Object) As Boolean
        Dim _bStart As Boolean = False
        Dim _theController As T = GetServiceInType(Of T)()
        If _theController IsNot Nothing Then
            ' CallingComponent is set before Start so that it is already in place when the
            ' controller starts.
            _theController.CallingComponent = callingCompoent
            _theController.Start(parameter)

            ' True only means a controller was found and Start returned without throwing.
            _bStart = True
        End If

        Return _bStart
    End Function
End Class

Friend Class DrawingControl

    <DllImport("user32.dll")> _
    Public Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Boolean, ByVal lParam As Integer) As Integer
    End Function

    Private Const WM_SETREDRAW As Integer = 11

    Public Shared Sub SuspendDrawing(ByVal parent As Control)
        ' WM_SETREDRAW with False stops the window from repainting, so each call needs a matching
        ' ResumeDrawing.
        SendMessage(parent.Handle, WM_SETREDRAW, False, 0)
    End Sub

    Public Shared Sub ResumeDrawing(ByVal parent As Control)
        SendMessage(parent.Handle, WM_SETREDRAW, True, 0)
        ' Refresh forces a full repaint, since changes made while redraw was off are not painted
        ' on their own.
        parent.Refresh()
    End Sub

    Public Shared Sub DrawLineGradient(ByVal drawer As Graphics, ByVal drawingArea As Rectangle, ByVal startColor As Color, ByVal endColor As Color)
        Using brushGradient As System.Drawing.Drawing2D.LinearGradientBrush = New Drawing2D.LinearGradientBrush(drawingArea, startColor, endColor, Drawing2D.LinearGradientMode.Vertical)
            drawer.FillRectangle(brushGradient, drawingArea)
        End Using
    End Sub

    Public Shared Sub DrawRoundGradient(ByVal drawer As Graphics, ByVal drawingArea As Rectangle, ByVal centerColor As Color, ByVal rimColor As Color)
        'calculate the bounding box
        Dim x As Double = drawingArea.Width * 1.0
        Dim y As Double = drawingArea.Height * 1.0
        ' The diagonal becomes the circle's diameter, so the circle covers the whole rectangle.
        ' For example, a 300x400 area gives bounds 500, xPos2 = X - 100 and yPos2 = Y - 50: the
        ' circle is centred on the rectangle and passes through its corners.
        Dim bounds As Double = Math.Sqrt(Math.Pow(x, 2) + Math.Pow(y, 2))

        'cast for use within drawing
        Dim bounds2 As Integer = CInt(bounds)
        Dim xPos2 As Integer = CInt(((x - bounds) / 2.0) + drawingArea.X)
        Dim yPos2 As Integer = CInt(((y - bounds) / 2.0) + drawingArea.Y)

        'draw the round gradient
        Using gPath As New System.Drawing.Drawing2D.GraphicsPath
            gPath.AddEllipse(xPos2, yPos2, bounds2, bounds2)
            Using pathBrush As New System.Drawing.Drawing2D.PathGradientBrush(gPath)
                'Set the color along the center 
                pathBrush.CenterColor = centerColor
                'Set the color of the surrounding points 
                Dim colors() As System.Drawing.Color = {rimColor}
                ' A single surround colour applies to every boundary point of the ellipse.
                pathBrush.SurroundColors = colors
                'Draw the ellipse 
                drawer.FillEllipse(pathBrush, xPos2, yPos2, bounds2, bounds2)
            End Using
        End Using
    End Sub


End Class
