' Draws thin vertical columns centred on the left edge of gauge items and lets the user select
' those items by clicking columns or dragging a rubber band over them. PartitionColumns is a
' decorator gadget that finds the SeperatedGuage further down the chain through Guage. It paints
' the layers below first, then one column for each item after the first, copied from four
' pre-rendered bitmaps chosen by state. Mouse events arrive through HandleEvent: a left press
' starts a selection, moves grow the frame, and the release does a single or multiple selection on
' Guage.SelectedItems. Every change adds its area to the event's UpdatingRegion.
' PartitionColumnsPalette extends the standard palette with a brush for selected columns.
Imports System.Drawing.Drawing2D

Namespace Controls

    Public Class PartitionColumnsPalette
        Inherits StandardPalette

        ''' <summary>
        ''' Created in InitializeBuilders rather than in the constructor, and registered in the
        ''' inherited colour schema so CreateBrush can resolve it.
        ''' </summary>
        Private _selected As BrushBuilder

        Public Sub New()
        End Sub

        Protected Overrides Sub InitializeBuilders()
            ' Base builders are set up before the selected builder is appended to the same schema.
            MyBase.InitializeBuilders()

            _selected = New BrushBuilder("selected")
            _colorSchema.Add(_selected)
        End Sub

        Public Overridable Function CreateSelectedBrush(ByVal rect As Rectangle) As Brush
            Return _colorSchema.CreateBrush(_selected, rect)
        End Function

        <System.ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Content)> _
        Public Overridable ReadOnly Property Selected() As BrushBuilder
            Get
                Return _selected
            End Get
        End Property
    End Class

    Public Class PartitionColumns
        Inherits SliderBarGadget
        Implements ISliderBarEventHandler

        ''' <summary>
        ''' Cached on the first successful lookup by Guage.
        ''' </summary>
        Private _guage As SeperatedGuage
        ''' <summary>
        ''' Column width in pixels, which is also the width of each cached bitmap.
        ''' </summary>
        Private _width As Integer = 2
        ''' <summary>
        ''' Four slots, indexed 0 normal, 1 focused, 2 hover and 3 selected, matching the brush
        ''' order in RefreshImages and the choice in Paint.
        ''' </summary>
        Private _images(3) As Image
        Private _palette As PartitionColumnsPalette = New PartitionColumnsPalette()
        Private _isHovering As Boolean = False

        ''' <summary>
        ''' True from a left-button press until its release; while it is set, mouse moves resize
        ''' _selectionFrame instead of updating the cursor.
        ''' </summary>
        Private _selecting As Boolean
        Private _selectingStartPoint As Point
        ''' <summary>
        ''' Current rubber-band rectangle in control coordinates, or Empty when there is none.
        ''' </summary>
        Private _selectionFrame As Rectangle

        Public Sub New(ByVal decoratee As ISliderBarGadget)
            MyBase.New(decoratee)

            ' These defaults are set before the Changed handler is attached, so they cannot reach
            ' PaletteChanged; RefreshImages then renders the bitmaps once.
            _palette.Normal.Color = Color.Gray
            _palette.Selected.Color = Color.Black

            AddHandler _palette.Changed, AddressOf PaletteChanged
            RefreshImages()
        End Sub

        ''' <summary>
        ''' Any palette change re-renders all four bitmaps and repaints the gadget, since every
        ''' column image depends on the palette.
        ''' </summary>
        Private Sub PaletteChanged(ByVal sender As Object, ByVal e As EventArgs)
            RefreshImages()
            InvalidateControl(Bounds)
        End Sub

        Public ReadOnly Property Guage() As SeperatedGuage
            Get
                If _guage Is Nothing Then
                    Dim gadget As ISliderBarGadget = Me.Decoratee
                    ' Stops at the first SeperatedGuage below this gadget or at the end of the
                    ' chain; Or evaluates both tests, which cannot fail because TypeOf on Nothing
                    ' is simply False.
                    Do Until (TypeOf gadget Is SeperatedGuage) Or gadget Is Nothing
                        gadget = gadget.Decoratee
                    Loop
                    ' When no gauge is found, Nothing is stored, so the next call walks the chain
                    ' again.
                    _guage = gadget
                End If
                Return _guage
            End Get
        End Property

        Public Overrides Property Bounds() As Rectangle
            Get
                Return MyBase.Bounds
            End Get
            Set(ByVal value As Rectangle)
                MyBase.Bounds = value
                ' MyBase passes the new bounds down the chain first, so the gauge's new height is
                ' in place when the bitmaps are rebuilt.
                RefreshImages()
            End Set
        End Property

        Public Property Width() As Integer
            Get
                Return _width
            End Get
            Set(ByVal value As Integer)
                _width = value
                RefreshImages()
                InvalidateControl(Bounds)
            End Set
        End Property

        Public Overrides Sub GetGadgetFromPoint(ByVal x As Integer, ByVal y As Integer, ByRef name As String, ByRef index As Integer)
            ' Item 0 gets no column; a column hit wins over anything in the layers below.
            For i As Integer = 1 To Guage.Items.Count - 1
                Dim rect As Rectangle = GetColumnRectangle(i)
                If rect.Contains(x, y) Then
                    name = "PartitionColumn"
                    index = i
                    Return
                End If
            Next
            ' Outside every column, the query passes to the decorated gadgets.
            MyBase.GetGadgetFromPoint(x, y, name, index)
        End Sub


        Private Sub RefreshImages()
            If Guage IsNot Nothing Then
                ' Rendering is skipped while the gauge has no client height or the width is zero,
                ' and any old bitmaps are kept.
                If Guage.ClientBounds.Height > 0 And Width > 0 Then
                    Dim rect As New Rectangle(0, 0, Width, Guage.ClientBounds.Height)

                    Dim columnBrushes() As Brush = _
                        New Brush() {Palette.CreateNormalBrush(rect), _
                                     Palette.CreateFocusedBrush(rect), _
                                     Palette.CreateHoverBrush(rect), _
                                     Palette.CreateSelectedBrush(rect)}

                    For i As Integer = 0 To _images.Length - 1
                        If _images(i) IsNot Nothing Then _images(i).Dispose()
                        ' The bitmap takes the gauge's outer height but is filled only up to its
                        ' client height, so the rows below that are left unfilled.
                        _images(i) = New Bitmap(Width, Guage.Bounds.Height)
                        Dim g As Graphics = Graphics.FromImage(_images(i))
                        g.FillRectangle(columnBrushes(i), rect)
                        g.Dispose()
                        ' Each brush serves one bitmap and is disposed straight after use.
                        columnBrushes(i).Dispose()
                    Next
                End If
            End If
        End Sub

        Private Function GetColumnRectangle(ByVal index As Integer) As Rectangle
            Dim itemRect As Rectangle = Guage.GetItemRectangle(index)
            ' Width / 2 is floating-point division, and the Integer assignment rounds half to
            ' even; e.g. with item X 50, Width 2 gives x 49, and Width 3 gives 48.5, which rounds
            ' to 48.
            Dim x As Integer = itemRect.X - Width / 2
            Return New Rectangle(x, itemRect.Top, Width, itemRect.Height)
        End Function

        Public Overrides Sub Paint(ByVal e As SliderBarPaintEventArgs)
            MyBase.Paint(e)

            For i As Integer = 1 To Guage.Items.Count - 1
                ' Intersecting the clip area with the column skips columns outside the invalidated
                ' area and keeps drawing inside it.
                Dim clipRegion As New Region(e.ClipRectangle)


                Dim item As SeperatedGuageItem = Guage.Items(i)
                Dim rect As Rectangle = GetColumnRectangle(i)

                clipRegion.Intersect(rect)

                If Not clipRegion.IsEmpty(e.Graphics) Then

                    Dim columnImage As Image
                    ' Priority is selected, then hover, then focus, then normal; hover covers the
                    ' whole gadget, so every unselected column shows the hover image while the
                    ' mouse is over it.
                    If Guage.SelectedItems.Contains(item) Then
                        columnImage = _images(3)
                    ElseIf _isHovering Then
                        columnImage = _images(2)
                    ElseIf Control.Focused Then
                        columnImage = _images(1)
                    Else
                        columnImage = _images(0)
                    End If

                    Dim columnBrush As New TextureBrush(columnImage)
                    ' Moving the texture origin to the column's corner lines the bitmap up with
                    ' the column instead of tiling it from the control's origin.
                    columnBrush.TranslateTransform(rect.X, rect.Y)

                    e.Graphics.FillRegion(columnBrush, clipRegion)
                    columnBrush.Dispose()
                End If
                clipRegion.Dispose()
            Next


            ' The frame is only handed back through the paint arguments; whoever receives
            ' SelectionFrame draws it.
            If _selecting And Not _selectionFrame.Equals(Rectangle.Empty) Then
                e.SelectionFrame = _selectionFrame
            End If
        End Sub

        Public ReadOnly Property Palette() As PartitionColumnsPalette
            Get
                Return _palette
            End Get
        End Property

        Private Sub HandleMouseEnter(ByVal e As SliderBarEventsArgs)
            _isHovering = True
            ' Hover changes the look of every column, so the whole gadget goes into the repaint
            ' region.
            e.UpdatingRegion.Union(Bounds)
        End Sub


        Private Sub HandleMouseLeave(ByVal e As SliderBarEventsArgs)
            _isHovering = False
            e.UpdatingRegion.Union(Bounds)
        End Sub

        Private Sub HandleFocus(ByVal e As SliderBarEventsArgs)
            ' Focus also changes every column's image, so the whole gadget is repainted.
            e.UpdatingRegion.Union(Bounds)
        End Sub

        ''' <summary>
        ''' Event names not listed here fall through with Handled still false, so the controller
        ''' offers them to the next handler.
        ''' </summary>
        Private Sub HandleEvent(ByVal e As SliderBarEventsArgs) Implements ISliderBarEventHandler.HandleEvent
            Select Case e.EventName
                Case SliderBarEventNames.MouseEnter
                    HandleMouseEnter(e)
                Case SliderBarEventNames.MouseLeave
                    HandleMouseLeave(e)
                Case SliderBarEventNames.GotFocus, SliderBarEventNames.LostFoucs
                    HandleFocus(e)
                Case SliderBarEventNames.MouseDown
                    HandleMouseDown(e)
                Case SliderBarEventNames.MouseMove
                    HandleMouseMove(e)
                Case SliderBarEventNames.MouseUp
                    HandleMouseUp(e)
            End Select
        End Sub


        Private Sub HandleMouseDown(ByVal e As SliderBarEventsArgs)
            Dim args As MouseEventArgs = e.EventArgs
            ' Only the left button starts a selection; mouse capture keeps moves and the release
            ' coming to the control even outside its edges.
            If (args.Button And Windows.Forms.MouseButtons.Left) > 0 Then
                _selecting = True
                Control.Capture = True
                _selectingStartPoint = New Point(args.X, args.Y)
                ' Handled stops later handlers from also reacting to this press.
                e.Handled = True
            End If
        End Sub

        ''' <summary>
        ''' Turns the start point and the current point into a rectangle with non-negative size;
        ''' e.g. start (40, 10) and mouse (25, 30) give X 25, Y 10, width 15 and height 20.
        ''' </summary>
        Private Function GetSelectionFrame(ByVal e As MouseEventArgs) As Rectangle
            Dim x, y, frameWidth, frameHeight As Integer

            If e.X >= _selectingStartPoint.X Then
                x = _selectingStartPoint.X
                frameWidth = e.X - x
            Else
                x = e.X
                frameWidth = _selectingStartPoint.X - x
            End If
            If e.Y >= _selectingStartPoint.Y Then
                y = _selectingStartPoint.Y
                frameHeight = e.Y - y
            Else
                y = e.Y
                frameHeight = _selectingStartPoint.Y - y
            End If

            Return New Rectangle(x, y, frameWidth, frameHeight)
        End Function

        Private Sub HandleMouseUp(ByVal e As SliderBarEventsArgs)
            Dim args As MouseEventArgs = e.EventArgs
            If _selecting And ((args.Button And Windows.Forms.MouseButtons.Left) > 0) Then
                _selecting = False
                Control.Capture = False

                ' One extra pixel in each direction covers the right and bottom edges of the drawn
                ' frame, which lie just outside the Rectangle.
                Dim r As Rectangle = _selectionFrame
                r.Width += 1
                r.Height += 1

                e.UpdatingRegion.Union(r)


                ' A press and release with no move between them leaves the frame Empty and counts
                ' as a click; any drag extent counts as a rubber-band selection.
                If _selectionFrame.Width > 0 Or _selectionFrame.Height > 0 Then
                    DoMultiSelection(e)
                Else
                    DoSingleSelection(e)
                End If

                ' Reset so the next press starts without a frame and Paint no longer reports one.
                _selectionFrame = Rectangle.Empty

                e.Handled = True
            End If
        End Sub


        Private Sub DoSingleSelection(ByVal e As SliderBarEventsArgs)

            ' Stays true only when the click misses every column, which then clears the whole
            ' selection.
            Dim deselectAllFlag As Boolean = True

            Dim args As MouseEventArgs = e.EventArgs


            For i As Integer = 1 To Guage.Items.Count - 1
                Dim item As SeperatedGuageItem = Guage.Items(i)
                Dim rect As Rectangle = GetColumnRectangle(i)
                If rect.Contains(args.X, args.Y) Then
                    deselectAllFlag = False
                    ' Ctrl-click toggles just this column's item and leaves the rest of the
                    ' selection as it is.
                    If ((Control.ModifierKeys And Windows.Forms.Keys.Control) > 0) Then
                        If Guage.SelectedItems.Contains(item) Then
                            Guage.SelectedItems.Remove(item)
                        Else
                            Guage.SelectedItems.Add(item)
                        End If
                        e.UpdatingRegion.Union(rect)

                    Else
                        Dim needChangingSelection As Boolean = True
                        ' Clicking the only selected item changes nothing, so no notifications or
                        ' repaints follow.
                        If (Guage.SelectedItems.Count = 1) AndAlso Object.Equals(Guage.SelectedItems(0), item) Then
                            needChangingSelection = False
                        End If

                        If needChangingSelection Then
                            Guage.SelectedItems.SuspendOnChange()

                            ' Old columns are added to the repaint region before Clear, because
                            ' afterwards they can no longer be found.
                            For Each selected As SeperatedGuageItem In Guage.SelectedItems
                                Dim r As Rectangle = GetColumnRectangle(Guage.Items.IndexOf(selected))
                                e.UpdatingRegion.Union(r)
                            Next
                            Guage.SelectedItems.Clear()

                            e.UpdatingRegion.Union(rect)
                            Guage.SelectedItems.Add(item)
                            Guage.SelectedItems.ResumeOnChange()
                        End If
                    End If
                    ' Columns can overlap when items lie close together; only the first hit, with
                    ' the lowest index, is used.
                    Exit For
                End If

            Next

            If deselectAllFlag Then
                ' The rectangles of all deselected columns are collected before Clear empties the
                ' list.
                For Each selected As SeperatedGuageItem In Guage.SelectedItems
                    e.UpdatingRegion.Union(GetColumnRectangle(Guage.Items.IndexOf(selected)))
                Next
                Guage.SelectedItems.Clear()
            End If
        End Sub

        Private Sub DoMultiSelection(ByVal e As SliderBarEventsArgs)
            ' Without Ctrl the frame replaces the selection; with Ctrl it only adds, and items
            ' outside the frame stay selected.
            Dim ctrlDown As Boolean = (Control.ModifierKeys And Windows.Forms.Keys.Control) > 0
            Guage.SelectedItems.SuspendOnChange()

            For i As Integer = 1 To Guage.Items.Count - 1
                Dim item As SeperatedGuageItem = Guage.Items(i)
                Dim rect As Rectangle = GetColumnRectangle(i)
                Dim selected As Boolean = Guage.SelectedItems.Contains(item)

                ' Touching part of a column is enough; e.g. a frame with X 10 and width 2 catches
                ' a column with X 11.
                If _selectionFrame.IntersectsWith(rect) Then
                    If Not selected Then
                        Guage.SelectedItems.Add(item)
                        e.UpdatingRegion.Union(rect)
                    End If

                ElseIf Not ctrlDown Then
                    If selected Then
                        Guage.SelectedItems.Remove(item)
                        e.UpdatingRegion.Union(rect)
                    End If
                End If

            Next

            Guage.SelectedItems.ResumeOnChange()
        End Sub


        Private Sub HandleMouseMove(ByVal e As SliderBarEventsArgs)
            Dim args As MouseEventArgs = e.EventArgs

            If _selecting Then

                ' Both the old frame and the new frame go into the repaint region, so the previous
                ' outline is erased and the new one drawn.
                Dim r As Rectangle = _selectionFrame
                r.Width += 1
                r.Height += 1
                e.UpdatingRegion.Union(r)

                _selectionFrame = GetSelectionFrame(args)

                r = _selectionFrame
                r.Width += 1
                r.Height += 1
                e.UpdatingRegion.Union(r)

                e.Handled = True
            Else
                ' Outside a drag, the cursor becomes a hand over any column and the default
                ' elsewhere; Handled stays false, so later handlers still see the move.
                Dim newCursor As Cursor = Cursors.Default

                For i As Integer = 1 To Guage.Items.Count - 1
                    Dim rect As Rectangle = GetColumnRectangle(i)
                    If rect.Contains(args.X, args.Y) Then
                        newCursor = Cursors.Hand
                        Exit For
                    End If
                Next
                Control.Cursor = newCursor
            End If
        End Sub


    End Class
End Namespace
