' Draws a slider thumb and drives it from the mouse, acting as a decorator layered over another
' slider bar gadget. Value stores the thumb position as a fraction from 0 to 1. ThumbBounds turns
' that fraction into a pixel rectangle using the control's measure start and end positions. Four
' bitmaps for the normal, focused, hover and drag looks are rebuilt whenever the palette or the
' size changes, and Paint picks one of them by state. HandleEvent sends mouse and focus events to
' handlers, which update state, add the old and new thumb rectangles to the event's updating
' region and mark the event handled.
Imports System
Imports System.Drawing


Namespace Controls
    Public Class Thumb
        Inherits SliderBarGadget
        Implements ISliderBarMeasurer, ISliderBarEventHandler


#Region " Fields "

        ''' <summary>
        ''' Slots 0 to 3 hold the normal, focused, hover and drag images; this order must match the
        ''' brush order in RefreshImages and the choice made in Paint.
        ''' </summary>
        Private _images() As Image = New Image(3) {}

        ''' <summary>
        ''' SetValue rejects any value outside 0.0 to 1.0, so this field stays in that range.
        ''' </summary>
        Private _value As Single = 0.0F
        Public Event ValueChanged As EventHandler

        Private _size As Size
        Private _palette As ThumbPalette

        Private _isHovering As Boolean = False
        Private _dragging As Boolean = False
        ''' <summary>
        ''' Gap in pixels between the press point and the thumb centre; HandleMouseMove subtracts it
        ''' so the thumb keeps the same grip instead of jumping to centre on the cursor.
        ''' </summary>
        Private _thumbOffset As Integer

#End Region


#Region " Constructor "

        Public Sub New(ByVal decoratee As ISliderBarGadget)
            MyBase.New(decoratee)

            ' The palette and size must exist before RefreshImages runs, and the Changed handler
            ' makes later palette edits rebuild the bitmaps.
            _palette = New ThumbPalette
            _palette.Normal.Color = Color.HotPink
            Me._size = New Size(10, 10)

            AddHandler _palette.Changed, AddressOf PaletteChanged
            Call RefreshImages()
        End Sub

#End Region


#Region " Private Methods "

        Private Sub PaletteChanged(ByVal sender As Object, ByVal e As EventArgs)
            Call RefreshImages()
            Call InvalidateControl(ThumbBounds)
        End Sub

        Private Sub RefreshImages()
            ' If the width or height is zero or less, the rebuild is skipped and the old bitmaps
            ' stay in place.
            If Me.Size.Width > 0 And Me.Size.Height > 0 Then
                Dim imageBounds As New Rectangle(0, 0, Me.Size.Width, Me.Size.Height)
                Dim imageBrushes() As Brush = New Brush() {Palette.CreateNormalBrush(imageBounds),
                                                           Palette.CreateFocusedBrush(imageBounds),
                                                           Palette.CreateHoverBrush(imageBounds),
                                                           Palette.CreateDragBrush(imageBounds)}

                For i As Integer = 0 To _images.Length - 1
                    ' The previous bitmap is disposed before it is replaced, so its GDI resources
                    ' are released.
                    If _images(i) IsNot Nothing Then _images(i).Dispose()
                    _images(i) = New Bitmap(Me.Size.Width, Me.Size.Height)

                    ' Each brush fills its whole bitmap and is disposed right after use; the
                    ' Graphics object is disposed inside the With block.
                    With Graphics.FromImage(_images(i))
                        .FillRectangle(imageBrushes(i), imageBounds)
                        .Dispose()
                    End With

                    imageBrushes(i).Dispose()
                Next
            End If
        End Sub

#End Region


#Region " Public Properites "

        Public Property Value() As Single
            Get
                Return _value
            End Get
            Set(ByVal value As Single)
                Call SetValue(value, True)
            End Set
        End Property

        ''' <summary>
        ''' The Value setter passes redraw True, so the union of the old and new thumb rectangles is
        ''' invalidated here; mouse handlers pass False and add those rectangles to e.UpdatingRegion
        ''' themselves. When the value is unchanged nothing happens, and otherwise ValueChanged
        ''' fires in both modes.
        ''' </summary>
        Private Sub SetValue(ByVal value As Single, ByVal redraw As Boolean)
            If _value <> value Then
                If value < 0.0F Or value > 1.0F Then
                    Throw New ArgumentOutOfRangeException("value", CObj(value), "Position must be between 0.0 to 1.0")
                End If

                ' A new Region is infinite, so MakeEmpty is needed before the union; otherwise the
                ' whole control would be invalidated.
                Dim updateRegion As New Region

                If redraw Then
                    updateRegion.MakeEmpty()
                    ' The old rectangle must be captured before _value changes, because
                    ' ThumbBounds is computed from _value.
                    updateRegion.Union(ThumbBounds)
                End If

                _value = value

                If redraw Then
                    updateRegion.Union(ThumbBounds)
                    Call InvalidateControl(updateRegion)
                End If
                updateRegion.Dispose()

                RaiseEvent ValueChanged(Me, EventArgs.Empty)
            End If
        End Sub

        Public Overrides Sub Paint(ByVal e As SliderBarPaintEventArgs)
            Call MyBase.Paint(e)

            ' Only the part of the clip rectangle that overlaps the thumb is filled.
            Dim paintRegion As New Region(e.ClipRectangle)
            Dim thumbRect As Rectangle = Me.ThumbBounds

            paintRegion.Intersect(thumbRect)

            If Not paintRegion.IsEmpty(e.Graphics) Then
                Dim thumbImage As Image

                ' Dragging takes priority over hover, hover over focus, and focus over the normal
                ' look.
                If _dragging Then
                    thumbImage = _images(3)
                ElseIf _isHovering Then
                    thumbImage = _images(2)
                ElseIf Control.Focused Then
                    thumbImage = _images(1)
                Else
                    thumbImage = _images(0)
                End If

                Dim thumbBrush As New TextureBrush(thumbImage)
                ' A texture brush tiles from the origin, so it is shifted to the thumb's top-left
                ' corner to line the bitmap up with the thumb.
                thumbBrush.TranslateTransform(thumbRect.X, thumbRect.Y)
                e.Graphics.FillRegion(thumbBrush, paintRegion)
                thumbBrush.Dispose()
            End If
            paintRegion.Dispose()
        End Sub

        Public Property Size() As Size
            Get
                Return _size
            End Get
            Set(ByVal value As Size)
                ' A new size changes the half-width inset used by StartPosition and EndPosition,
                ' so the whole gadget area is invalidated, not only the thumb.
                _size = value
                RefreshImages()
                InvalidateControl(Bounds)
            End Set
        End Property

        Public Overrides Property Bounds() As Rectangle
            Get
                Return MyBase.Bounds
            End Get
            Set(ByVal value As Rectangle)
                MyBase.Bounds = value

                ' If the new bounds are less than the thumb size, then we'll need to resize it
                ' so it can fit
                If value.Width < Size.Width Or value.Height < Size.Height Then
                    Dim newSize As New Size

                    If value.Width < Size.Width Then
                        newSize.Width = value.Width
                    Else
                        newSize.Width = Size.Width
                    End If

                    If value.Height < Size.Height Then
                        newSize.Height = value.Height
                    Else
                        newSize.Height = Size.Height
                    End If

                    Size = newSize
                End If
            End Set
        End Property

        Public Overrides Sub GetGadgetFromPoint(ByVal x As Integer, ByVal y As Integer, ByRef name As String, ByRef index As Integer)
            ' A point inside the thumb reports the name "Thumb" with index 0; any other point is
            ' left to the decorated gadget.
            If ThumbBounds.Contains(x, y) Then
                name = "Thumb"
                index = 0
            Else
                MyBase.GetGadgetFromPoint(x, y, name, index)
            End If
        End Sub

        Friend ReadOnly Property ThumbBounds() As Rectangle
            Get
                If Not (Control Is Nothing) Then
                    ' Example: with a measure start of 20, an end of 120, a value of 0.5 and a
                    ' width of 10, x becomes 50, then 70, then 65, so the thumb covers 65 to 75
                    ' and is centred on 70; y centres the thumb vertically within Bounds.
                    Dim x As Integer = Value * (Control.MeasureEndPosition - Control.MeasureStartPosition)

                    x += Control.MeasureStartPosition
                    x -= Math.Ceiling(Size.Width / 2)

                    Dim y As Integer = ((Bounds.Height - Size.Height) / 2) + Bounds.Top

                    Return New Rectangle(x, y, Size.Width, Size.Height)
                Else
                    ' With no control attached, the thumb has no location.
                    Return Rectangle.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property StartPosition() As Integer Implements ISliderBarMeasurer.StartPosition
            Get
                ' The edge is inset by half the thumb width, rounded up; for example, a left edge
                ' of 0 with a width of 9 gives 5.
                Return (Bounds.Left + Math.Ceiling(Size.Width / 2))
            End Get
        End Property

        Public ReadOnly Property EndPosition() As Integer Implements ISliderBarMeasurer.EndPosition
            Get
                Return (Bounds.Right - Math.Ceiling(Size.Width / 2))
            End Get
        End Property

        Public ReadOnly Property Palette() As ThumbPalette
            Get
                Return _palette
            End Get
        End Property

#End Region


#Region " Event Handlers "

        Private Sub HandleMouseEnter(ByVal e As SliderBarEventsArgs)
            _isHovering = True
            e.UpdatingRegion.Union(ThumbBounds)
        End Sub

        Private Sub HandleMouseLeave(ByVal e As SliderBarEventsArgs)
            _isHovering = False
            e.UpdatingRegion.Union(ThumbBounds)
        End Sub

        Private Sub HandleFocus(ByVal e As SliderBarEventsArgs)
            e.UpdatingRegion.Union(ThumbBounds)
        End Sub

        Private Sub HandleMouseDown(ByVal e As SliderBarEventsArgs)
            Dim mArgs As MouseEventArgs = CType(e.EventArgs, MouseEventArgs)

            ' Only a left-button press inside the thumb starts a drag; presses elsewhere stay
            ' unhandled. Capturing the mouse keeps move events coming when the cursor leaves the
            ' control.
            If (mArgs.Button And MouseButtons.Left) > 0 Then
                Dim thumbRect As Rectangle = ThumbBounds

                If ThumbBounds.Contains(mArgs.X, mArgs.Y) Then
                    _dragging = True
                    Control.Capture = True
                    e.UpdatingRegion.Union(thumbRect)
                    ' Example: a thumb with a left edge of 65 and a width of 10 has its centre at
                    ' 70, so a press at X 72 gives an offset of 2.
                    _thumbOffset = mArgs.X - (thumbRect.Left + Math.Ceiling(thumbRect.Width / 2))
                    e.Handled = True
                End If
            End If
        End Sub

        Private Sub HandleMouseUp(ByVal e As SliderBarEventsArgs)
            Dim mArgs As MouseEventArgs = CType(e.EventArgs, MouseEventArgs)

            ' Only a drag this thumb started is ended here, and mouse capture is released.
            If _dragging And (mArgs.Button And MouseButtons.Left) > 0 Then
                _dragging = False
                Control.Capture = False
                e.UpdatingRegion.Union(ThumbBounds)
                e.Handled = True
            End If
        End Sub

        Private Sub HandleMouseMove(ByVal e As SliderBarEventsArgs)
            If _dragging Then
                Dim newValue As Single
                Dim position As Integer = CType(e.EventArgs, MouseEventArgs).X - _thumbOffset
                Dim measureStart As Integer = Control.MeasureStartPosition
                Dim measureEnd As Integer = Control.MeasureEndPosition

                ' The cursor position minus the grip offset is clamped to the measure range and
                ' mapped to a fraction; for example, start 20, end 120 and position 70 give 0.5.
                If position < measureStart Then
                    newValue = 0
                ElseIf position > measureEnd Then
                    newValue = 1.0F
                Else
                    newValue = (position - measureStart) / (measureEnd - measureStart)
                End If

                If Not (Me.Value = newValue) Then
                    ' SetValue is called with redraw False, so both the old and new rectangles are
                    ' added here, one before and one after the change.
                    e.UpdatingRegion.Union(ThumbBounds)
                    SetValue(newValue, False)
                    e.UpdatingRegion.Union(ThumbBounds)
                End If

                e.Handled = True
            End If
        End Sub

        Private Sub HandleMouseWheel(ByVal e As SliderBarEventsArgs)
            Dim mArgs As MouseEventArgs = CType(e.EventArgs, MouseEventArgs)
            ' One wheel notch (a delta of 120) moves the thumb 3 pixels of track; on a 100-pixel
            ' track that is 0.03. A positive delta increases the value.
            Dim movement As Single = CSng(mArgs.Delta * 3 / 120 / (Control.MeasureEndPosition - Control.MeasureStartPosition))
            Dim newValue As Single = _value + movement

            If newValue < 0 Then
                newValue = 0.0F
            ElseIf newValue > 1.0F Then
                newValue = 1.0F
            End If

            If Not (Me.Value = newValue) Then
                e.UpdatingRegion.Union(ThumbBounds)
                SetValue(newValue, False)
                e.UpdatingRegion.Union(ThumbBounds)
            End If

            ' The wheel event is marked handled even when the value is already at 0 or 1.
            e.Handled = True
        End Sub

        Public Sub HandleEvent(ByVal e As SliderBarEventsArgs) _
            Implements ISliderBarEventHandler.HandleEvent

            ' Event names not listed here are ignored and left unhandled. Gaining and losing focus
            ' only repaint the thumb, because Paint reads Control.Focused directly.
            Select Case e.EventName
                Case SliderBarEventNames.MouseEnter
                    Call HandleMouseEnter(e)

                Case SliderBarEventNames.MouseLeave
                    Call HandleMouseLeave(e)

                Case SliderBarEventNames.GotFocus, _
                     SliderBarEventNames.LostFoucs
                    Call HandleFocus(e)

                Case SliderBarEventNames.MouseDown
                    Call HandleMouseDown(e)

                Case SliderBarEventNames.MouseUp
                    Call HandleMouseUp(e)

                Case SliderBarEventNames.MouseMove
                    Call HandleMouseMove(e)

                Case SliderBarEventNames.MouseWheel
                    Call HandleMouseWheel(e)

            End Select

        End Sub

#End Region

    End Class
End Namespace
