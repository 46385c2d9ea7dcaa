' Hosts a slider control whose drawing and input are delegated to a gadget and a controller.
' SliderBar builds its gadget and then its controller through overridable factory methods, keeps
' the gadget sized to the control, and paints through it. It routes each mouse and focus event to
' the controller and invalidates whatever region the handlers report. SeperatedSliderBar supplies
' a guage wrapped in partition columns wrapped in a thumb, and registers all three with its
' controller. It exposes their settings as designer properties and relays the thumb's value change
' and the guage's selection change as its own events.
Imports System.Drawing.Design
Imports System.ComponentModel.Design

Namespace Controls

    <System.ComponentModel.DesignTimeVisible(True)> _
    Public Class SeperatedSliderBar

        Public Sub New()
            MyBase.New()

            'This call is required by the Windows Form Designer.
            InitializeComponent()
        End Sub

#Region " Gadgets  "
        Private _guage As SeperatedGuage
        Private _columns As PartitionColumns
        Private _thumb As Thumb

        ''' <summary>
        ''' Builds the chain guage, then columns over the guage, then thumb over the columns, and
        ''' returns the thumb as the root gadget. CreateController and every property below read the
        ''' fields set here, so this must run before any of them.
        ''' </summary>
        Protected Overrides Function CreateGadget() As ISliderBarGadget
            _guage = New SeperatedGuage(Nothing)
            ' Matches the DefaultValue on GuageRoundRadius, so the designer treats 15 as
            ' unchanged.
            _guage.RoundRadius = 15

            AddHandler _guage.SelectedItems.Changed, AddressOf GuageSelectedItemChanged

            _columns = New PartitionColumns(_guage)
            _thumb = New Thumb(_columns)

            _thumb.Size = New System.Drawing.Size(20, 20)
            ' Gives hover its own color, so hover brushes no longer fall back to focused or
            ' normal.
            _thumb.Palette.Hover.Color = Color.Green
            AddHandler _thumb.ValueChanged, AddressOf ThumbValueChanged
            Return _thumb
        End Function

        Protected Overrides Function CreateController() As SliderBarController
            ' Relies on CreateGadget having run first, since it passes the three gadget fields;
            ' SliderBar's InitializeGadget calls the two in that order.
            Return New SliderBarController(New ISliderBarEventHandler() {_thumb, _columns, _guage})
        End Function

        <System.ComponentModel.DefaultValue(15), _
        System.ComponentModel.Category("Guage")> _
        Public Property GuageRoundRadius() As Integer
            Get
                Return _guage.RoundRadius
            End Get
            Set(ByVal Value As Integer)
                _guage.RoundRadius = Value
            End Set
        End Property

        ''' <summary>
        ''' Content serialization plus the collection editor let the designer edit the guage's state
        ''' list in place; the property itself cannot be replaced.
        ''' </summary>
        <System.ComponentModel.Category("Guage"), _
        System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content), _
        System.ComponentModel.Editor(GetType(SeperatedGuageStateCollectionEditor), GetType(System.Drawing.Design.UITypeEditor))> _
        Public ReadOnly Property GuageStates() As SeperatedGuageStateCollection
            Get
                Return _guage.States
            End Get
        End Property

        <System.ComponentModel.Category("Guage"), _
        System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
        Public ReadOnly Property GuageItems() As SeperatedGuageItemCollection
            Get
                Return _guage.Items
            End Get
        End Property

        ''' <summary>
        ''' Changes to this selection are reported through SelectedItemChanged, which is wired up in
        ''' CreateGadget.
        ''' </summary>
        <System.ComponentModel.Browsable(False)> _
        Public ReadOnly Property SelectedGuageItems() As SeperatedGuageSelectedItemCollection
            Get
                Return _guage.SelectedItems
            End Get
        End Property

        <System.ComponentModel.Category("Guage")> _
        Public Property GuageMargin() As Padding
            Get
                Return _guage.Margin
            End Get
            Set(ByVal Value As Padding)
                _guage.Margin = Value
            End Set
        End Property

        <System.ComponentModel.Category("Thumb"), _
        System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
        Public ReadOnly Property ThumbPalette() As ThumbPalette
            Get
                Return _thumb.Palette
            End Get
        End Property

        ''' <summary>
        ''' Passes straight through to the thumb, so any ValueChanged comes from the thumb's own
        ''' event.
        ''' </summary>
        <System.ComponentModel.Category("Behavior"), _
        System.ComponentModel.DefaultValue(0.0F)> _
        Public Property Value() As Single
            Get
                Return _thumb.Value
            End Get
            Set(ByVal Value As Single)
                _thumb.Value = Value
            End Set
        End Property


        <System.ComponentModel.Category("Action")> _
        Public Event ValueChanged As EventHandler

        Protected Overridable Sub OnValueChanged(ByVal e As EventArgs)
            RaiseEvent ValueChanged(Me, e)
        End Sub

        ''' <summary>
        ''' Re-raises with this control as sender, so subscribers never see the inner thumb.
        ''' </summary>
        Private Sub ThumbValueChanged(ByVal sender As Object, ByVal e As EventArgs)
            OnValueChanged(e)
        End Sub


        <System.ComponentModel.Category("Behavior")> _
        Public Event SelectedItemChanged As EventHandler

        Protected Overridable Sub OnSelectedItemChanged(ByVal e As EventArgs)
            RaiseEvent SelectedItemChanged(Me, e)
        End Sub

        Private Sub GuageSelectedItemChanged(ByVal sender As Object, ByVal e As EventArgs)
            OnSelectedItemChanged(e)
        End Sub

#End Region
    End Class

    ''' <summary>
    ''' Carries an item position as an Integer; only code in this assembly or in derived classes can
    ''' create one.
    ''' </summary>
    Public Class SeperatedGuageItemEventArgs
        Inherits EventArgs

        Private _item As Integer

        Protected Friend Sub New(ByVal item As Integer)
            _item = item
        End Sub

        Public ReadOnly Property Item() As Integer
            Get
                Return _item
            End Get
        End Property

    End Class

    <System.ComponentModel.DesignTimeVisible(False)> _
    Public Class SliderBar

        Public Sub New()
            MyBase.New()

            'This call is required by the Windows Form Designer.
            InitializeComponent()

            'Add any initialization after the InitializeComponent() call

            InitializeGadget()
            ' InitializeGadget runs after InitializeComponent, and ResizeRedraw repaints the whole
            ' control on resize because the gadget's bounds follow the control's size.
            Me.ResizeRedraw = True

            ' All painting happens in OnPaint with double buffering, so the gadget draws without a
            ' separate background erase and without flicker.
            Me.SetStyle(System.Windows.Forms.ControlStyles.UserPaint Or System.Windows.Forms.ControlStyles.AllPaintingInWmPaint Or System.Windows.Forms.ControlStyles.DoubleBuffer, True)
        End Sub

        Private _gadget As ISliderBarGadget

        ''' <summary>
        ''' Builds fresh paint args for each pass and lets the gadget draw. It then overlays the
        ''' selection frame read back from the same args, so the frame lands on top of everything
        ''' the gadget painted.
        ''' </summary>
        Protected Overrides Sub OnPaint(ByVal pe As System.Windows.Forms.PaintEventArgs)
            MyBase.OnPaint(pe)

            Dim e As SliderBarPaintEventArgs = New SliderBarPaintEventArgs(pe.Graphics, pe.ClipRectangle)
            _gadget.Paint(e)
            DrawSelectionFrame(e)
        End Sub

        Private Sub DrawSelectionFrame(ByVal e As SliderBarPaintEventArgs)
            ' Nothing to draw when the frame stayed empty through the gadget's paint.
            If Object.Equals(e.SelectionFrame, Rectangle.Empty) Then
                Return
            End If


            Dim rect As Rectangle = e.SelectionFrame

            ' Alpha &H7F is 127 of 255, so the frame area is darkened by about half while the
            ' content below stays visible.
            Dim handle As SolidBrush = New SolidBrush(Color.FromArgb(&H7F, 0, 0, 0))
            e.Graphics.FillRectangle(handle, e.SelectionFrame)
            handle.Dispose()

            Dim pen = New Pen(Color.Black)
            e.Graphics.DrawRectangle(pen, e.SelectionFrame)
            pen.Dispose()
        End Sub


        ''' <summary>
        ''' The gadget must exist and be bound to this control and its size before CreateController,
        ''' which in a subclass may pass the gadgets it built.
        ''' </summary>
        Protected Overridable Sub InitializeGadget()
            _gadget = CreateGadget()
            _gadget.Control = Me
            _gadget.Bounds = New Rectangle(0, 0, Me.Bounds.Width, Me.Bounds.Height)
            _controller = CreateController()
        End Sub


        Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
            MyBase.OnResize(e)
            ' Resizes can arrive before InitializeGadget has run, because InitializeComponent is
            ' called first in the constructor.
            If Not _gadget Is Nothing Then
                _gadget.Bounds = New Rectangle(0, 0, Me.Bounds.Width, Me.Bounds.Height)
            End If
        End Sub

        ''' <summary>
        ''' A plain gadget is the default when a subclass does not override this factory.
        ''' </summary>
        Protected Overridable Function CreateGadget() As ISliderBarGadget
            Return New SliderBarGadget(Nothing)
        End Function

        Private _controller As SliderBarController

        ''' <summary>
        ''' With an empty handler list no event reaches a handler, so RaiseEvents only invalidates
        ''' the region the args report.
        ''' </summary>
        Protected Overridable Function CreateController() As SliderBarController
            Return New SliderBarController(New ISliderBarEventHandler() {})
        End Function

        Protected Overrides Sub OnMouseEnter(ByVal e As System.EventArgs)
            MyBase.OnMouseEnter(e)
            RaiseEvents(SliderBarEventNames.MouseEnter, e)
        End Sub

        Protected Overrides Sub OnMouseLeave(ByVal e As System.EventArgs)
            MyBase.OnMouseLeave(e)
            RaiseEvents(SliderBarEventNames.MouseLeave, e)
        End Sub

        Protected Overrides Sub OnGotFocus(ByVal e As System.EventArgs)
            MyBase.OnGotFocus(e)
            RaiseEvents(SliderBarEventNames.GotFocus, e)
        End Sub

        Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
            MyBase.OnMouseDown(e)
            RaiseEvents(SliderBarEventNames.MouseDown, e)
        End Sub

        Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
            MyBase.OnMouseUp(e)
            RaiseEvents(SliderBarEventNames.MouseUp, e)
        End Sub

        Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
            MyBase.OnMouseMove(e)
            RaiseEvents(SliderBarEventNames.MouseMove, e)
        End Sub

        Protected Overrides Sub OnMouseWheel(ByVal e As System.Windows.Forms.MouseEventArgs)
            MyBase.OnMouseWheel(e)
            RaiseEvents(SliderBarEventNames.MouseWheel, e)
        End Sub

        Protected Overrides Sub OnLostFocus(ByVal e As System.EventArgs)
            MyBase.OnLostFocus(e)
            RaiseEvents(SliderBarEventNames.LostFoucs, e)
        End Sub

        Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
            MyBase.OnClick(e)
            RaiseEvents(SliderBarEventNames.Click, e)
        End Sub

        ''' <summary>
        ''' Every input override funnels here after calling its base method, so the ordinary Control
        ''' events still fire. Layout is suspended while the controller dispatches, and only the
        ''' region the handlers put in args.UpdatingRegion is invalidated.
        ''' </summary>
        Private Sub RaiseEvents(ByVal name As SliderBarEventNames, ByVal e As System.EventArgs)
            Me.SuspendLayout()

            Dim args As SliderBarEventsArgs = New SliderBarEventsArgs(name, e)
            _controller.HandleEvent(args)

            Me.Invalidate(args.UpdatingRegion)

            Me.ResumeLayout()
        End Sub


        Friend ReadOnly Property MeasureStartPosition() As Integer
            Get
                ' Without a measurer the scale spans the whole client width, starting at 0 here
                ' and ending at ClientRectangle.Width below.
                Dim measurer As ISliderBarMeasurer = _gadget.GetMeasurer()
                If measurer Is Nothing Then
                    Return 0
                End If

                Return measurer.StartPosition
            End Get
        End Property

        Friend ReadOnly Property MeasureEndPosition() As Integer
            Get
                Dim measurer As ISliderBarMeasurer = _gadget.GetMeasurer()
                If measurer Is Nothing Then
                    Return Me.ClientRectangle.Width
                Else
                    Return measurer.EndPosition
                End If
            End Get
        End Property

        Public Overridable Sub GetGadgetFromPoint(ByVal x As Integer, ByVal y As Integer, ByRef name As String, ByRef index As Integer)
            _gadget.GetGadgetFromPoint(x, y, name, index)
        End Sub

        Public Overridable Sub GetGadgetFromCursor(ByRef name As String, ByRef index As Integer)
            ' MousePosition is in screen coordinates, so it is converted to client coordinates
            ' before the hit test.
            Dim pos As Point = Me.PointToClient(System.Windows.Forms.Control.MousePosition)
            GetGadgetFromPoint(pos.X, pos.Y, name, index)
        End Sub

    End Class

End Namespace
