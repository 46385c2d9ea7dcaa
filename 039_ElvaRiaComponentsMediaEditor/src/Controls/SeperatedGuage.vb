' Draws a gauge split into horizontal segments, one for each entry in Items, and fills each
' segment from a cached bitmap. The bitmap is chosen by the entry's state and by whether the
' control is hovered, focused or idle. The bitmaps for each state are built at the size of
' ClientBounds and kept in a hashtable keyed by the state object, so changes to States, Margin or
' Bounds rebuild them before the next paint. Segment edges come from each item's Position, scaled
' between the control's measure start and end, and painting and hit testing use the same
' rectangles. Mouse enter and leave set the hover flag, and those events and focus changes add
' Bounds to the update region so the matching image set gets drawn.
Imports ElvaRia.Components.MediaEditor.Controls.GraphicsHelper
Imports System.Drawing.Imaging
Imports System.ComponentModel

Namespace Controls

    Public Class SeperatedGuage
        Inherits SliderBarGadget
        Implements ISliderBarEventHandler

        ''' <summary>
        ''' Corner radius of the rounded clip path that Paint builds around ClientBounds; changing
        ''' it only invalidates, because the cached bitmaps do not depend on it.
        ''' </summary>
        Private _roundRadius As Integer = 0
        Private _margin As New Padding()
        Private _states As New SeperatedGuageStateCollection()
        ''' <summary>
        ''' Maps each SeperatedGuageState to an array of three bitmaps indexed normal, focused,
        ''' hover, which is the order CreateImagesForState builds its brushes and the order Paint
        ''' uses for imgindex.
        ''' </summary>
        Private _images As New Hashtable()
        Private _items As New SeperatedGuageItemCollection()
        ''' <summary>
        ''' Built in the constructor from _items so it can drop any selection whose item leaves
        ''' Items.
        ''' </summary>
        Private _selectedItems As SeperatedGuageSelectedItemCollection
        ''' <summary>
        ''' Set by mouse enter and cleared by mouse leave; while it is true, Paint uses the hover
        ''' image (index 2) even if the control is focused.
        ''' </summary>
        Private _isHovering As Boolean = False

        Public Sub New(ByVal decoratee As ISliderBarGadget)
            MyBase.New(decoratee)
            ' The selection collection subscribes to _items.Changed inside its own constructor,
            ' before the handlers below are attached, so it prunes removed items before this
            ' control invalidates.
            _selectedItems = New SeperatedGuageSelectedItemCollection(_items)
            ' Any change to a state rebuilds the bitmaps of every state, not just the one that
            ' changed.
            AddHandler _states.Changed, AddressOf StatesChanged
            AddHandler _items.Changed, AddressOf ItemsChanged
            AddHandler _selectedItems.Changed, AddressOf ItemsChanged
        End Sub

        Public Property RoundRadius() As Integer
            Get
                Return _roundRadius
            End Get
            Set(ByVal value As Integer)
                _roundRadius = value
                InvalidateControl(ClientBounds)
            End Set
        End Property

        Public Property Margin() As Padding
            Get
                Return _margin
            End Get
            Set(ByVal value As Padding)
                ' Margin shrinks ClientBounds, so the bitmaps must be rebuilt at the new size; the
                ' whole Bounds is invalidated because the margin strip itself changes too.
                _margin = value
                RefreshStateImages()
                InvalidateControl(Bounds)
            End Set
        End Property

        Private Sub StatesChanged(ByVal sender As Object, ByVal e As EventArgs)
            RefreshStateImages()
            InvalidateControl(ClientBounds)
        End Sub

        Private Sub ItemsChanged(ByVal sender As Object, ByVal e As EventArgs)
            InvalidateControl(ClientBounds)
        End Sub


        <DesignerSerializationVisibility(DesignerSerializationVisibility.Content)> _
        Public ReadOnly Property States() As SeperatedGuageStateCollection
            Get
                Return _states
            End Get
        End Property

        ''' <summary>
        ''' Renders one bitmap for each brush the palette produces, sized to ClientBounds, and swaps
        ''' them into _images only after all three are ready; when the client area has zero width or
        ''' height nothing is built and any older images for the state are kept.
        ''' </summary>
        Private Sub CreateImagesForState(ByVal state As SeperatedGuageState)

            Dim r As Rectangle = ClientBounds
            
            If r.Width > 0 And r.Height > 0 Then

                Dim palette As SeperatedGuagePalette = state.Palette

                ' Brushes are created for a rectangle at the origin because the bitmaps use
                ' client-relative coordinates; Paint offsets them back when it draws.
                Dim rect As New Rectangle(0, 0, r.Width, r.Height)
                Dim states() As Brush = New Brush() {palette.CreateNormalBrush(rect), palette.CreateFocusedBrush(rect), palette.CreateHoverBrush(rect)}
                Dim images() As Bitmap = New Bitmap(2) {}

                For i As Integer = 0 To states.Length - 1
                    images(i) = New Bitmap(r.Width, r.Height)
                    Dim grp As Graphics = Graphics.FromImage(images(i))
                    grp.FillRectangle(states(i), 0, 0, r.Width, r.Height)
                    grp.Dispose()
                    states(i).Dispose()
                Next

                ' The old images are disposed only after the new ones exist; a state seen for the
                ' first time has no entry, so the cast yields Nothing.
                Dim oldImages() As Bitmap = TryCast(_images(state), Bitmap())
                If oldImages IsNot Nothing Then
                    For Each oldImage As Bitmap In oldImages
                        If oldImage IsNot Nothing Then oldImage.Dispose()
                    Next
                End If
                _images(state) = images

            End If


        End Sub

        Public ReadOnly Property Items() As SeperatedGuageItemCollection
            Get
                Return _items
            End Get
        End Property

        Public ReadOnly Property SelectedItems() As SeperatedGuageSelectedItemCollection
            Get
                Return _selectedItems
            End Get
        End Property

        ''' <summary>
        ''' Items are tested in order and the first segment that contains the point wins, reported
        ''' as name "Item" with its index; points outside every segment fall through to the base
        ''' gadget.
        ''' </summary>
        Public Overrides Sub GetGadgetFromPoint(ByVal x As Integer, ByVal y As Integer, ByRef name As String, ByRef index As Integer)
            For i As Integer = 0 To Items.Count - 1
                If GetItemRectangle(i).Contains(x, y) Then
                    name = "Item"
                    index = i
                    Return
                End If
            Next
            MyBase.GetGadgetFromPoint(x, y, name, index)

        End Sub


        ''' <summary>
        ''' Each segment runs from its own Position to the next item's Position, both mapped
        ''' linearly onto the span between MeasureStartPosition and MeasureEndPosition. For example,
        ''' with x0 = 10, x1 = 210 and a Position of 0.25, the edge lands at 0.25 * 200 + 10 = 60.
        ''' The first segment is stretched to the client's left edge and the last to its right edge,
        ''' whatever their Positions are. Every segment shares the top and height of ClientBounds.
        ''' </summary>
        Public Function GetItemRectangle(ByVal index As Integer) As Rectangle

            Dim client As Rectangle = ClientBounds
            Dim item As SeperatedGuageItem = Items(index)

            Dim x0 As Integer = Control.MeasureStartPosition
            Dim x1 As Integer = Control.MeasureEndPosition

            Dim leftPos As Integer
            Dim rightPos As Integer

            If index = 0 Then
                leftPos = client.Left
            Else
                leftPos = item.Position * (x1 - x0) + x0
            End If

            If index < Items.Count - 1 Then
                rightPos = Items(index + 1).Position * (x1 - x0) + x0
            Else
                rightPos = client.Right
            End If

            Return New Rectangle(leftPos, client.Top, rightPos - leftPos, client.Height)

        End Function

        Public Overrides Sub Paint(ByVal e As SliderBarPaintEventArgs)
            MyBase.Paint(e)

            Dim client As Rectangle = ClientBounds

            ' The rounded path over ClientBounds, cut down to the clip rectangle, bounds
            ' everything this gadget paints.
            Dim r As New Region(CreateRoundedRectPath(client, RoundRadius))
            r.Intersect(e.ClipRectangle)

            If Items.Count > 0 And States.Count > 0 Then

                Dim imgindex As Integer
                ' Hover outranks focus: a focused control under the mouse shows the hover image.
                If _isHovering Then
                    imgindex = 2
                ElseIf Control.Focused Then
                    imgindex = 1
                Else
                    imgindex = 0
                End If

                For itemIndex As Integer = 0 To Items.Count - 1

                    ' Each segment gets its own copy of the clip region, so intersecting it with
                    ' one segment does not shrink the region for the next.
                    Dim rgn As Region = r.Clone()
                    Dim itemrect As Rectangle = GetItemRectangle(itemIndex)
                    rgn.Intersect(itemrect)

                    If Not rgn.IsEmpty(e.Graphics) Then

                        ' Get the state of the item, or fall back on the default state
                        Dim state As SeperatedGuageState = States(Items(itemIndex).State)
                        If state Is Nothing Then state = States(0)

                        ' Relies on _images already holding an entry for the state, which
                        ' RefreshStateImages provides whenever ClientBounds has a positive size.
                        Dim img As Bitmap = _images(state)(imgindex)
                        ' The source rectangle turns the segment's position into bitmap
                        ' coordinates by subtracting the client origin, so each segment shows its
                        ' own slice of the state's bitmap.
                        Dim b As New TextureBrush(img, New Rectangle(itemrect.X - client.X, itemrect.Top - client.Top, itemrect.Width, itemrect.Height))

                        ' Texture tiling starts at the world origin, so the transform moves it to
                        ' the segment's top-left corner.
                        b.TranslateTransform(itemrect.X, itemrect.Y)
                        e.Graphics.FillRegion(b, rgn)
                        b.Dispose()

                    End If

                    rgn.Dispose()

                Next

            Else

                ' Render a not-selected region
                Dim deselectedBrush As New SolidBrush(Color.White)
                ' With no items or no states, the whole rounded area is filled white instead.
                e.Graphics.FillRegion(deselectedBrush, r)
                deselectedBrush.Dispose()

            End If

            r.Dispose()

        End Sub

        Private Sub RefreshStateImages()
            For Each state As SeperatedGuageState In _states
                CreateImagesForState(state)
            Next
        End Sub

        ''' <summary>
        ''' Bounds minus Margin, with width and height clamped at zero. For example, a Bounds 100
        ''' wide with left and right margins of 60 each gives (100 - 60) - 60 = -20, which is stored
        ''' as 0.
        ''' </summary>
        Friend ReadOnly Property ClientBounds() As Rectangle
            Get
                Dim l As Integer = Bounds.Left + Margin.Left
                Dim t As Integer = Bounds.Top + Margin.Top
                Dim w As Integer = (Bounds.Width - Margin.Left) - Margin.Right
                If w < 0 Then w = 0
                Dim h As Integer = (Bounds.Height - Margin.Top) - Margin.Bottom
                If h < 0 Then h = 0
                Return New Rectangle(l, t, w, h)
            End Get
        End Property

        Public Overrides Property Bounds() As Rectangle
            Get
                Return MyBase.Bounds
            End Get
            Set(ByVal value As Rectangle)
                MyBase.Bounds = value
                ' The bitmaps match ClientBounds, which follows Bounds, so they are rebuilt on
                ' every resize or move.
                RefreshStateImages()
            End Set
        End Property


        Private Sub HandleMouseEnter(ByVal e As SliderBarEventsArgs)
            _isHovering = True
            ' Adding Bounds to the update region makes the host repaint this gadget, so the hover
            ' image appears.
            e.UpdatingRegion.Union(Bounds)
        End Sub

        Private Sub HandleMouseLeave(ByVal e As SliderBarEventsArgs)
            _isHovering = False
            e.UpdatingRegion.Union(Bounds)
        End Sub

        Private Sub HandleFocus(ByVal e As SliderBarEventsArgs)
            e.UpdatingRegion.Union(Bounds)
        End Sub

        ''' <summary>
        ''' Dispatches the host's gadget events by name; Click is matched but does nothing.
        ''' </summary>
        Private Sub ISliderBarEventHandler_HandleEvent(ByVal e As SliderBarEventsArgs) Implements ISliderBarEventHandler.HandleEvent
            Select Case e.EventName
                Case SliderBarEventNames.MouseEnter
                    HandleMouseEnter(e)
                Case SliderBarEventNames.MouseLeave
                    HandleMouseLeave(e)
                Case SliderBarEventNames.GotFocus, SliderBarEventNames.LostFoucs
                    HandleFocus(e)
                Case SliderBarEventNames.Click
            End Select
        End Sub


    End Class

End Namespace
